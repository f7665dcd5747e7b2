' Context parameter codes: No is zero and every other member has a distinct negative value, from
' -1 through -9.
Namespace Data.QueryBuilders

Friend Enum ContextParameters

    No = 0

    FixedValue = -1

    RowNum = -2

    ChangedRowIndex = -3

    JsonColumns = -4

    JsonRowArray = -5

    JsonRowObject = -6

    JsonTableArrays = -7

    JsonTableObjects = -8

    JsonTableFixedObjects = -9

End Enum

End Namespace
