' Turns HTML whose data sits in "<ul>" lists of "<li>" items, each value held in a single-quoted
' title attribute, into a two-dimensional object array. ParseText collects one list of title
' values per non-empty "<ul>", and ParseHtmlContent lays each list out along the array's first
' dimension, with one "<ul>" per index of the second. The first item of each list is cleaned as a
' name and the rest are converted to numbers, dates, Nothing or kept as strings.
Imports System.Globalization

Namespace Data.Converters.Parsers.HTML

    Friend NotInheritable Class ParserHtmlMsn

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The ByRef settings come back filled with the defaults that were used: no row numbers, a
        ''' base of 0 when row numbers are on, and the first list holding the names.
        ''' </summary>
        Friend Shared Sub ParseHtmlContent(ByVal content As String, ByRef arr(,) As Object, ByRef addRowNum As Boolean?, ByRef rowNumBase As Integer?, ByRef firstRowHasNames As Boolean?)
            Dim table As New List(Of IList(Of Object))

            ParseText(content, table)
            If table.Count = 0 Then Return

            ' Width comes from the first list; longer lists are cut to it and shorter ones leave
            ' Nothing in their remaining slots.
            Dim innerLength As Integer = table.Item(0).Count
            Dim outerLength As Integer = table.Count

            If Not addRowNum.HasValue Then addRowNum = False
            If addRowNum AndAlso Not rowNumBase.HasValue Then rowNumBase = 0
            If Not firstRowHasNames.HasValue Then firstRowHasNames = True

            ' E.g. three lists of four items with row numbers on and no name row gives arr(4, 3):
            ' five slots per record and four records, the extra record holding generated names F1
            ' to F4.
            ReDim arr(innerLength - 1 + If(addRowNum, 1, 0), outerLength - 1 + If(firstRowHasNames.Value, 0, 1))
            Dim nameIndex As Integer = If(addRowNum, 1, 0)
            ' Row numbers are the second-dimension index plus rowNumBase minus 1, so with base 0
            ' the record at index 1 gets 0; the value written at index 0 is replaced by "_RowNum"
            ' at the end.
            Dim rowIndexBase As Integer = rowNumBase.GetValueOrDefault - 1

            Dim i, j As Integer
            Dim startOuter As Integer = 0
            If Not firstRowHasNames Then
                If addRowNum Then arr(0, 0) = "_RowNum"
                For i = 0 To innerLength - 1
                    arr(i + nameIndex, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", i + 1)
                Next
                startOuter = 1
            End If

            For i = 0 To table.Count - 1
                Dim row As IList(Of Object) = table(i)
                ' Lists with at most one item are skipped, but their index is still used, so that
                ' record stays all Nothing.
                If row.Count <= 1 Then Continue For

                Dim name As String = FormatName(row(0))
                Dim outerIndex As Integer = i + startOuter
                If addRowNum Then arr(0, outerIndex) = outerIndex + rowIndexBase
                If String.IsNullOrEmpty(name) Then Continue For

                arr(nameIndex, outerIndex) = name

                Dim length As Integer = If(row.Count < innerLength, row.Count, innerLength)
                For j = 1 To length - 1
                    Dim value As Object = FormatValue(row(j))
                    arr(j + nameIndex, outerIndex) = value
                Next
            Next

            If addRowNum Then arr(0, 0) = "_RowNum"
        End Sub

        ''' <summary>
        ''' Strips the "&amp;#39;" entity, parentheses, slashes, hyphens, colons and line breaks;
        ''' e.g. "P/E (ttm)" becomes "PE ttm". Two passes shrink runs of four spaces to one, but
        ''' longer runs can keep several.
        ''' </summary>
        Private Shared Function FormatName(ByVal s As String) As String
            If s Is Nothing Then Return Nothing
            Return s.Replace("&#39;", "").Replace("(", "").Replace(")", "").Replace("/", "").Replace("-", "").Replace(":", "").Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "").Replace("  ", " ").Replace("  ", " ")
        End Function

        ''' <summary>
        ''' Tries, in order, an Integer with thousands separators ("1,234" gives 1234), a Double
        ''' ("1,234.5"), a percentage ("12.5%" gives 0.125), "NA" as Nothing, "-" as 0, and an
        ''' M/d/yyyy date, falling back to the string; integers too large for Integer come back as
        ''' Double.
        ''' </summary>
        Private Shared Function FormatValue(ByVal s As String) As Object
            If String.IsNullOrEmpty(s) Then Return Nothing

            Dim iValue As Integer
            If Integer.TryParse(s, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, iValue) Then Return iValue

            Dim dblValue As Double
            If Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, dblValue) Then Return dblValue

            If s.EndsWith("%", StringComparison.Ordinal) AndAlso Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, dblValue) Then
                Return dblValue / 100
            ElseIf String.Equals(s, "NA", StringComparison.Ordinal) Then
                Return Nothing
            ElseIf String.Equals(s, "-", StringComparison.Ordinal) Then
                Return 0
            End If

            Dim dtValue As Date
            If Date.TryParseExact(s, {"M/d/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dtValue) Then Return dtValue

            Return s
        End Function

        ''' <summary>
        ''' Each "&lt;ul" is read up to the next "&lt;/ul&gt;", and the next search starts from that
        ''' close tag.
        ''' </summary>
        Private Shared Sub ParseText(ByVal text As String, ByVal table As IList(Of IList(Of Object)))
            Dim ulOpenIndex As Integer = text.IndexOf("<ul", StringComparison.Ordinal)

            While ulOpenIndex >= 0
                Dim ulCloseIndex As Integer = text.IndexOf("</ul>", ulOpenIndex, StringComparison.Ordinal)
                Dim list As IList(Of Object) = GetRowValues(text.Substring(ulOpenIndex, ulCloseIndex - ulOpenIndex))
                If list.Count > 0 Then table.Add(list)

                ulOpenIndex = text.IndexOf("<ul", ulCloseIndex, StringComparison.Ordinal)
            End While
        End Sub

        ''' <summary>
        ''' Every "&lt;li" gives one entry, Nothing when it has no title, so later items keep their
        ''' positions; the test is greater than 0 because the text passed in starts with "&lt;ul",
        ''' so "&lt;li" cannot be at position 0.
        ''' </summary>
        Private Shared Function GetRowValues(ByVal text As String) As IList(Of Object)
            Dim list As New List(Of Object)

            Dim liOpenIndex As Integer = text.IndexOf("<li", StringComparison.Ordinal)
            While liOpenIndex > 0
                Dim liCloseIndex As Integer = text.IndexOf("</li>", liOpenIndex, StringComparison.Ordinal)
                Dim value As String = GetTitleValue(text.Substring(liOpenIndex, liCloseIndex - liOpenIndex))
                list.Add(value)

                liOpenIndex = text.IndexOf("<li", liCloseIndex, StringComparison.Ordinal)
            End While

            Return list
        End Function

        ''' <summary>
        ''' Only a single-quoted title is read, up to the next single quote, and entities in it are
        ''' not decoded here.
        ''' </summary>
        Private Shared Function GetTitleValue(ByVal text As String) As String
            Dim titleIndex As Integer = text.IndexOf("title='", StringComparison.Ordinal)
            If titleIndex < 0 Then Return Nothing
            titleIndex += 7

            Dim endIndex As Integer = text.IndexOf("'"c, titleIndex)
            Return text.Substring(titleIndex, endIndex - titleIndex)
        End Function

    End Class

End Namespace
