' Recognises HTML input, sends it to one of two table extractors, and finds a next-page link for
' paged sources. The constructor turns the RootPath parameter into TableIndexes, which ParseText
' hands to ParserHtmlTable. Text that starts with a div and contains a tabber-data-content marker
' goes to ParserHtmlMsn instead. The row-number and header settings on the instance are passed to
' whichever extractor runs.
Option Explicit On
Option Strict On
Option Infer On

Imports Galtario.Data.Converters.Parsers.HTML

Namespace Data.Converters.Parsers
    Friend Class ParserHTML
        Implements IParser


        ''' <summary>
        ''' RootPath is a comma list of table indexes. Empty entries are dropped and non-numeric
        ''' ones become -1, so "0,,x" gives {0, -1}, and a RootPath of only commas gives an empty
        ''' array.
        ''' </summary>
        Friend Sub New(parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
            If parserParameters IsNot Nothing Then
                ParserUtils.SetParserValue(parserParameters, "RootPath", Me.RootPath)
                If Not String.IsNullOrEmpty(RootPath) Then
                    Dim indexes = RootPath.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ReDim TableIndexes(indexes.Length - 1)
                    For index = 0 To indexes.Length - 1
                        If Not Integer.TryParse(indexes(index), TableIndexes(index)) Then
                            TableIndexes(index) = -1
                        End If
                    Next
                End If
            End If
        End Sub

        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned
        Friend Property RootPath As String
        Friend Property TableIndexes As Integer()

        ''' <summary>
        ''' Requires an &lt;html tag together with a &lt;body tag, or failing that a &lt;div
        ''' together with any text starting &lt;p. The html and body tags match only in
        ''' all-lowercase or all-uppercase, and div and p only in lowercase. Text whose first line
        ''' GetColumnSeparator reads as delimited is rejected even when these tags are present.
        ''' </summary>
        Friend Shared Function IsHtml(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Dim r As Integer = text.IndexOf("<html", StringComparison.Ordinal)
            If r < 0 Then r = text.IndexOf("<HTML", StringComparison.Ordinal)
            If r >= 0 Then
                Dim f As Integer = text.IndexOf("<body", StringComparison.Ordinal)
                If f < 0 Then f = text.IndexOf("<BODY", StringComparison.Ordinal)
                If f < 0 Then
                    Return False
                End If
            Else
                r = text.IndexOf("<div", StringComparison.Ordinal)
                If r >= 0 Then
                    Dim f = text.IndexOf("<p", StringComparison.Ordinal)
                    If f < 0 Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
            If ParserCsv.GetColumnSeparator(text) <> ControlChars.NullChar Then Return False
            Return True
        End Function

        Friend Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String)
            ' Empty text returns at once, leaving arr and nextUrl as they were passed in.
            If String.IsNullOrEmpty(text) Then Return
            ' The marker must follow a leading <div, so it can never sit at index 0, and the > 0
            ' test acts like >= 0.
            If text.IndexOf("tabber-data-content", StringComparison.Ordinal) > 0 AndAlso text.TrimStart.StartsWith("<div", StringComparison.OrdinalIgnoreCase) Then
                HTML.ParserHtmlMsn.ParseHtmlContent(text, arr, AddRowNum, RowNumBase, FirstRowHasNames)
            Else
                ParserHtmlTable.ParseText(text, arr, TableIndexes, AddRowNum, RowNumBase, FirstRowHasNames)
            End If
            nextUrl = Nothing
        End Sub

        Private Sub IParser_ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
            ParseText(text, arr, nextUrl)
        End Sub

        ''' <summary>
        ''' The incoming nextUrl is copied before GetNextLink can set it. When no link comes back,
        ''' ParserUtils.GetNextPageUrl receives that copy.
        ''' </summary>
        Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            Dim debugNextUrl = nextUrl
            HtmlNextPage.GetNextLink(text, debugNextUrl, nextUrl)
            If String.IsNullOrEmpty(nextUrl) Then
                nextUrl = ParserUtils.GetNextPageUrl(debugNextUrl)
            End If
        End Sub

        Friend Function GetRoots(text As String) As String
            Return "Not implemented"
        End Function

        Private Function IParser_GetRoots(text As String) As String Implements IParser.GetRoots
            Return GetRoots(text)
        End Function

    End Class
End Namespace
