Imports System.Globalization

Namespace Data.Converters.Parsers

    ''' <summary>
    ''' Represents a text column in the array
    ''' </summary>
    Friend Class TextColumn

        Public Property Name As String
        ''' <summary>
        ''' Starting position of column in the line
        ''' </summary>
        Public Property Start As Integer

        ''' <summary>
        ''' Length of text column in characters. If it is 0, is the last column.
        ''' </summary>
        Public Property Length As Integer

    End Class

    ''' <summary>
    ''' Parses fixed-width text. Column boundaries are spaces the first line shares with later
    ''' lines, and the first line supplies the column names.
    ''' </summary>
    Friend Class ParserText
        Implements IParser

        ''' <summary>
        ''' Gets or sets if add row num column to the table
        ''' </summary>
        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum

        ''' <summary>
        ''' Gets or sets the row num of the first row
        ''' </summary>
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase

        ''' <summary>
        ''' Gets or sets if text has row num column
        ''' </summary>
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum

        ''' <summary>
        ''' Gets or sets the first row index
        ''' </summary>
        Friend Property FirstRow As Integer? Implements IParser.FirstRow

        ''' <summary>
        ''' Nothing means not yet known. FillArray may detect a missing header and set False;
        ''' otherwise it sets True at the end.
        ''' </summary>
        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames

        ''' <summary>
        ''' False if the ParseText has executed
        ''' </summary>
        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="parserParameters">Additional parameters</param>
        Friend Sub New(parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
        End Sub

        ''' <summary>
        ''' Check if the text can be parsed
        ''' </summary>
        ''' <param name="text">Text data to test</param>
        ''' <returns>True if the text can be parsed, otherwise False</returns>
        Friend Shared Function IsText(ByVal text As String) As Boolean

            ' Any text is valid.
            If String.IsNullOrEmpty(text) Then Return False

            Return True

        End Function

        ''' <summary>
        ''' Get the roots of the data text
        ''' </summary>
        ''' <param name="text">Text data to get roots of</param>
        ''' <returns>The roots as a delimited text with ','</returns>
        ''' <remarks>Roots are commas delimited values</remarks>
        Friend Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots


            Return "Not implemented"

        End Function

        ''' <summary>
        ''' Read data from text and set the 2D array
        ''' </summary>
        ''' <param name="text">Data text</param>
        ''' <param name="arr">Ref parameter to set with the resulted array</param>
        ''' <param name="nextUrl">URL for the next page if is paging</param>
        ''' <remarks>The first row MUST be the header left trimmed</remarks>
        Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText

            ' Columns are detected anew from each text. Passing the property ByRef stores them
            ' back into Columns when ReadData returns.
            ReadData(text, arr, Me.Columns)
            ' Plain text has no paging, so nextUrl is always Nothing.
            nextUrl = Nothing

        End Sub

        ''' <summary>
        ''' Gets or stores the columns of the parser
        ''' </summary>
        Friend Property Columns As IList(Of TextColumn)

        Friend Shared Function GetColumns(ByVal text As String) As IList(Of TextColumn)

            ' Splitting on each character of Environment.NewLine with RemoveEmptyEntries also
            ' drops blank lines.
            Dim lines() As String = text.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

            Return GetColumns(lines)

        End Function

        ''' <summary>
        ''' Get the columns from the text
        ''' </summary>
        ''' <param name="lines">Text to parse</param>
        ''' <returns>The columns of the text</returns>
        ''' <remarks>Ensures that the lines delimited with <see cref="System.Environment.NewLine"/> </remarks>
        Friend Shared Function GetColumns(ByVal lines() As String) As IList(Of TextColumn)

            If lines Is Nothing OrElse lines.Length = 0 Then Return Array.Empty(Of TextColumn)()

            ' Get the spaces
            Dim spaces As New HashSet(Of Integer)
            ' Candidate boundaries are the space positions of the first line. Later lines remove
            ' those where they hold another character.
            Dim line As String = lines(0)

            ' Get the initial spaces
            For i As Integer = 0 To line.Length - 1
                If CStr(line(i)) = " " Then spaces.Add(i)
            Next

            ' Get the common spaces for the lines
            For i As Integer = 1 To lines.Length - 1
                line = lines(i)

                ' Remove spaces not present in the line
                For Each j As Integer In spaces.ToArray()
                    If line.Length <= j Then Exit For
                    If CStr(line(j)) <> " " Then spaces.Remove(j)
                Next

            Next

            ' Split the text
            Dim cols As New List(Of TextColumn)
            Dim lastSpace As Integer = 0
            Dim ls As New List(Of Integer)(spaces.ToArray())
            ls.Sort()

            ' Cap the list in the header's length
            For i As Integer = ls.Count - 1 To 0 Step -1
                If ls(i) > lines(0).Length Then ls.RemoveAt(i)
            Next

            ' The header length is the last boundary, so the last named column ends where the
            ' header ends.
            ls.Add(lines(0).Length)

            For Each space As Integer In ls
                If space <= lastSpace Then Continue For

                ' Get the column name
                Dim colName As String = lines(0).Substring(lastSpace, space - lastSpace).Trim()

                ' A column runs from after the previous boundary up to this one, excluding the
                ' separator. Header "ID  NAME" gives ID (Start 0, Length 2) and NAME (Start 3,
                ' Length 5); the second adjacent space is skipped by the Continue.
                Dim col As New TextColumn With {.Name = colName, .Start = lastSpace, .Length = space - lastSpace}
                cols.Add(col)

                lastSpace = space + 1

            Next

            ' Remove fake columns en heading
            For i As Integer = cols.Count - 1 To 1 Step -1
                Dim col As TextColumn = cols(i)
                If String.IsNullOrEmpty(col.Name) Then
                    cols(i - 1).Length += col.Length + 1
                    cols.RemoveAt(i)
                End If
            Next

            Return cols

        End Function

        ''' <summary>
        ''' lines(0) is the header line, or the first data line when FirstRowHasNames is False.
        ''' Dimension 0 of arr is the column and dimension 1 the row.
        ''' </summary>
        Friend Sub FillArray(ByVal lines() As String, ByVal columns As IList(Of TextColumn), ByRef arr As Object(,))

            If lines Is Nothing OrElse lines.Length = 0 Then Return
            If columns Is Nothing OrElse columns.Count = 0 Then Return

            ' Check if has row num
            ' columns.Name has the first row of the text
            If String.Equals(columns(0).Name, "_RowNum", StringComparison.OrdinalIgnoreCase) OrElse
              String.Equals(columns(0).Name, "#", StringComparison.Ordinal) Then
                ' This is a row num column
                Me.HasRowNum = True
                Me.FirstRowHasNames = True
                If Not Me.AddRowNum.HasValue Then Me.AddRowNum = True
            Else
                If Not Me.HasRowNum.HasValue Then Me.HasRowNum = False
                If Not Me.AddRowNum.HasValue Then Me.AddRowNum = False
                If Not Me.RowNumBase.HasValue Then Me.RowNumBase = 0
            End If

            ' The numbers of rows.
            Dim totalRows As Integer = lines.Length
            Dim cols As Integer = columns.Count - 1

            ' Sets the variables and the number of column
            ReDim arr(cols + If(Me.AddRowNum, If(Me.HasRowNum, 0, +1), If(Me.HasRowNum, -1, 0)), totalRows - 1 + If(If(Me.FirstRowHasNames, True), 0, +1))

            ' Determine whether to skip the row num column
            Dim RowIndex As Integer = If(Me.HasRowNum AndAlso Not Me.AddRowNum, 1, 0)
            Dim LastCol As Integer = arr.GetUpperBound(0)

            ' Properties
            Dim StartIndex As Integer = If(Me.AddRowNum, If(Me.HasRowNum, 0, +1), If(Me.HasRowNum, -1, 0))
            ' Row numbers written are the array row plus this value. With a header row, the first
            ' data row (row 1) gets RowNumBase.
            Dim ColumnIndex As Integer = Me.RowNumBase.GetValueOrDefault() - 1

            ' Value to add the RowNum in from the file
            Dim AddRowNumCol As Boolean = If(Me.HasRowNum = False AndAlso Me.AddRowNum = True, True, False)

            ' Loop by row values
            Dim StartRow As Integer = 0

            ' This is the case where first row is data
            If Me.FirstRowHasNames = False Then
                ' Add F1, F2... Fn text
                For Col As Integer = RowIndex To columns.Count - 1
                    arr(Col + StartIndex, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", Col + 1)
                Next

                StartRow = 1
            End If

            ' When FirstRowHasNames is unset, the missing-header check runs once, at array row 3.
            ' A value of -1 never matches a row, so it disables the check.
            Dim MoreRows As Integer = If(Me.FirstRowHasNames IsNot Nothing, -1, 3)

            ' A single column takes the whole trimmed line and ignores widths.
            If columns.Count = 1 Then
                ' Just get the text from the source and not retain a specific number of characters, getting the text directly from the data.
                If AddRowNumCol = True Then
                    ' If has no row num colum, sets row num column

                    For i As Integer = 0 To lines.Length - 1
                        Dim RowNumIndex As Integer = i + StartRow
                        arr(0, RowNumIndex) = RowNumIndex + ColumnIndex
                        arr(1, RowNumIndex) = lines(i).Trim()
                    Next
                Else
                    For i As Integer = 0 To lines.Length - 1
                        arr(0, i + StartRow) = lines(i).Trim()
                    Next
                End If
            Else
                ' Get columns
                For i As Integer = 0 To lines.Length - 1
                    Dim RowIndx As Integer = i + StartRow

                    ' Try to fix no header text.
                    If RowIndx = MoreRows Then
                        ' On success, the rows read so far have moved down one. This and later
                        ' lines go one row lower, and ColumnIndex stays so the first data row
                        ' keeps RowNumBase.
                        If FixNoHeaders(arr, Me.AddRowNum.Value, RowIndx) Then
                            RowIndx = RowIndx + 1
                            StartRow += 1
                            Me.FirstRowHasNames = False
                        End If
                    End If

                    ' Write data is AddRowNumCol is true, this indicates there is no column of row number in the data or is not selected to view.
                    If AddRowNumCol Then
                        arr(0, RowIndx) = RowIndx + ColumnIndex
                    End If

                    ' Columns a line does not reach leave the cell Nothing; a column the line
                    ' only partly covers takes what is there.
                    For j As Integer = RowIndex To columns.Count - 2
                        Dim col As TextColumn = columns(j)
                        If col.Start < lines(i).Length Then arr(j + StartIndex, RowIndx) = (If(col.Length = 0, lines(i).Substring(col.Start), lines(i).Substring(col.Start, Math.Min(col.Length, lines(i).Length - col.Start)))).Trim()
                    Next

                    ' The last column takes the rest of the line from its start, so it may be
                    ' wider than its header. Lines that do not reach it leave the cell Nothing.
                    Dim k As Integer = columns(columns.Count - 1).Start
                    If k < lines(i).Length Then arr(LastCol, RowIndx) = lines(i).Substring(k).Trim()

                Next

            End If

            ' Written last so it replaces any row number the loop put in arr(0, 0) for the header
            ' line.
            If AddRowNumCol Then arr(0, 0) = "_RowNum"
            ' Still Nothing here means no missing header was detected.
            If Me.FirstRowHasNames Is Nothing Then Me.FirstRowHasNames = True

        End Sub

        ''' <summary>
        ''' Fix a text that has no header
        ''' </summary>
        ''' <param name="arr">The data array to fix</param>
        ''' <param name="hasRowNum">If the data array has a row num column</param>
        ''' <param name="lastRow">The row that triggered the error of fixing the header</param>
        ''' <returns>True if fixed the haeader. Otherwise, False.</returns>
        Friend Shared Function FixNoHeaders(ByRef arr As Object(,), ByVal hasRowNum As Boolean, lastRow As Integer) As Boolean
            ' Check if has no headers
            Dim colCount As Integer = 0
            ' Counts columns whose row-0 value reappears in rows 1 to lastRow. Two or more such
            ' columns suggest row 0 is data, not names. Column 0 is skipped when it holds row
            ' numbers.
            For i As Integer = If(hasRowNum, 1, 0) To arr.GetUpperBound(0)
                ' Compare 1st column with any other column
                For j As Integer = 1 To lastRow
                    If Object.Equals(arr(i, 0), arr(i, j)) Then
                        colCount += 1
                        Exit For
                    End If
                Next
            Next

            If colCount < 2 Then Return False

            ' Appears it has no headers

            ' Recreates the array
            ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1))

            ' Insert F1... if not added elsewhere
            For j As Integer = If(hasRowNum, 1, 0) To arr.GetUpperBound(0)
                ' Copies from the bottom so no row is overwritten before it is moved.
                For i As Integer = lastRow To 0 Step -1
                    arr(j, i + 1) = arr(j, i)
                Next
                ' Names use the array column index plus one, so with a row-number column they
                ' start at F2.
                arr(j, 0) = String.Format(CultureInfo.InvariantCulture, "F{0}", j + 1)
            Next

            If hasRowNum Then
                ' The row-number column is not shifted. Row lastRow, not yet numbered, gets row
                ' lastRow - 1's number plus one.
                arr(0, lastRow) = CInt(arr(0, lastRow - 1)) + 1
            End If

            Return True

        End Function

        ''' <summary>
        ''' Get the data columns and the data array of the text.
        ''' </summary>
        ''' <param name="text">Delimited text to get data.</param>
        ''' <param name="arr">Data array to fill.</param>
        ''' <param name="columns">Columns to process</param>
        Friend Sub ReadData(ByVal text As String, ByRef arr(,) As Object, ByRef columns As IList(Of TextColumn))

            ' Empty or Nothing text sets arr to Nothing and leaves columns unchanged.
            If String.IsNullOrEmpty(text) Then
                arr = Nothing
                Return
            End If

            Dim lines() As String = text.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            columns = GetColumns(lines)

            FillArray(lines, columns, arr)

        End Sub

        ''' <summary>
        ''' Gets the next page URL if is paging.
        ''' </summary>
        ''' <param name="text">Text to parse.</param>
        ''' <param name="nextUrl">Variable to assign the next page URL value.</param>
        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl

            ' Not used in this class
            nextUrl = Nothing

        End Sub

    End Class

End Namespace
