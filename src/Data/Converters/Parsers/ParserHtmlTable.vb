Imports System.Globalization
Imports System.Net
Imports System.Text
Imports Galtario.Data.Converters.Parsers.HTML

Namespace Data.Converters.Parsers

    ''' <summary>
    ''' Reads the tables of an HTML page through the HTML.HtmlNode tree. arr is indexed (column,
    ''' row) with the names in row 0.
    ''' </summary>
    Friend NotInheritable Class ParserHtmlTable

        Private Sub New()
        End Sub

        ''' <summary>
        ''' tableIndexes are HtmlNodeTable.Number values, nested tables included; indexes past the
        ''' last table, such as the -1 ParserHTML gives for a bad entry, are skipped. Without
        ''' indexes the largest table holding no other table is read. Several tables go into one
        ''' array, columns of the same name sharing one output column. Unset options are filled
        ''' with defaults and passed back: no row numbers, base 0, names in the first row. When no
        ''' table is found, arr is left unchanged.
        ''' </summary>
        Friend Shared Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByVal tableIndexes As Integer(),
                                    ByRef addRowNum As Boolean?, ByRef rowNumBase As Integer?, ByRef firstRowHasNames As Boolean?)
            If Not addRowNum.HasValue Then addRowNum = False
            If addRowNum.Value AndAlso Not rowNumBase.HasValue Then rowNumBase = 0
            If Not firstRowHasNames.HasValue Then firstRowHasNames = True

            ' Without names in the source, every row is data and columns are named F1, F2...
            Dim doc As New HtmlNodeDoc(text, Not firstRowHasNames.Value)

            If tableIndexes IsNot Nothing AndAlso tableIndexes.Length > 0 Then
                For Each index As Integer In tableIndexes
                    If index >= 0 AndAlso index < doc.DocTables.Count Then doc.DocTables(index).IsOutput = True
                Next
            Else
                Dim largest As HtmlNodeTable = Nothing
                Dim largestSize As Integer = 0
                For Each table As HtmlNodeTable In doc.DocTables
                    If table.HasChildTables Then Continue For
                    Dim size As Integer = 0
                    For Each row As HtmlNodeRow In table.Rows
                        size += row.Cells.Count
                    Next
                    If size > largestSize Then largest = table : largestSize = size
                Next
                If largest IsNot Nothing Then largest.IsOutput = True
            End If

            ' Output columns of all chosen tables. OutputColumnIndexes matches names across tables;
            ' a name repeated within one table gets a column of its own.
            Dim names As New List(Of String)
            Dim rows As New List(Of Object())
            For Each table As HtmlNodeTable In doc.DocTables
                If Not table.IsOutput Then Continue For

                Dim columns As List(Of String) = table.Columns
                Dim used As New HashSet(Of Integer)
                For Each name As String In columns
                    Dim index As Integer
                    If Not doc.OutputColumnIndexes.TryGetValue(name, index) OrElse used.Contains(index) Then
                        index = names.Count
                        names.Add(name)
                        If Not doc.OutputColumnIndexes.ContainsKey(name) Then doc.OutputColumnIndexes.Add(name, index)
                    End If
                    used.Add(index)
                    table.OutputIndexes.Add(index)
                Next

                ' FirstDataRow is set by reading Columns above.
                For r As Integer = table.FirstDataRow To table.Rows.Count - 1
                    Dim row As HtmlNodeRow = table.Rows(r)
                    ' Empty rows and rows of header cells only, such as a repeated header, are
                    ' skipped.
                    If row.Cells.Count = 0 OrElse row.Cells.TrueForAll(Function(c) c.IsHeader) Then Continue For

                    Dim values(columns.Count - 1) As Object
                    Dim col As Integer = 0
                    For Each cell As HtmlNodeCell In row.Cells
                        If col >= columns.Count Then Exit For
                        Dim value As String = cell.Value
                        If Not String.IsNullOrEmpty(value) Then values(col) = value
                        ' A spanned cell fills its first column; the others stay empty.
                        col += Math.Max(cell.ColSpan, 1)
                    Next

                    Dim outputRow(names.Count - 1) As Object
                    For i As Integer = 0 To columns.Count - 1
                        outputRow(table.OutputIndexes(i)) = values(i)
                    Next
                    rows.Add(outputRow)
                Next
            Next

            If names.Count = 0 Then Return

            Dim offset As Integer = If(addRowNum.Value, 1, 0)
            ' Row k is numbered k + base - 1, so the first data row gets the base itself.
            Dim rowIndexBase As Integer = rowNumBase.GetValueOrDefault - 1

            ReDim arr(names.Count - 1 + offset, rows.Count)
            If addRowNum.Value Then arr(0, 0) = "_RowNum"
            For c As Integer = 0 To names.Count - 1
                arr(c + offset, 0) = names(c)
            Next
            For r As Integer = 0 To rows.Count - 1
                If addRowNum.Value Then arr(0, r + 1) = r + 1 + rowIndexBase
                ' Rows of earlier tables are shorter when later tables add columns.
                For c As Integer = 0 To rows(r).Length - 1
                    arr(c + offset, r + 1) = rows(r)(c)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rewrites every table of the page that holds no other table as a plain table: its
        ''' number for the RootPath option in a heading, the detected column names as th cells, and
        ''' the cell texts as td cells.
        ''' </summary>
        Friend Shared Function GetStandardHtmlTables(ByVal text As String) As String
            Dim doc As New HtmlNodeDoc(text, False)

            Dim sb As New StringBuilder
            sb.AppendLine("<html>")
            sb.AppendLine("<body>")
            For Each table As HtmlNodeTable In doc.DocTables
                If table.HasChildTables OrElse table.Rows.Count = 0 Then Continue For

                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "<h3>Table {0}</h3>", table.Number))
                sb.AppendLine("<table>")
                sb.Append("<tr>")
                For Each name As String In table.Columns
                    sb.Append("<th>").Append(WebUtility.HtmlEncode(name)).Append("</th>")
                Next
                sb.AppendLine("</tr>")
                For r As Integer = table.FirstDataRow To table.Rows.Count - 1
                    Dim row As HtmlNodeRow = table.Rows(r)
                    If row.Cells.Count = 0 Then Continue For
                    sb.Append("<tr>")
                    For Each cell As HtmlNodeCell In row.Cells
                        If cell.ColSpan > 1 Then
                            sb.Append(String.Format(CultureInfo.InvariantCulture, "<td colspan=""{0}"">", cell.ColSpan))
                        Else
                            sb.Append("<td>")
                        End If
                        sb.Append(WebUtility.HtmlEncode(cell.Value)).Append("</td>")
                    Next
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            Next
            sb.AppendLine("</body>")
            sb.AppendLine("</html>")
            Return sb.ToString
        End Function

    End Class

End Namespace
