Namespace Data.Converters.Parsers.JSON

    ''' <summary>
    ''' Per-column state, keyed by the dotted path of the JSON property. OutputColumnIndex starts at
    ''' -1, so a column gets no output until CalculateOutput gives it an index.
    ''' </summary>
    Friend Class ColumnData
        Friend ColumnName As String
        Friend PropertyName As String
        ' Count of scalar values met in this column
        Friend ValueCount As Integer
        ' Last scalar value (raw JSON text), or the last key of a named list
        Friend LastValue As Object
        ' Number of elements of the array or named list this column names
        Friend RowCount As Integer
        Friend ObjectLevel As Integer
        Friend ArrayLevel As Integer

        Friend IsArray As Boolean
        Friend IsNamedList As Boolean
        ' Special case where the paths must be kept (KeptNodes)
        Friend IsKeptColumn As Boolean
        ' The column starts a new output row before each value; StartRow is its first row
        Friend IsIncrement As Boolean
        Friend StartRow As Integer
        ' The column met just before this one was created
        Friend PrevColumn As ColumnData

        Friend OutputColumnName As String
        Friend OutputColumnIndex As Integer = -1
    End Class

    Friend Class ParserMetadata

        ''' <summary>
        ''' Keyed by column name in the order the columns are first met.
        ''' </summary>
        Friend Metadata As New Dictionary(Of String, ColumnData)
        Friend RootColumns As New HashSet(Of String)
        Friend NextUrlColumn As String
        ' Values are kept as they are: no named lists, no special formats
        Friend AsIs As Boolean
        Friend IsTopLevelArray As Boolean
        Friend ColumnCount As Integer
        Friend RowCount As Integer
        Friend StartRow As Integer
        Friend AddRowNum As Boolean
        Friend NumOffset As Integer
        Friend FirstCol As Integer

    End Class

    ''' <summary>
    ''' The walk state of one ReadData pass. Names is indexed by ObjectLevel; ArrayIndex,
    ''' ArrayObjectLevel and ArrayParentData by ArrayLevel, where 0 is outside any array.
    ''' </summary>
    Friend Class ParserContext
        ' The deepest nesting the arrays hold
        Private Const MaxDepth As Integer = 256

        Friend Metadata As ParserMetadata
        ' The output array of the writing pass; Nothing in the counting pass
        Friend Arr As Object(,)
        ' Set in the counting pass only
        Friend NextLinks As IList(Of String)
        Friend NextLink As New ParserJsonNextLink

        Friend Names(MaxDepth) As String
        Friend ArrayIndex(MaxDepth) As Integer
        Friend ArrayObjectLevel(MaxDepth) As Integer
        Friend ArrayParentData(MaxDepth) As ColumnData

        Friend Column As ColumnData
        Friend ArrayLevel As Integer
        ' The properties of the top-level object are at level 0, so a column name joins the
        ' names of levels 0 to ObjectLevel - 1 with its own.
        Friend ObjectLevel As Integer = -1
        Friend OutputColumnIndex As Integer
        Friend OutputRowIndex As Integer
    End Class

End Namespace
