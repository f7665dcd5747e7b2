Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.SqlHelper

''' <summary>
''' The converter classes the program calls, in the test's own process. Output formats are
''' checked through the program in FileJobsTests.
''' </summary>
Public Class ConvertersTests

    ''' <summary>
    ''' Every input kind gives the same (column, row) array with the names in row 0; the second
    ''' value holds the CSV separator.
    ''' </summary>
    <Theory>
    <InlineData("csv", "id,name" & vbLf & "1,Alpha" & vbLf & "2,""Be,ta""" & vbLf)>
    <InlineData("json", "[{""id"":1,""name"":""Alpha""},{""id"":2,""name"":""Be,ta""}]")>
    <InlineData("xml", "<?xml version=""1.0""?><rows><row><id>1</id><name>Alpha</name></row><row><id>2</id><name>Be,ta</name></row></rows>")>
    <InlineData("html", "<html>" & vbLf & "<body><table><tr><th>id</th><th>name</th></tr><tr><td>1</td><td>Alpha</td></tr><tr><td>2</td><td>Be,ta</td></tr></table></body></html>")>
    <InlineData("text", "id  name" & vbLf & " 1  Alpha" & vbLf & " 2  Be,ta" & vbLf)>
    Public Sub InputConverterReadsEachInputKind(kind As String, text As String)
        Dim data As Object(,) = Nothing
        InputConverter.GetTextData(text, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), data)

        Assert.True(data IsNot Nothing, kind)
        Assert.Equal({2, 3}, {data.GetLength(0), data.GetLength(1)})
        Assert.Equal({"id", "name"}, {CStr(data(0, 0)), CStr(data(1, 0))})
        Assert.Equal(2.0, CDbl(data(0, 2)))
        Assert.Equal({"Alpha", "Be,ta"}, {CStr(data(1, 1)), CStr(data(1, 2))})
    End Sub

    <Fact>
    Public Sub BuildQueryFillsPlaceholders()
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"name", "x"}, {"day", New Date(2024, 5, 6)}, {"n", 1.5}}

        Assert.Equal("out_x_2024-05-06_1.5_{other}.csv",
                     TextParser.BuildQuery("out_{Name}_{day}_{n}_{other}.csv", values, True))
        ' Without skipping, an absent name takes its default or nothing; JSON is left alone.
        Assert.Equal("a=d b= {""k"":1}", TextParser.BuildQuery("a={a=d} b={b} {""k"":1}", values, False))
    End Sub

    <Fact>
    Public Sub HtmlCleanerCutsCommentsScriptsStylesAndAttributes()
        Dim page = "<!DOCTYPE html><html><head><style>p{}</style><script>var x;</script></head>" &
                   "<body><!-- c --><div id=""m"" class=""k"" onclick=""f()""><p>Hi <b>there</b></p></div></body></html>"
        HtmlCleaner.CutComments = True
        HtmlCleaner.CutScripts = True
        HtmlCleaner.CutStyles = True
        HtmlCleaner.SetCutAttributes("id")

        Dim html = HtmlCleaner.GetPageHtml(page)

        Assert.Contains("<p>Hi <b>there</b></p>", html)
        Assert.Contains("<div>", html)
        For Each cut In {"<!--", "<script", "<style", "class=", "onclick", "id="}
            Assert.DoesNotContain(cut, html)
        Next
    End Sub

End Class
