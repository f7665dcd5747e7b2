Namespace Data.Converters.Parsers

Friend Interface IParser

    ''' <summary>
    ''' Results come back through the ByRef array and the next URL.
    ''' </summary>
    Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)

    Function GetRoots(ByVal text As String) As String

End Interface

End Namespace
