' Declares tabular data access shaped like a data reader: Read and per-column getters that take a
' column index, plus Value, which addresses a cell by row and column directly.
Namespace Data.Converters.Output

Friend Interface IDataSource

    ReadOnly Property FieldCount As Integer

    ReadOnly Property RowCount As Integer

    Property HasHeaders As Boolean

    Function Read() As Boolean

    Function IsDBNull(ByVal i As Integer) As Boolean

    Function GetValue(ByVal i As Integer) As Object

    Function GetName(ByVal i As Integer) As String

    Function GetDataTypeName(ByVal i As Integer) As String

    Function GetFieldType(ByVal i As Integer) As Type

    Function Value(ByVal row As Integer, ByVal col As Integer) As Object

End Interface

End Namespace
