Namespace Data.Converters.Parsers.XML

    ''' <summary>
    ''' Per-column state. Prefix starts empty, OutputColumnIndex at -1 and DataType at Unknown.
    ''' </summary>
    Friend Class ColumnData
        Friend ColumnName As String
        Friend PropertyName As String
        Friend ParentName As String
        Friend ValueParentName As String
        ' Is this field a value for an object
        Friend IsValueParentColumn As Boolean
        Friend IsSkippedColumn As Boolean
        ' Special case where the paths must be kept (#nested_column_path)
        Friend IsKeptColumn As Boolean
        ' Count of assigned values in this column
        Friend ValueCount As Integer
        ' Last assigned value in this column
        Friend LastValue As Object

        Friend FirstChildName As String
        Friend LastChildName As String
        Friend Prefix As String = String.Empty

        Friend IsAttribute As Boolean
        Friend ObjectLevel As Integer
        Friend ArrayLevel As Integer
        Friend RowCount As Integer

        Friend OutputColumnName As String
        Friend OutputColumnIndex As Integer = -1

        Friend DataType As ColumnDataType = ColumnDataType.Unknown

    End Class

    Friend Class ParserMetadata

        ''' <summary>
        ''' Keyed by string, with at most one ColumnData per key; Dictionary rejects a duplicate key
        ''' on Add.
        ''' </summary>
        Friend Metadata As New Dictionary(Of String, ColumnData)
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer
        Friend RowCount As Integer
        Friend StartRow As Integer
        Friend AddRowNum As Boolean
        Friend NumOffset As Integer
        Friend FirstCol As Integer

    End Class

End Namespace
