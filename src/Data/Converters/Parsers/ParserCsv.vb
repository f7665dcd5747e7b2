' Turns delimited text into a two-dimensional Object array indexed (column, row), with row 0
' holding the column names. IsCSV and GetColumnSeparator choose a separator from the first line of
' the text. ReadData drives a CsvReader state machine: it reads the first row on its own to size
' the array and settle row-number handling, then streams the remaining rows in a second loop. The
' nullable AddRowNum, HasRowNum and FirstRowHasNames mean "detect" while Nothing. ReadData
' resolves them and leaves them set on the instance, together with ColumnSeparator and
' QuotedColumns.
Option Explicit On
Option Strict On
Option Infer On

Imports Galtario.Data.Converters.Utils

Namespace Data.Converters.Parsers
    Friend Class ParserCsv
        Implements IParser

        Friend Sub New(parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
            If parserParameters IsNot Nothing Then
                ParserUtils.SetParserValue(parserParameters, "InputSeparator", Me.ColumnSeparator)
                ParserUtils.SetParserValue(parserParameters, "Unquote", Me.Unquote)
            End If
        End Sub

        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned
        Friend Property Unquote As Boolean = True
        ''' <summary>
        ''' When left empty, ReadData fills it from GetColumnSeparator and keeps it for later calls
        ''' on the same instance.
        ''' </summary>
        Friend Property ColumnSeparator As String
        ''' <summary>
        ''' ReadData clears it on each call and refills it with the row-0 names of columns in which
        ''' a data value was quoted.
        ''' </summary>
        Friend ReadOnly Property QuotedColumns As New List(Of String)

        ''' <summary>
        ''' A non-null InputSeparator parameter accepts any non-empty text. Otherwise the text
        ''' counts as CSV when GetColumnSeparator does not return its NullChar result.
        ''' </summary>
        Friend Shared Function IsCSV(text As String, parserParameters As IDictionary(Of String, Object)) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            If parserParameters IsNot Nothing Then
                Dim value As Object = Nothing
                If parserParameters.TryGetValue("InputSeparator", value) AndAlso value IsNot Nothing Then Return True
            End If
            Return GetColumnSeparator(text) <> ControlChars.NullChar
        End Function

        ''' <summary>
        ''' Only the first 15 characters are checked, trimmed and with double quotes removed, so
        ''' both _RowNum and "_RowNum" match, ignoring case.
        ''' </summary>
        Friend Shared Function GetHasRowNum(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Dim firstValue = text.Substring(0, If(text.Length > 15, 15, text.Length)).Trim().Replace("""", "")
            Return firstValue.StartsWith("_RowNum", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Counts candidate separators on the first line only, by comparing its length before and
        ''' after removing each one. A double comma wins when every comma sits in a pair; for
        ''' a,,b,,c both colCount1 and colCount2 are 4. Otherwise the strictly most frequent of
        ''' semicolon, comma and tab wins, and in a tie any semicolon wins, so a,b;c gives ";". A
        ''' single quoted field gives ",", and anything else gives a NullChar string.
        ''' </summary>
        Friend Shared Function GetColumnSeparator(text As String) As String
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim r As Integer = text.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            Dim l As String
            If r < 0 Then
                l = text
            Else
                l = text.Substring(0, r)
            End If
            Dim LenL As Integer = l.Length
            ' Each non-overlapping ",," removed drops two characters. For a,,,b this gives 2
            ' against 3 commas, which falls through to the plain comma case.
            Dim colCount1 As Integer = LenL - l.Replace(",,", "").Length
            Dim colCount2 As Integer = LenL - l.Replace(",", "").Length
            Dim colCount3 As Integer = LenL - l.Replace(";", "").Length
            Dim colCount4 As Integer = LenL - l.Replace(ControlChars.Tab, "").Length
            If colCount1 > 0 AndAlso colCount1 = colCount2 AndAlso colCount2 > colCount4 AndAlso colCount2 > colCount3 Then
                Return ",,"
            ElseIf colCount3 > colCount2 AndAlso colCount3 > colCount4 Then
                Return ";"
            ElseIf colCount2 > colCount3 AndAlso colCount2 > colCount4 Then
                Return ","
            ElseIf colCount4 > colCount3 AndAlso colCount4 > colCount2 Then
                Return ControlChars.Tab
            ElseIf colCount3 > 0 Then
                Return ";"
            ElseIf l.Length > 2 AndAlso l.StartsWith("""", StringComparison.Ordinal) AndAlso l.EndsWith("""", StringComparison.Ordinal) Then
                Return ","
            End If
            Return ControlChars.NullChar
        End Function


        ''' <summary>
        ''' CrLf is tried first because CRLF text also contains bare Cr and Lf. Returns the first
        ''' form found, or Nothing when the text has no line break.
        ''' </summary>
        Friend Shared Function GetLineSeparator(text As String) As String
            If String.IsNullOrEmpty(text) Then Return Nothing
            For Each s In New String() {ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}
                If text.IndexOf(s, StringComparison.Ordinal) >= 0 Then Return s
            Next
            Return Nothing
        End Function

        Friend Shared Function GetQuoteChar(text As String) As Char
            If String.IsNullOrEmpty(text) Then Return """"c
            Return """"c
        End Function

        Friend Function GetRoots(text As String) As String
            Return "Not implemented"
        End Function

        Private Function IParser_GetRoots(text As String) As String Implements IParser.GetRoots
            Return GetRoots(text)
        End Function

        Friend Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String)
            ReadData(text, arr)
            nextUrl = Nothing
        End Sub

        Private Sub IParser_ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
            ParseText(text, arr, nextUrl)
        End Sub

        ''' <summary>
        ''' Fills arr as (column, row) with row 0 as the header. The first row's field count fixes
        ''' the column dimension, and CsvReader.GetRowCount fixes the row dimension. When a later
        ''' row has more fields than the first, the extra fields are appended to the last column,
        ''' joined by ColumnSeparator.
        ''' </summary>
        Friend Sub ReadData(text As String, ByRef arr As Object(,))
            If String.IsNullOrEmpty(text) Then
                arr = Nothing
                Return
            End If
            If String.IsNullOrEmpty(Me.ColumnSeparator) Then
                Me.ColumnSeparator = GetColumnSeparator(text)
            End If
            Dim quoteChar As Char = GetQuoteChar(text)
            Dim csv As New CsvReader(text, Me.ColumnSeparator, quoteChar)
            Dim csvState As CsvReaderState = csv.ReadNext()
            'Jump to first row
            If FirstRow IsNot Nothing Then
                For i As Integer = 2 To FirstRow.Value
                    Do Until csvState = CsvReaderState.RowEnd
                        csvState = csv.ReadNext()
                    Loop
                    csvState = csv.ReadNext()
                Next
            End If

            Dim curRow As New List(Of String)
            Do Until csvState = CsvReaderState.RowEnd
                If csvState <> CsvReaderState.ColumnEnd Then
                    csvState = csv.ReadNext()
                    Continue Do
                End If
                Dim value As String = Nothing
                If Unquote Then
                    csv.GetUnquotedValue(value)
                Else
                    csv.GetValue(value)
                End If
                curRow.Add(value)
                csvState = csv.ReadNext()
            Loop

            ' A first cell of _RowNum means the input already has a row-number column and a header
            ' row, so AddRowNum defaults to True and that column is kept.
            If String.Equals(curRow(0), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                HasRowNum = True
                FirstRowHasNames = True
                If AddRowNum Is Nothing Then AddRowNum = True
            Else
                If HasRowNum Is Nothing Then HasRowNum = False
                If AddRowNum Is Nothing Then AddRowNum = False
                If RowNumBase Is Nothing Then RowNumBase = 0
            End If
            Dim rowCount As Integer = CsvReader.GetRowCount(text, quoteChar) - If(FirstRow Is Nothing OrElse FirstRow.Value < 2, 0, FirstRow.Value - 1)
            ' Adding row numbers to a source without them adds a column, keeping existing ones
            ' adds none, and dropping them removes one. An extra row is reserved only when
            ' FirstRowHasNames is explicitly False; Nothing counts as having names.
            ReDim arr(curRow.Count - 1 + If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0)), rowCount - 1 + If(If(FirstRowHasNames, True), 0, 1))
            Dim hasQuotes(arr.GetUpperBound(0)) As Boolean
            Dim startCol As Integer = If(HasRowNum AndAlso Not AddRowNum, 1, 0), endCol As Integer = arr.GetUpperBound(0), offsetCol As Integer = If(AddRowNum, If(HasRowNum, 0, 1), If(HasRowNum, -1, 0))
            ' base is RowNumBase minus one, so arr row n is numbered n + base. With RowNumBase 1,
            ' the first data row (curLine 1) gets 1.
            Dim base As Integer = If(RowNumBase Is Nothing, 0, RowNumBase.Value) - 1, autoRowNum As Boolean = AddRowNum.Value AndAlso Not HasRowNum.Value
            Dim curLine As Integer = 0
            'First line
            If FirstRowHasNames IsNot Nothing AndAlso Not FirstRowHasNames.Value Then
                For iCol As Integer = startCol To curRow.Count - 1
                    arr(iCol + offsetCol, 0) = String.Format(Globalization.CultureInfo.InvariantCulture, "F{0}", iCol + 1)
                Next
                curLine += 1
                If autoRowNum Then arr(0, curLine) = 1 + base
            End If
            If autoRowNum Then arr(0, 0) = "_RowNum"
            For iCol As Integer = startCol To curRow.Count - 1
                arr(iCol + offsetCol, curLine) = curRow(iCol)
            Next
            ' While FirstRowHasNames is unknown, the header guess is checked once, when the row
            ' after arr row 3 starts. Otherwise -1 never equals curLine, so the check never runs.
            Dim getHasNames As Integer = If(FirstRowHasNames Is Nothing, 3, -1)
            ' Starting one before offsetCol puts each row's first value at offsetCol. With
            ' offsetCol -1, the source row-number value lands on -1 and is skipped by the col >= 0
            ' test.
            Dim col As Integer = offsetCol - 1
            Do Until csvState = CsvReaderState.FileEnd
                Select Case csvState
                    Case CsvReaderState.ColumnStart
                    Case CsvReaderState.ColumnEnd
                        col += 1
                        If col >= 0 Then
                            Dim value As String = Nothing
                            If Unquote Then
                                If csv.GetUnquotedValue(value) AndAlso col <= endCol Then hasQuotes(col) = True
                            Else
                                csv.GetValue(value)
                            End If
                            If col <= endCol Then
                                arr(col, curLine) = value
                            Else
                                arr(endCol, curLine) = CStr(arr(endCol, curLine)) + ColumnSeparator + value
                            End If
                        End If

                    Case CsvReaderState.RowStart
                        If curLine = getHasNames Then
                            ' When FixNoHeaders inserts a generated header row, curLine moves one
                            ' further so it stays on the same data.
                            If FixNoHeaders(arr, AddRowNum.Value, curLine) Then
                                curLine += 1
                                FirstRowHasNames = False
                            End If
                        End If
                        curLine += 1
                        col = offsetCol - 1
                        If autoRowNum Then arr(0, curLine) = curLine + base

                    Case CsvReaderState.RowEnd
                End Select
                csvState = csv.ReadNext()
            Loop

            'Set QuotedColumns
            QuotedColumns.Clear()
            For index = 0 To hasQuotes.GetUpperBound(0)
                If hasQuotes(index) Then QuotedColumns.Add(CStr(arr(index, 0)))
            Next

            ' Reaching the end still undecided means no reclassification happened, so the first
            ' row is recorded as the header.
            If FirstRowHasNames Is Nothing Then FirstRowHasNames = True
        End Sub

        ''' <summary>
        ''' arr is (column, row), so iRow walks columns and iCol walks rows 1 to lastRow. A column
        ''' is a hit when its row-0 value reappears in one of those rows. Two or more hits mean row
        ''' 0 is taken as data: each column from begin shifts down one row and gets F plus its index
        ''' plus one in row 0, so column 2 becomes F3.
        ''' </summary>
        Friend Shared Function FixNoHeaders(ByRef arr As Object(,), hasRowNum As Boolean, lastRow As Integer) As Boolean
            Dim hits As Integer = 0
            Dim begin As Integer = If(hasRowNum, 1, 0)
            For iRow As Integer = begin To arr.GetUpperBound(0)
                For iCol = 1 To lastRow
                    If Object.Equals(arr(iRow, 0), arr(iRow, iCol)) Then
                        hits += 1
                        Exit For
                    End If
                Next
            Next
            If hits < 2 Then Return False
            ' ReDim Preserve may change only the last dimension, here the rows, and GetLength(1)
            ' as the new upper bound adds exactly one row.
            ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1))
            For iRow As Integer = begin To arr.GetUpperBound(0)
                For iCol As Integer = lastRow To 0 Step -1
                    arr(iRow, iCol + 1) = arr(iRow, iCol)
                Next
                arr(iRow, 0) = String.Format(Globalization.CultureInfo.InvariantCulture, "F{0}", iRow + 1)
            Next
            ' Column 0 is not shifted, so the row-number column only gains the next number for the
            ' row that moved down to lastRow + 1.
            If begin = 1 Then arr(0, lastRow + 1) = CInt(arr(0, lastRow)) + 1
            Return True
        End Function

        Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            nextUrl = Nothing
        End Sub

    End Class
End Namespace
