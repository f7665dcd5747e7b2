Imports System.Text
Imports Galtario.Data.Utilities

Namespace Data.Converters.Output

    ''' <summary>
    ''' Class to convert data reader to CSV-formatted text file.
    ''' </summary>
    ''' <seealso cref="Data.Converters.Output.DataReaderConverterBase" />
    Friend Class DataReaderToCsvConverter
        Inherits DataReaderConverterBase

        Private _Separator As String = ";"

        Friend Sub New()
            DefaultDateTimeFormat = "yyyy-MM-dd HH:mm:ss"
            DefaultDateFormat = "yyyy-MM-dd"
            DefaultTimeFormat = "HH:mm:ss"
        End Sub

        ''' <summary>
        ''' Gets or sets separator.
        ''' NOTE: 'Tab' means ascii9.
        ''' </summary>
        ''' <value>The LISTSEP property value.</value>
        Public Property Separator As String
            Get
                Return _Separator
            End Get
            Set
                ' Only "tab", in any case, maps to the tab character. Every other value, including
                ' an empty string, is stored as given.
                If String.Equals(Value, "tab", StringComparison.OrdinalIgnoreCase) Then
                    _Separator = Chr(9)
                Else
                    _Separator = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets string quote.
        ''' </summary>
        ''' <value>The QuoteChar.</value>
        Public Property QuoteChar As String = """"

        ''' <summary>
        '''  Gets or sets escape char for quoted string values.
        '''  The default is quoting (" - "").
        ''' </summary>
        ''' <value>
        '''  The EscapeChar value.
        ''' </value>
        Public Property EscapeChar As String = """"

        ''' <summary>
        ''' Gets or sets the name of quoted columns.
        ''' </summary>
        ''' <value>The QuotedColumns value.</value>
        Public Property QuotedColumns As IList(Of String)

        ''' <summary>
        '''  Links data reader with the generated Text.
        ''' </summary>
        ''' <param name="reader">Data reader to link.</param>
        Private Protected Overrides Sub DoConvertDataReader(reader As IDataSource)
            RowNumName = "_RowNum"
            CalculateOutputColumns(reader)
            ' Listed columns are forced to String and marked as detected, so the per-value
            ' detection in AppendData never overrides them. Names are matched against the source
            ' column, ignoring case.
            If QuotedColumns IsNot Nothing AndAlso QuotedColumns.Count > 0 Then
                ' there are some formatted columns
                Dim columns As New HashSet(Of String)(QuotedColumns, StringComparer.OrdinalIgnoreCase)
                For Each col In OutputColumns
                    If columns.Contains(col.SourceColumnName) Then
                        col.FormatType = OutputFormatType.String
                        col.FormatDetected = True
                    End If
                Next
            End If

            ' Runs after the forced String types are set, so they are in place when formats are
            ' calculated.
            CalculateOutputFormats(reader, QuoteChar)

            Dim sb As New StringBuilder()
            AppendHeaders(sb)
            Dim rowCount As Integer = AppendData(reader, sb)
            Result += sb.ToString()

        End Sub

        Private Sub AppendHeaders(sb As StringBuilder)
            If SkipHeaderOutput Then
                Return
            End If

            If OutputColumns.Count = 0 Then
                Return
            End If

            ' Headers always double the quote character, whatever EscapeChar is. With the default
            ' quote, a"b becomes a""b.
            Dim doubleQuote = QuoteChar & QuoteChar
            For i = 0 To OutputColumns.Count - 1
                Dim c As OutputColumn = OutputColumns(i)
                Dim title As String = c.AliasColumnName
                If Not String.IsNullOrEmpty(QuoteChar) Then
                    ' replace quotes in the title to the doubles.
                    title = title.Replace(QuoteChar, doubleQuote)
                End If
                sb.Append(String.Format(OutputCulture, c.Format, title))
                sb.Append(Separator)
            Next
            ' Every title is followed by the separator, so this drops the separator appended
            ' after the last title.
            sb.Remove(sb.Length - Len(Separator), Len(Separator))
            sb.Append(NewLine)
        End Sub

        Private Function AppendData(reader As IDataSource, sb As StringBuilder) As Integer
            Dim d As Object
            Dim value As String
            Dim alignRight As Boolean

            ' RowNumber is incremented before this check, so Limit 10 gives maxRow 11: rows 1-10
            ' are written, and the 11th is read but dropped. Limit 0 or less means no limit.
            Dim maxRow As Integer = If(Limit > 0, Limit + 1, Integer.MaxValue - 1)
            RowNumber = 0
            ' Skips Offset rows. If the reader runs out first, the main loop reads nothing more.
            For r = 0 To Offset - 1
                If Not reader.Read Then
                    ' no data anymore
                    Exit For
                End If
            Next

            Do While reader.Read()

                RowNumber += 1
                If RowNumber = maxRow Then
                    Exit Do
                End If
                For i = 0 To OutputColumns.Count - 1
                    ' The separator goes before every column but the first, so data lines have no
                    ' trailing separator.
                    If i > 0 Then
                        sb.Append(Separator)
                    End If

                    Dim col As OutputColumn = OutputColumns(i)
                    d = GetReaderValue(reader, col)

                    ' A null cell writes nothing under a bare "{0}" (3 characters). Longer formats
                    ' still emit their literal text around the empty value.
                    If d Is Nothing Then
                        If col.Format.Length > 3 Then
                            sb.AppendFormat(OutputCulture, col.Format, d)
                        End If
                        Continue For
                    End If
                    ' The type is detected from the first non-null value of a column only. Later
                    ' values reuse it.
                    If Not col.FormatDetected Then
                        col.FormatDetected = True
                        If DetectDatesInStrings Then
                            col.FormatType = DetectActualStringFormat(d, col.FormatType)
                        End If
                    End If
                    value = GetValue(d, col, alignRight)
                    sb.AppendFormat(OutputCulture, col.Format, value)
                Next
                sb.Append(NewLine)
            Loop

            ' When the limit stops the loop, the count includes the dropped row, e.g. 11 for Limit
            ' 10.
            Return RowNumber
        End Function

#Region "Generate data"

        ''' <summary>
        '''  Converts the column or parameter value to text.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Text representing the value.</returns>
        Private Protected Overrides Function GetStringValue(value As String) As String
            ' With a quote character, embedded quotes become EscapeChar & QuoteChar (a"b gives
            ' a""b by default). Without one, a value holding the separator is wrapped in double
            ' quotes, and anything else is unchanged.
            If Not String.IsNullOrEmpty(QuoteChar) Then
                value = value.Replace(QuoteChar, EscapeChar & QuoteChar)
            ElseIf value.IndexOf(Separator, StringComparison.Ordinal) >= 0 Then
                value = """" & value & """"
            Else
            End If
            Return value
        End Function

#End Region
    End Class
End Namespace
