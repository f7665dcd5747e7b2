' Kinds of query expression: Unknown, null tests, operators, arrays and FormSelect.
Namespace Data.DbCore

Friend Enum DbExpressionType

    Unknown

    IsNull

    IsNotNull

    Unary

    Binary

    Array

    FormSelect

End Enum

End Namespace
