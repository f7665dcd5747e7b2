Imports System.Runtime.InteropServices
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.Converters.Output

    ''' <summary>
    '''  Class to convert data reader to text file.
    ''' </summary>
    ''' <seealso cref="IDataReaderConverter" />
    Friend Class DataReaderToTxtConverter
        Inherits DataReaderConverterBase

        ''' <summary>
        '''  Initializes a new instance of the <see cref="DataReaderToTxtConverter" /> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        '''  Links data reader with the generated Text.
        ''' </summary>
        ''' <param name="reader">Data reader.</param>
        Private Protected Overrides Sub DoConvertDataReader(reader As IDataSource)
            CalculateOutputColumns(reader)

            CalculateOutputFormats(reader, Nothing)

            Dim columnCount As Integer = OutputColumns.Count
            Dim widths(columnCount - 1) As Integer
            Dim alignRights(columnCount - 1) As Boolean

            ' expected total number of rows + the header
            Dim row As Integer = 0
            ' Row 0 is always the header slot, even when headers are skipped, so data starts at
            ' row 1. The buffer grows by 1000 rows at a time.
            Dim initRowLimit As Integer = 1000

            ' create the array to store all values
            Dim arrText(columnCount - 1, initRowLimit - 1) As String

            ' initialize the array by column headers
            If Not SkipHeaderOutput Then
                For col = 0 To columnCount - 1
                    arrText(col, row) = OutputColumns(col).AliasColumnName
                    If Not String.IsNullOrEmpty(OutputColumns(col).AliasColumnName) Then
                        widths(col) = OutputColumns(col).AliasColumnName.Length
                    End If
                Next
            End If

            Dim value As Object
            Dim maxRow As Integer = If(Limit > 0, Limit + 1, Integer.MaxValue - 1)
            RowNumber = 0
            For r = 0 To Offset - 1
                If Not reader.Read Then
                    ' no data anymore
                    Exit For
                End If
            Next

            Do While reader.Read()
                ' When the result has a single column, the first row is checked for a status
                ' string. Text starting with "fail" or "skip", or ending with "failed" or
                ' "skipped" (ignoring case), is thrown as ExternalException instead of being
                ' output.
                If RowNumber = 0 AndAlso reader.FieldCount = 1 Then

                    Dim s As String = TryCast(reader.GetValue(0), String)
                    If IsFailResult(s) Then
                        Throw New ExternalException(s)
                    ElseIf IsSkipResult(s) Then
                        Throw New ExternalException(s)
                    End If
                End If

                row += 1
                RowNumber += 1
                ' The row that hits maxRow is not stored, so row steps back to the last stored
                ' row. With Limit 10, maxRow is 11 and 10 data rows are kept.
                If RowNumber = maxRow Then
                    row -= 1
                    Exit Do
                End If

                ' check for the length of the array and expand it
                If row = initRowLimit Then
                    ' Rows are the second dimension because ReDim Preserve can only resize the
                    ' last one.
                    initRowLimit += 1000
                    ReDim Preserve arrText(columnCount - 1, initRowLimit - 1)
                End If
                For col = 0 To columnCount - 1
                    Dim col1 = OutputColumns(col)
                    value = GetReaderValue(reader, col1)
                    ' Null cells stay Nothing in the buffer and do not widen the column.
                    If value Is Nothing Then
                        Continue For
                    End If

                    If Not col1.FormatDetected Then
                        col1.FormatDetected = True
                        If DetectDatesInStrings Then
                            col1.FormatType = DetectActualStringFormat(value, col1.FormatType)
                        End If
                    End If
                    arrText(col, row) = GetValue(value, col1, alignRights(col))

                    ' Check the width of the column
                    Dim len As Integer = arrText(col, row).Length
                    ' A column's width is the longest of its header and all its values.
                    If len > widths(col) Then
                        widths(col) = len
                    End If
                Next
            Loop

            ' transpose array into the text-type array
            Result += GetText(arrText, row + 1, widths, alignRights)
            ' that's all
        End Sub

        Private IsRemovedLineEnd As Boolean

        ''' <summary>
        ''' Convert the buffer into the string.
        ''' </summary>
        ''' <param name="arr">The array containing text values.</param>
        ''' <param name="rowCount">Total row count.</param>
        ''' <param name="widths">Column widths.</param>
        ''' <param name="alignRights">Flags if the column values are right-aligned.</param>
        ''' <returns>The text accumulated in the arr-array.</returns>
        Private Function GetText(arr As Object(,), rowCount As Integer,
                                 widths As Integer(), alignRights As Boolean()) As String

            Dim NumCols As Integer = arr.GetLength(0)
            If NumCols = 0 Then
                Return Nothing
            End If
            ' A width of 5 gives "{0,5}" when right-aligned and "{0,-5}" when left-aligned. A
            ' left-aligned last column gets a plain "{0}", so lines carry no trailing padding.
            Dim formats(NumCols - 1) As String
            For col As Integer = 0 To NumCols - 1
                If alignRights(col) Then
                    formats(col) = "{0," & widths(col).ToString("G", OutputCulture) & "}"
                Else
                    formats(col) = "{0,-" & widths(col).ToString("G", OutputCulture) & "}"
                End If
            Next col
            ' the last entry - skip width value
            If Not alignRights(NumCols - 1) Then
                formats(NumCols - 1) = "{0}"
            End If

            Dim sb As New StringBuilder()
            Dim i As Integer
            ' the table header
            If Not SkipHeaderOutput Then
                ' Header titles are always left-aligned, even over right-aligned columns.
                For col As Integer = 0 To NumCols - 2
                    sb.AppendFormat(OutputCulture, "{0,-" & widths(col).ToString("G", OutputCulture) & "}", arr(col, 0))
                    sb.Append(" "c)
                Next col
                If alignRights(NumCols - 1) Then
                    sb.AppendFormat(OutputCulture, "{0,-" & widths(NumCols - 1).ToString("G", OutputCulture) & "}", arr(NumCols - 1, 0))
                Else
                    sb.Append(CStr(arr(NumCols - 1, 0)))
                End If
                sb.Append(NewLine)
            End If

            ' actual data
            For i = 1 To rowCount - 1
                ' Data rows run from index 1, because row 0 is the header slot. rowCount is the
                ' last stored row plus one.
                For col As Integer = 0 To NumCols - 2
                    sb.AppendFormat(OutputCulture, formats(col), arr(col, i))
                    sb.Append(" "c)
                Next col
                sb.AppendFormat(OutputCulture, formats(NumCols - 1), arr(NumCols - 1, i))
                sb.Append(NewLine)
            Next i
            ' A lone value with no header, as the first output of a single task, is written
            ' without its line break, e.g. just "42". The flag makes the next call add that line
            ' break to Result first.
            If rowCount = 2 AndAlso NumCols = 1 AndAlso SkipHeaderOutput AndAlso String.IsNullOrEmpty(Result) AndAlso sb.Length > 1 AndAlso IsSingleTask Then
                sb.Remove(sb.Length - NewLine.Length, NewLine.Length)
                IsRemovedLineEnd = True
            ElseIf IsRemovedLineEnd Then
                Result += NewLine
                IsRemovedLineEnd = False
            End If

            Return sb.ToString()

        End Function

        ' determine if this value represents 'skip' row
        ' all other values are considered as the file name.
        Private Shared Function IsSkipResult(s As String) As Boolean
            ' Matches text starting with "skip" or ending with "skipped", ignoring case. Null or
            ' empty text never matches.
            Return (Not String.IsNullOrEmpty(s)) AndAlso (s.StartsWith("skip", StringComparison.OrdinalIgnoreCase) OrElse s.EndsWith("skipped", StringComparison.OrdinalIgnoreCase))
        End Function

        ' determine if this value represents 'fail' row
        ' all other values are considered as the file name.
        Private Shared Function IsFailResult(s As String) As Boolean
            Return Not String.IsNullOrEmpty(s) AndAlso (s.StartsWith("fail", StringComparison.OrdinalIgnoreCase) OrElse s.EndsWith("failed", StringComparison.OrdinalIgnoreCase))
        End Function

    End Class
End Namespace
