Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml
Imports Galtario.Data.DbCore
Imports Galtario.Data.Utilities

Namespace Data.Converters.Output

    ''' <summary>
    '''  Class to convert data reader to Json text file.
    ''' </summary>
    ''' <seealso cref="DataReaderConverterBase" />
    Friend Class DataReaderToJsonConverter
        Inherits DataReaderConverterBase

        Friend Sub New()
            ' The quoted literals make dates come out as JSON strings: the value is written as
            ' yyyy-MM-ddTHH:mm:ss inside double quotes.
            DefaultDateTimeFormat = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'"
            DefaultDateFormat = "'""'yyyy'-'MM'-'dd'""'"
            DefaultTimeFormat = "'""'HH':'mm':'ss'""'"
        End Sub

        ''' <summary>
        ''' Links data reader with the generated Text.
        ''' </summary>
        ''' <param name="reader">The data source.</param>
        Private Protected Overrides Sub DoConvertDataReader(reader As IDataSource)

            CalculateOutputColumns(reader)
            CalculateOutputFormats(reader, Nothing)

            Dim fieldCount As Integer = OutputColumns.Count
            Dim value As Object = Nothing
            Dim text As String
            ' The per-column text is built once. Every row starts with ",{", every later column
            ' with ",", and only the last column closes with "}" and a line break. Names pass
            ' through XmlConvert.EncodeName, so a space becomes _x0020_.
            Dim hdrStart(fieldCount - 1) As String
            Dim hdrEnd(fieldCount - 1) As String
            For i = 0 To fieldCount - 1
                Dim field = XmlConvert.EncodeName(OutputColumns(i).AliasColumnName)
                hdrStart(i) = If(i = 0, ",{""", ",""") & field & """:"
                hdrEnd(i) = If(i = fieldCount - 1, "}" & NewLine, Nothing)
            Next
            Dim sb = New StringBuilder()
            ' Limit 10 gives maxRow 11: the 11th row is read but not written. Limit 0 or less
            ' means no limit.
            Dim maxRow As Integer = If(Limit > 0, Limit + 1, Integer.MaxValue - 1)
            RowNumber = 0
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
                For i = 0 To fieldCount - 1
                    Dim col As OutputColumn = OutputColumns(i)
                    value = GetReaderValue(reader, col)

                    ' Null cells become the JSON literal null and skip type detection.
                    If value Is Nothing Then
                        text = "null"
                    Else
                        If Not col.FormatDetected Then
                            col.FormatDetected = True
                            If DetectDatesInStrings Then
                                col.FormatType = DetectActualStringFormat(value, col.FormatType)
                            End If
                        End If
                        ' ignore alignRight value
                        text = GetValue(value, col, Nothing)
                    End If
                    sb.Append(hdrStart(i))
                    sb.Append(text)
                    sb.Append(hdrEnd(i))
                Next
            Loop

            ' With no rows, nothing is appended at all, not even an empty array.
            If sb.Length = 0 Then
                Return
            End If

            ' Turns the first row's leading comma into "[". The output then reads "[{..}",
            ' ",{..}", ... and is closed by "]".
            sb.Replace(","c, "["c, 0, 1)
            sb.Append("]")
            sb.Append(NewLine)
            ' A single cell whose string starts with "{" or "[" after leading whitespace is output
            ' as is, instead of being wrapped in an array. Here value still holds that one cell.
            If fieldCount = 1 AndAlso RowNumber = 1 Then
                ' 1 column
                ' 1 row ==> the cell may hold ready JSON text
                If value Is Nothing Then
                    ' 1 cell ==> empty result
                    Return
                End If

                Dim s = TryCast(value, String)
                If s IsNot Nothing AndAlso (s.TrimStart().StartsWith("{", StringComparison.Ordinal) OrElse s.TrimStart().StartsWith("[", StringComparison.Ordinal)) Then
                    Result += s
                    Return
                End If
            End If
            Result += sb.ToString()
        End Sub

#Region "Generate data"

        ''' <summary>
        '''  Converts the value to boolean.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>true/false</returns>
        Private Protected Overrides Function GetBooleanValue(value As Boolean) As String
            ' Boolean.ToString gives "True" or "False", but JSON needs lowercase.
            Return value.ToString().ToLowerInvariant()
        End Function

        ''' <summary>
        '''  Converts the value to Guid in the proper format.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Guid as a quoted string.</returns>
        Private Protected Overrides Function GetGuidValue(value As Guid) As String
            Return """" & value.ToString() & """"
        End Function

        ''' <summary>
        ''' Converts the column or parameter value to binary format.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Expression representing the value.</returns>
        Private Protected Overrides Function GetBinaryValue(value As Byte()) As String
            ' Bytes go out as a quoted string with the "0x" prefix, since JSON has no binary type.
            Return """" & DbDataReaderCommonFunctions.ConvertByteArrayToHexString(value, "0x", Nothing) & """"
        End Function

        ''' <summary>
        '''  Analyzes and converts the value (string) to binary format.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Expression representing the blob value.</returns>
        Private Protected Overrides Function GetBinaryValue(value As String) As String
            If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then
                Return GetStringValue(value)
            End If
            ' Both "\xAB" and "X'AB'" become the quoted "0xAB". The X' form drops its first two
            ' characters and its last one. Any other text is encoded as a plain string.
            Select Case value.Substring(0, 2)
                Case "0x"
                    Return """" & value & """"
                Case "\x"
                    Return """0" & value.Substring(1) & """"
                Case "X'"
                    Return """0x" & value.Substring(2, value.Length - 3) & """"

                Case Else
                    Return GetStringValue(value)
            End Select
        End Function

        ''' <summary>
        '''  Converts the column or parameter value to Guid in the proper DB format.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Guid as a quoted string.</returns>
        Private Protected Overrides Function GetGuidValue(value As String) As String
            Return """" & value & """"
        End Function

        ''' <summary>
        ''' These characters are escaped with a backslash: backslash, slash, double quote and all
        ''' control characters below &amp;H20.
        ''' </summary>
        Private Shared ReadOnly QuotedChars As Char() = New Char() {"\"c, "/"c, ControlChars.Quote}.Concat(Enumerable.Range(0, 32).Select(Function(i) ChrW(i))).ToArray()

        ''' <summary>
        '''  Converts the column or parameter value to text.
        ''' </summary>
        ''' <param name="value">The value to convert.</param>
        ''' <returns>Text representing the value.</returns>
        Private Protected Overrides Function GetStringValue(value As String) As String
            Return JsonEncode(value)
        End Function

        ''' <summary>
        ''' Converts the string value to Json-encoded string.
        ''' The string is enclosed by the quotes.
        ''' </summary>
        ''' <param name="value">The string value.</param>
        ''' <returns>The Json-string.</returns>
        ''' <remarks>
        ''' The correspondent characters should be escaped with backslash.
        ''' </remarks>
        Friend Shared Function JsonEncode(value As String) As String
            ' A null string becomes the unquoted literal null.
            If value Is Nothing Then
                Return "null"
            End If

            ' Scans from the end, so each inserted backslash only shifts text already handled, and
            ' positions left of iLast in value still match sb. Example: a"b becomes "a\"b".
            Dim iLast As Integer = value.LastIndexOfAny(QuotedChars)
            If iLast < 0 Then
                'no quotes
                Return """" & value & """"
            End If

            Dim sb As New StringBuilder(value)
            Do While iLast >= 0

                ' Control characters are replaced by their escape letter before the backslash goes
                ' in. Backslash, slash and quote stay as they are.
                Select Case sb(iLast)
                    Case ControlChars.Cr
                        sb(iLast) = "r"c
                    Case ControlChars.Lf
                        sb(iLast) = "n"c
                    Case ControlChars.Tab
                        sb(iLast) = "t"c
                    Case Chr(&HC)
                        sb(iLast) = "f"c
                    Case Is < " "c
                        Dim code As String = "u" & AscW(sb(iLast)).ToString("x4")
                        sb.Remove(iLast, 1)
                        sb.Insert(iLast, code)
                End Select
                sb.Insert(iLast, "\"c)
                ' Stops at index 0, since LastIndexOfAny with a start index of -1 would be out of
                ' range.
                If iLast = 0 Then
                    Exit Do
                End If
                iLast = value.LastIndexOfAny(QuotedChars, iLast - 1)
            Loop
            sb.Insert(0, ControlChars.Quote)
            sb.Append(ControlChars.Quote)

            Return sb.ToString()
        End Function

#End Region
#Region "Add header and data to Template"

#End Region
    End Class
End Namespace
