Imports Galtario.Helpers

Namespace Data.Converters.Parsers

    ''' <summary>
    ''' Input-side counterpart of Output.OutputConverter: picks the parser for a text and reads the
    ''' text into a (column, row) array with the names in row 0.
    ''' </summary>
    Friend NotInheritable Class InputConverter

        Private Sub New()
            ' static methods
        End Sub

        ''' <summary>
        ''' HTML is asked before XML, as a well-formed page (html and body tags) passes IsXML too;
        ''' IsHtml passes text with a column separator on the first line to IsCSV. Nothing is
        ''' returned for empty text.
        ''' </summary>
        Friend Shared Function GetParser(text As String, parserParameters As IDictionary(Of String, Object)) As IParser
            If ParserJson.IsJSON(text) Then Return New ParserJson(parserParameters)
            If ParserHTML.IsHtml(text) Then Return New ParserHTML(parserParameters)
            If ParserXml.IsXML(text) Then Return New ParserXml(parserParameters)
            If ParserCsv.IsCSV(text, parserParameters) Then Return New ParserCsv(parserParameters)
            If ParserText.IsText(text) Then Return New ParserText(parserParameters)
            Return Nothing
        End Function

        Friend Shared Sub GetTextData(text As String, parserParameters As IDictionary(Of String, Object), ByRef data As Object(,))
            Dim parser As IParser = Nothing
            GetTextData(text, parserParameters, data, parser, True)
        End Sub

        ''' <summary>
        ''' Parses the text into data and returns the parser used. CSV quoted columns are stored
        ''' under "QuotedColumns" for the output, as WebDataClient does. With cleanData the values
        ''' are typed by CleanArray unless the parser has done it.
        ''' </summary>
        Friend Shared Sub GetTextData(text As String, parserParameters As IDictionary(Of String, Object), ByRef data As Object(,),
                                      ByRef parser As IParser, cleanData As Boolean)
            parser = GetParser(text, parserParameters)
            If parser Is Nothing Then
                data = Nothing
                Return
            End If

            Dim nextUrl As String = Nothing
            Try
                parser.ParseText(text, data, nextUrl)
            Catch ex As System.Xml.XmlException
                ' As in WebDataClient, markup taken for XML that is not well-formed is read as HTML.
                parser = New ParserHTML(parserParameters)
                parser.ParseText(text, data, nextUrl)
            End Try

            Dim quotedColumns As IList(Of String) = Nothing
            If TypeOf parser Is ParserCsv Then
                quotedColumns = DirectCast(parser, ParserCsv).QuotedColumns
                parserParameters("QuotedColumns") = quotedColumns
            End If

            If cleanData AndAlso Not parser.DataCleaned Then CleanArray(parserParameters, quotedColumns, data)
        End Sub

        ''' <summary>
        ''' Types the values of data with DataCleaner. Columns in "StringFieldSet" stay text and
        ''' columns in "NumberFieldSet" become numbers (Make fills both from the target fields).
        ''' Quoted CSV columns stay text too, unless they are number fields.
        ''' </summary>
        Friend Shared Sub CleanArray(parserParameters As IDictionary(Of String, Object), quotedColumns As IList(Of String), data As Object(,))
            Dim value As Object = Nothing
            Dim stringColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim numberColumns As ISet(Of String) = Nothing

            If parserParameters.TryGetValue("StringFieldSet", value) AndAlso value IsNot Nothing Then
                stringColumns.UnionWith(DirectCast(value, IEnumerable(Of String)))
            End If
            If parserParameters.TryGetValue("NumberFieldSet", value) Then numberColumns = DirectCast(value, ISet(Of String))

            If quotedColumns IsNot Nothing Then
                For Each name As String In quotedColumns
                    If numberColumns Is Nothing OrElse Not numberColumns.Contains(name) Then stringColumns.Add(name)
                Next
            End If

            Dim inputDateFormat As String = Nothing
            If parserParameters.TryGetValue("InputDateFormat", value) Then inputDateFormat = CStr(value)

            DataCleaner.CleanArray(data, inputDateFormat, stringColumns, numberColumns)
        End Sub

        ''' <summary>
        ''' Reads the encoding from an XML declaration or an HTML meta charset; Nothing when the
        ''' content names none.
        ''' </summary>
        Friend Shared Function DetectTextEncoding(content As String) As Text.Encoding
            Return CommandLine.DetectTextEncoding(content, Nothing)
        End Function

    End Class

End Namespace
