Namespace Data.Converters.Parsers

Friend Interface IParser

    ''' <summary>
    ''' Results come back through the ByRef array and the next URL.
    ''' </summary>
    Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)

    Function GetRoots(ByVal text As String) As String

    Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String)

    Property AddRowNum As Boolean?

    Property RowNumBase As Integer?

    Property HasRowNum As Boolean?

    Property FirstRow As Integer?

    Property FirstRowHasNames As Boolean?

    ''' <summary>
    ''' True when the parser has already typed the values, so InputConverter.CleanArray is not
    ''' needed.
    ''' </summary>
    Property DataCleaned As Boolean

End Interface

End Namespace
