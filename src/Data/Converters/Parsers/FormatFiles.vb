' Builds the text needed to load a delimited or fixed-width text file into a database: non-XML
' bulk-copy format files, schema.ini sections for the text driver, and INSERT…SELECT or plain
' SELECT scripts. The overloads that take a source file name read the text, from standard input
' when no name is given, and parse it into CsvData using the separator, first-row and header
' settings. They then apply any format file and pass only the field names, the skipped columns and
' the separator or header flag to a second overload that builds the output. A column listed in
' skippedColumns is left out of every column list those overloads write. Numbers are formatted
' with the invariant culture, so the output does not change with the machine's locale.
Namespace Data.Converters.Parsers
Friend NotInheritable Class FormatFiles
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Unquote is set to False in the caller's own dictionary, and it stays changed after the call.
    ''' MakeCsvFmt finds quoted columns only by values that still begin and end with a double quote.
    ''' The line separator found in the text becomes the terminator of the last field.
    ''' </summary>
    Friend Shared Function MakeFmt(ByVal text As String,
                                   ByVal parserParameters As IDictionary(Of String, Object),
                                   ByVal nameCase As Boolean?) As String
        parserParameters("Unquote") = False
        Dim csvData As New CsvData(text, parserParameters)
        Dim inputLineSeparator As String = ParserCsv.GetLineSeparator(text)

        If csvData.IsFixedLength Then
            Return MakeFixedFmt(csvData.FixedLengthColumns, inputLineSeparator, nameCase)
        Else
            Return MakeCsvFmt(csvData.Data, csvData.ColumnSeparator, inputLineSeparator, nameCase)
        End If
    End Function

    ''' <summary>
    ''' arr is indexed as (column, row), and row 0 holds the column names. A column counts as quoted
    ''' when its name or any later value is wrapped in double quotes. The quotes are stripped from
    ''' the name in place, so the caller's array is changed.
    ''' </summary>
    Friend Shared Function MakeCsvFmt(ByVal arr(,) As Object,
                                      ByVal csvColumnSeparator As String,
                                      ByVal csvLineSeparator As String,
                                      ByVal nameCase As Boolean?) As String
        Dim needSpecificStringHeader(arr.GetLength(0) - 1) As Boolean
        For y As Integer = 0 To arr.GetLength(0) - 1
            needSpecificStringHeader(y) = False
            Dim s As String = TryCast(arr(y, 0), String)
            If Not String.IsNullOrEmpty(s) AndAlso
                    s(0) = """"c AndAlso
                    s(s.Length - 1) = """"c Then
                arr(y, 0) = s.Substring(1, s.Length - 2)
                needSpecificStringHeader(y) = True
            End If
            ' One quoted data value is enough to mark the column, so the scan stops at the first
            ' one.
            For x As Integer = 1 To arr.GetLength(1) - 1
                s = TryCast(arr(y, x), String)
                If Not String.IsNullOrEmpty(s) AndAlso
                        s(0) = """"c AndAlso
                        s(s.Length - 1) = """"c Then
                    needSpecificStringHeader(y) = True
                    Exit For
                End If
            Next x
        Next y

        Dim q As String = """"
        Dim result As New System.Text.StringBuilder
        result.AppendLine("9.0")
        ' Terminators are written as quoted strings in which \" stands for a literal quote. For
        ' the separator "," otherHeader is "," when neither this column nor the next is quoted.
        ' firstColumnHeader is "\"," when only this column is quoted, so its closing quote is
        ' consumed. otherColumnHeader is "\",\"" when both are quoted. lastColumnHeader is ",\""
        ' when only the next column is quoted.
        Dim otherHeader As String = """" & csvColumnSeparator & """"
        Dim firstColumnHeader As String = """\" & q & csvColumnSeparator & """"
        Dim otherColumnHeader As String = """\" & q & csvColumnSeparator & "\" & q & """"
        Dim lastColumnHeader As String = """" & csvColumnSeparator & "\" & q & """"
        ' position numbers the fields in the format file, and ord is the server column each field
        ' loads into. The two differ by one once FIRST_QUOTE has been added.
        Dim position As Integer = 1
        Dim ord As Integer = 1
        Dim stringHeader As String
        ' When the first column is quoted, an extra zero-length field named FIRST_QUOTE, ended by
        ' a single quote, is written first. It maps to server column 0, which bulk format files
        ' use for a field that is not loaded, so each row's opening quote is consumed. The field
        ' count is one more than the columns, for example 4 for three columns.
        If needSpecificStringHeader(0) Then
            stringHeader = """\" & q & """"
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "{0}", arr.GetLength(0) + 1))
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                            "{0,-2}  SQLCHAR   0  0    {2,-8}     {3,-2}  {1,-30} """"",
                                            position, """FIRST_QUOTE""", stringHeader, 0))
            position += 1
        Else
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                            "{0}", arr.GetLength(0)))
        End If
        ' Covers every column except the last. Each terminator depends on whether this column and
        ' the next are quoted, because their quotes sit on either side of the separator. For
        ' example, an unquoted A followed by a quoted B ends A at ,\".
        For i As Integer = 0 To arr.GetLength(0) - 2
            If needSpecificStringHeader(i) AndAlso needSpecificStringHeader(i + 1) Then
                stringHeader = otherColumnHeader
            ElseIf needSpecificStringHeader(i) Then
                stringHeader = firstColumnHeader
            ElseIf needSpecificStringHeader(i + 1) Then
                stringHeader = lastColumnHeader
            Else
                stringHeader = otherHeader
            End If
            Dim columnName As String
            ' With nameCase Nothing the name is kept as read. True upper-cases it and False
            ' lower-cases it.
            If Not nameCase.HasValue Then
                columnName = CStr(arr(i, 0))
            ElseIf nameCase Then
                columnName = CStr(arr(i, 0)).ToUpper
            Else
                columnName = CStr(arr(i, 0)).ToLower
            End If
            ' Every data field is written as SQLCHAR with prefix length 0, maximum length 255 and
            ' an empty collation.
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                            "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"",
                                            position, """" & columnName & """", stringHeader, ord))
            position += 1
            ord += 1
        Next

        ' The last field ends at the line separator, with an escaped quote in front when the last
        ' column is quoted. For example, CRLF input with a quoted last column gives "\"\r\n". Any
        ' separator other than a lone CR or LF is written as \r\n.
        Dim lastHeader As String = """" &
            If(needSpecificStringHeader(arr.GetLength(0) - 1), "\" & q, "") &
            If(csvLineSeparator = vbCr, "\r",
               If(csvLineSeparator = vbLf, "\n",
                  "\r\n")) &
            """"
        Dim name As String
        If Not nameCase.HasValue Then
            name = CStr(arr(arr.GetLength(0) - 1, 0))
        ElseIf nameCase Then
            name = CStr(arr(arr.GetLength(0) - 1, 0)).ToUpper
        Else
            name = CStr(arr(arr.GetLength(0) - 1, 0)).ToLower
        End If
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"",
                                        position, """" & name & """", lastHeader, ord))
        Return result.ToString
    End Function

    ''' <summary>
    ''' Fixed-width fields have an empty terminator and are read by their length, except the last,
    ''' which ends at the line separator. A column's width is the distance to the next column's
    ''' start, so starts 0 and 8 give a width of 8. The field number and the server column are both
    ''' i + 1.
    ''' </summary>
    Friend Shared Function MakeFixedFmt(ByVal columns As IList(Of TextColumn),
                                        ByVal csvLineSeparator As String,
                                        ByVal nameCase As Boolean?) As String
        Dim result As New System.Text.StringBuilder
        result.AppendLine("9.0")
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "{0}", columns.Count))
        Dim lastHeader As String = """"""
        For i As Integer = 0 To columns.Count - 1
            Dim width As Integer
            If i = columns.Count - 1 Then
                lastHeader = """" &
                    If(csvLineSeparator = vbCr, "\r",
                       If(csvLineSeparator = vbLf, "\n",
                          "\r\n")) &
                    """"
                ' The last column has no following start, so it gets at least 255: a length of 10
                ' gives 255 and a length of 300 gives 300.
                width = If(columns(i).Length < 255, 255, columns(i).Length)
            Else
                width = columns(i + 1).Start - columns(i).Start
            End If
            ' Case is changed only when nameCase has a value and the name is not empty; otherwise
            ' the name is written as it is.
            Dim columnName As String = If(nameCase.HasValue AndAlso Not String.IsNullOrEmpty(columns(i).Name),
                                          If(nameCase,
                                             columns(i).Name.ToUpper,
                                             columns(i).Name.ToLower),
                                          columns(i).Name)
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                            "{0,-2}  SQLCHAR   0  {3,-3}  {2,-8}     {0,-2}  {1,-30} """"",
                                            i + 1, """" & columnName & """", lastHeader, width))
        Next

        Return result.ToString
    End Function

    ''' <summary>
    ''' Puts schema.ini in the source file's folder and never overwrites a section that already
    ''' exists for that file. With no source name the call does nothing.
    ''' </summary>
    Friend Shared Sub UpdateSchemaIni(ByVal srcFileName As String,
                                      ByVal fmtFileName As String,
                                      ByVal inputCodePage As Integer,
                                      ByVal inputSeparator As String,
                                      ByVal firstRow As Integer,
                                      ByVal firstRowHasNames As Boolean?)
        If String.IsNullOrEmpty(srcFileName) Then
            Return
        End If
        Dim iniFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(srcFileName), "schema.ini")
        UpdateSchemaIni(srcFileName, fmtFileName, iniFileName, inputCodePage, inputSeparator,
                        firstRow, firstRowHasNames, False)
    End Sub

    ''' <summary>
    ''' Reads the ini in the source's code page and searches it for the header [file name], ignoring
    ''' case. It then keeps that section, replaces it, or adds a new section, and writes the text
    ''' back in the same encoding.
    ''' </summary>
    Friend Shared Sub UpdateSchemaIni(ByVal srcFileName As String,
                                      ByVal fmtFileName As String,
                                      ByVal iniFileName As String,
                                      ByVal inputCodePage As Integer,
                                      ByVal inputSeparator As String,
                                      ByVal firstRow As Integer,
                                      ByVal firstRowHasNames As Boolean?,
                                      ByVal overwrite As Boolean)
        If String.IsNullOrEmpty(srcFileName) OrElse Not IO.File.Exists(srcFileName) Then
            Return
        End If
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
        Dim result As String = Nothing

        Dim sectionStart As Integer = -1
        Dim sectionEnd As Integer = -1

        If Not String.IsNullOrEmpty(iniFileName) AndAlso IO.File.Exists(iniFileName) Then
            result = IO.File.ReadAllText(iniFileName, encoding)
            If Not String.IsNullOrWhiteSpace(result) Then
                Dim header As String = "[" & IO.Path.GetFileName(srcFileName) & "]"
                sectionStart = result.IndexOf(header, StringComparison.OrdinalIgnoreCase)
                ' An existing section is left alone unless overwrite is set.
                If sectionStart >= 0 AndAlso Not overwrite Then
                    Return
                End If
                If sectionStart >= 0 Then
                    ' The section ends where the next line begins with [. If no such line follows,
                    ' sectionEnd stays -1, which means the section runs to the end of the file.
                    sectionEnd = result.IndexOf(Environment.NewLine & "[", sectionStart + header.Length, StringComparison.Ordinal)
                End If
            End If
        End If

        Dim iniSegment As String = MakeIni(srcFileName, fmtFileName, inputCodePage, inputSeparator,
                                           firstRow, firstRowHasNames)
        If String.IsNullOrEmpty(iniSegment) Then
            Return
        End If
        ' There are four cases. An empty or missing ini becomes just the new section. Without a
        ' matching header the section is appended on a new line. When the matching section is the
        ' last one, everything from its header to the end is replaced. Otherwise only the text
        ' between the header and the next section is swapped.
        If String.IsNullOrWhiteSpace(result) Then
            result = iniSegment
        ElseIf sectionStart < 0 Then
            result += Environment.NewLine & iniSegment
        ElseIf sectionEnd < 0 Then
            result = result.Substring(0, sectionStart) + iniSegment
        Else
            result = result.Remove(sectionStart, sectionEnd - sectionStart).Insert(sectionStart, iniSegment)
        End If

        ' With no ini file name the merged text goes to standard output.
        If String.IsNullOrEmpty(iniFileName) Then
            Console.Write(result)
        Else
            IO.File.WriteAllText(iniFileName, result, encoding)
        End If
    End Sub


    ''' <summary>
    ''' Builds one schema.ini section. It parses the source with the given settings and format file,
    ''' and DataCleaner.CleanArray fills columnTypes with a type guessed for each column. A Format
    ''' line is chosen from the separator, and one ColN line is written per field name. It returns
    ''' Nothing when no field names are found.
    ''' </summary>
    Friend Shared Function MakeIni(ByVal srcFileName As String,
                                   ByVal fmtFileName As String,
                                   ByVal inputCodePage As Integer,
                                   ByVal inputSeparator As String,
                                   ByVal firstRow As Integer,
                                   ByVal firstRowHasNames As Boolean?) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
        Dim s As String = ReadAllText(srcFileName, encoding)

        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"InputSeparator", inputSeparator},
            {"FirstRow", firstRow},
            {"firstRowHasNames", firstRowHasNames}
        }

        Dim csvData As New CsvData(s, parserParameters)
        csvData.ApplyFormatFile(fmtFileName, encoding)

        If csvData.FieldNames.Count = 0 Then
            Return Nothing
        End If

        Dim columnTypes As New List(Of InputColumn)
        DataCleaner.CleanArray(csvData.Data, Nothing, Nothing, Nothing, columnTypes)

        ' A Chr(0) separator is treated as fixed-width data, as MakeAce also does.
        Dim IsFixedLength As Boolean = csvData.ColumnSeparator = Chr(0)

        Dim result As New System.Text.StringBuilder
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "[{0}]", IO.Path.GetFileName(srcFileName)))
        result.AppendLine("ColNameHeader=True")
        If IsFixedLength Then
            result.AppendLine("Format=FixedLength")
        ElseIf csvData.ColumnSeparator = vbTab Then
            result.AppendLine("Format=TabDelimited")
        ElseIf csvData.ColumnSeparator = "," Then
            result.AppendLine("Format=CSVDelimited")
        Else
            result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                            "Format=Delimited({0})", csvData.ColumnSeparator))
        End If
        result.AppendLine("MaxScanRows=100")
        ' The character set is OEM when the input code page equals the console's input code page,
        ' and ANSI otherwise.
        result.AppendLine(
            String.Format(System.Globalization.CultureInfo.InvariantCulture,
                          "CharacterSet={0}",
                          If(Console.InputEncoding.CodePage = inputCodePage,
                             "OEM",
                             "ANSI")))

        For i As Integer = 0 To csvData.FieldNames.Count - 1
            Dim name As String = csvData.FieldNames(i)
            ' A name with a space after its first character is wrapped in quotes.
            If name.IndexOf(" "c) > 0 Then
                name = """" & name & """"
            End If
            Dim fixedLengthInfo As String = ""

            If IsFixedLength Then
                Dim width As Integer
                ' Widths follow the same rule as MakeFixedFmt: each column's width is the gap to
                ' the next column's start, and the last column gets at least 255.
                If i < csvData.FixedLengthColumns.Count - 1 Then
                    width = csvData.FixedLengthColumns(i + 1).Start - csvData.FixedLengthColumns(i).Start
                ElseIf csvData.FixedLengthColumns(i).Length < 255 Then
                    width = 255
                Else
                    width = csvData.FixedLengthColumns(i).Length
                End If
                fixedLengthInfo = " Width " & width.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' columnTypes is read by the same index as FieldNames, so CleanArray must have added
            ' one entry per field.
            Select Case columnTypes(i).DataType
                Case DataType.NumberType
                    result.AppendLine(
                        String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                      "Col{0}={1} Double{2}", i + 1, name, fixedLengthInfo))
                Case DataType.IntegerType
                    result.AppendLine(
                        String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                      "Col{0}={1} Integer{2}", i + 1, name, fixedLengthInfo))
                Case DataType.DateTimeType
                    ' A date column with no known format becomes Text. A one-character format
                    ' gives plain DateTime. A longer format is cut down by GetDateFormat and
                    ' written in parentheses, so yyyy-MM-dd HH:mm gives DateTime(yyyy-MM-dd).
                    If String.IsNullOrEmpty(columnTypes(i).DateFormat.Item2) Then
                        result.AppendLine(
                            String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                          "Col{0}={1} Text{2}", i + 1, name, fixedLengthInfo))
                    ElseIf columnTypes(i).DateFormat.Item2.Length = 1 Then
                        result.AppendLine(
                            String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                          "Col{0}={1} DateTime{2}", i + 1, name, fixedLengthInfo))
                    Else
                        Dim dateFormat As String = GetDateFormat(columnTypes(i).DateFormat.Item2)
                        result.AppendLine(
                            String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                          "Col{0}={1} DateTime({2}){3}", i + 1, name, dateFormat, fixedLengthInfo))
                    End If
                Case DataType.BooleanType
                    result.AppendLine(
                        String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                      "Col{0}={1} Bit{2}", i + 1, name, fixedLengthInfo))
                Case Else
                    result.AppendLine(
                        String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                      "Col{0}={1} Text{2}", i + 1, name, fixedLengthInfo))
            End Select
        Next i

        Return result.ToString
    End Function

    ''' <summary>
    ''' Removes the time part from a date-time format. A format without h is returned as it is. With
    ''' h but no y the result is yyyy-MM-dd. When y comes before h, everything from h on is dropped.
    ''' When h comes first, the text from the first y is kept if it comes before the first d, and
    ''' otherwise the text from the first d, so HH:mm dd.MM.yyyy gives dd.MM.yyyy.
    ''' </summary>
    Friend Shared Function GetDateFormat(ByVal dateFormat As String) As String
        Dim start As Integer = dateFormat.IndexOf("h", StringComparison.OrdinalIgnoreCase)
        If start < 0 Then
            Return dateFormat
        End If

        Dim dateStart As Integer = dateFormat.IndexOf("y", StringComparison.OrdinalIgnoreCase)
        If dateStart < 0 Then
            Return "yyyy-MM-dd"
        ElseIf start > dateStart Then
            Return dateFormat.Substring(0, start).TrimEnd
        End If

        Dim monthStart As Integer = dateFormat.IndexOf("d", StringComparison.OrdinalIgnoreCase)
        If dateStart < monthStart Then
            Return dateFormat.Substring(dateStart).TrimStart
        End If
        Return dateFormat.Substring(monthStart).TrimStart
    End Function

    ''' <summary>
    ''' Parses the source to learn its field names, its skipped columns and whether a header row was
    ''' found. FirstRowHasNames must hold a value by then, since .Value is read directly. For
    ''' example, firstRow 0 with a header passes 2, and firstRow 3 without one passes 3.
    ''' </summary>
    Friend Shared Function MakeBulk(ByVal srcFileName As String,
                                    ByVal fmtFileName As String,
                                    ByVal inputCodePage As Integer,
                                    ByVal inputSeparator As String,
                                    ByVal firstRow As Integer,
                                    ByVal firstRowHasNames As Boolean?,
                                    ByVal table As String,
                                    ByVal insertIdentity As Boolean,
                                    ByVal local As Boolean) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
        Dim s As String = ReadAllText(srcFileName, encoding)

        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"InputSeparator", inputSeparator},
            {"FirstRow", firstRow},
            {"firstRowHasNames", firstRowHasNames}
        }

        Dim csvData As New CsvData(s, parserParameters)
        csvData.ApplyFormatFile(fmtFileName, encoding)
        ' The data starts after the rows that FirstRow skips and after the header row, if any.
        Return MakeBulk(srcFileName, fmtFileName, inputCodePage, Math.Max(firstRow, 1) + If(csvData.Parser.FirstRowHasNames.Value, 1, 0),
                        csvData.FieldNames, csvData.SkippedColumns, table, insertIdentity, local)
    End Function

    ''' <summary>
    ''' Writes a SELECT from OPENROWSET(BULK …) that uses the format file, preceded by INSERT INTO
    ''' when a table is given. SET IDENTITY_INSERT ON and OFF enclose the script only when both a
    ''' table and insertIdentity are given. Single quotes in the paths are doubled so they stay
    ''' inside the SQL string literals.
    ''' </summary>
    Friend Shared Function MakeBulk(ByVal srcFileName As String,
                                    ByVal fmtFileName As String,
                                    ByVal inputCodePage As Integer,
                                    ByVal firstRow As Integer,
                                    ByVal columns As IList(Of String),
                                    ByVal skippedColumns As ISet(Of String),
                                    ByVal table As String,
                                    ByVal insertIdentity As Boolean,
                                    ByVal local As Boolean) As String
        If columns.Count = 0 Then
            Return Nothing
        End If
        Dim result As New Text.StringBuilder
        If Not String.IsNullOrEmpty(table) Then
            If insertIdentity Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "SET IDENTITY_INSERT {0} ON;", table))
            End If
            result.Append("INSERT INTO ")
            result.AppendLine(table)
            ' comma starts as "( " so the first column written also opens the list. Skipped
            ' columns are left out of all three lists alike, so the lists stay in step.
            Dim comma As String = "( "
            For i As Integer = 0 To columns.Count - 1
                If Not skippedColumns.Contains(columns(i)) Then
                    result.AppendLine(String.Format(
                                      System.Globalization.CultureInfo.InvariantCulture, "    {1}[{0}]", columns(i), comma))
                    comma = ", "
                End If
            Next
            result.AppendLine("    )")
        End If

        result.AppendLine("SELECT")
        Dim delimiter As String = ""
        For i As Integer = 0 To columns.Count - 1
            If Not skippedColumns.Contains(columns(i)) Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "    {1}t.[{0}]", columns(i), delimiter))
                delimiter = ", "
            End If
        Next i
        result.AppendLine("FROM")
        result.AppendLine("    (")
        result.AppendLine("    SELECT")
        delimiter = ""
        For i As Integer = 0 To columns.Count - 1
            If Not skippedColumns.Contains(columns(i)) Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "        {1}[{0}] AS [{0}]", columns(i), delimiter))
                delimiter = ", "
            End If
        Next i
        srcFileName = If(String.IsNullOrEmpty(srcFileName), "", IO.Path.GetFullPath(srcFileName))
        ' When no format file is named, the source path with a .fmt extension is used in its
        ' place.
        fmtFileName = If(String.IsNullOrEmpty(fmtFileName), IO.Path.ChangeExtension(srcFileName, ".fmt"), IO.Path.GetFullPath(fmtFileName))
        ' local drops the folders and writes bare file names into the script.
        If local Then
            srcFileName = IO.Path.GetFileName(srcFileName)
            fmtFileName = IO.Path.GetFileName(fmtFileName)
        End If
        result.AppendLine("    FROM")
        result.AppendLine("        OPENROWSET(")
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            BULK '{0}',", srcFileName.Replace("'", "''")))
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            FORMATFILE = '{0}',", fmtFileName.Replace("'", "''")))
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            CODEPAGE = '{0}',", inputCodePage))
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            FIRSTROW = {0}) t", firstRow))
        result.AppendLine("    ) t")
        If Not String.IsNullOrEmpty(table) Then
            If insertIdentity Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "SET IDENTITY_INSERT {0} OFF;", table))
            End If
        End If
        Return result.ToString
    End Function

    Friend Shared Function MakeAce(ByVal srcFileName As String,
                                   ByVal fmtFileName As String,
                                   ByVal inputCodePage As Integer,
                                   ByVal inputSeparator As String,
                                   ByVal firstRow As Integer,
                                   ByVal firstRowHasNames As Boolean?,
                                   ByVal table As String,
                                   ByVal insertIdentity As Boolean) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
        Dim s As String = ReadAllText(srcFileName, encoding)

        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"InputSeparator", inputSeparator},
            {"FirstRow", firstRow},
            {"firstRowHasNames", firstRowHasNames}
        }

        Dim csvData As New CsvData(s, parserParameters)
        csvData.ApplyFormatFile(fmtFileName, encoding)
        Return MakeAce(srcFileName, csvData.FieldNames, csvData.SkippedColumns,
                         csvData.ColumnSeparator, csvData.Parser.FirstRowHasNames.Value, table, insertIdentity)
    End Function

    ''' <summary>
    ''' Reads the file through the ACE OLE DB text driver. Database is the source's folder and the
    ''' query selects from the file name, so a schema.ini written there by UpdateSchemaIni describes
    ''' the columns. Apart from the OPENROWSET call, the script is built the same way as in
    ''' MakeBulk.
    ''' </summary>
    Friend Shared Function MakeAce(ByVal srcFileName As String,
                                   ByVal columns As IList(Of String),
                                   ByVal skippedColumns As ISet(Of String),
                                   ByVal columnSeparator As String,
                                   ByVal firstRowHasNames As Boolean,
                                   ByVal table As String,
                                   ByVal insertIdentity As Boolean) As String
        If columns.Count = 0 Then
            Return Nothing
        End If
        Dim result As New Text.StringBuilder
        If Not String.IsNullOrEmpty(table) Then
            If insertIdentity Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "SET IDENTITY_INSERT {0} ON;", table))
            End If
            result.Append("INSERT INTO ")
            result.AppendLine(table)
            Dim comma As String = "( "
            For i As Integer = 0 To columns.Count - 1
                If Not skippedColumns.Contains(columns(i)) Then
                    result.AppendLine(String.Format(
                                      System.Globalization.CultureInfo.InvariantCulture, "    {1}[{0}]", columns(i), comma))
                    comma = ", "
                End If
            Next
            result.AppendLine("    )")
        End If

        result.AppendLine("SELECT")
        Dim delimiter As String = ""
        For i As Integer = 0 To columns.Count - 1
            If Not skippedColumns.Contains(columns(i)) Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "    {1}t.[{0}]", columns(i), delimiter))
                delimiter = ", "
            End If
        Next i
        result.AppendLine("FROM")
        result.AppendLine("    (")
        result.AppendLine("    SELECT")
        delimiter = ""
        For i As Integer = 0 To columns.Count - 1
            If Not skippedColumns.Contains(columns(i)) Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "        {1}[{0}] AS [{0}]", columns(i), delimiter))
                delimiter = ", "
            End If
        Next i
        result.AppendLine("    FROM")
        result.AppendLine("        OPENROWSET('MICROSOFT.ACE.OLEDB.12.0',")
        Dim directory As String = If(String.IsNullOrEmpty(srcFileName), "", IO.Path.GetDirectoryName(IO.Path.GetFullPath(srcFileName)))
        ' HDR tells the driver whether the first row holds the column names.
        Dim hdr As String = If(firstRowHasNames, "YES", "NO")
        Dim format As String
        ' An empty or Chr(0) separator means fixed width. A comma gives Delimited and a tab gives
        ' TabDelimited. Any other separator is written in parentheses, so ; gives Delimited(;).
        If String.IsNullOrEmpty(columnSeparator) OrElse columnSeparator = Chr(0) Then
            format = "Fixed"
        ElseIf columnSeparator = vbTab Then
            format = "TabDelimited"
        ElseIf columnSeparator = "," Then
            format = "Delimited"
        Else
            format = "Delimited(" & columnSeparator & ")"
        End If
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            'Text;Database={0};HDR={1};Format={2}',", directory.Replace("'", "''"), hdr, format))
        result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        "            'SELECT * FROM [{0}]') t", IO.Path.GetFileName(srcFileName).Replace("'", "''")))
        result.AppendLine("    ) t")
        If Not String.IsNullOrEmpty(table) Then
            If insertIdentity Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                "SET IDENTITY_INSERT {0} OFF;", table))
            End If
        End If
        Return result.ToString
    End Function

    Friend Shared Function MakeSelect(ByVal srcFileName As String,
                                      ByVal fmtFileName As String,
                                      ByVal inputCodePage As Integer,
                                      ByVal inputSeparator As String,
                                      ByVal firstRow As Integer,
                                      ByVal firstRowHasNames As Boolean?,
                                      ByVal table As String, ByVal quoteChar As String) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(inputCodePage)
        Dim s As String = ReadAllText(srcFileName, encoding)

        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"InputSeparator", inputSeparator},
            {"FirstRow", firstRow},
            {"firstRowHasNames", firstRowHasNames}
        }

        Dim csvData As New CsvData(s, parserParameters)
        csvData.ApplyFormatFile(fmtFileName, encoding)
        Return MakeSelect(srcFileName, csvData.FieldNames, csvData.SkippedColumns, table, quoteChar)
    End Function

    ''' <summary>
    ''' table is used whenever it is not Nothing, even when it is empty. Otherwise the quoted source
    ''' name is used, or the word table when there is no source name. quoteChar [ or ] puts
    ''' identifiers in brackets, and any other value is placed on both sides. With quoteChar Nothing
    ''' the columns are written bare, but the file name still gets brackets.
    ''' </summary>
    Friend Shared Function MakeSelect(ByVal srcFileName As String,
                                      ByVal columns As IList(Of String),
                                      ByVal skippedColumns As ISet(Of String),
                                      ByVal table As String,
                                      ByVal quoteChar As String) As String
        If columns.Count = 0 Then
            Return Nothing
        End If
        Dim result As New Text.StringBuilder
        Dim delimiter As String
        Dim columnTemplate As String
        Dim tabelToSelect As String
        Select Case quoteChar
            Case "[", "]"
                columnTemplate = "    {1}t.[{0}]"
                ' For example, srcFileName data.csv with no table gives FROM [data.csv] t.
                tabelToSelect = If(table, If(Not String.IsNullOrEmpty(srcFileName), "[" & srcFileName & "]", "table"))
            Case Else
                columnTemplate = "    {1}t." + quoteChar + "{0}" + quoteChar
                tabelToSelect = If(quoteChar Is Nothing,
                                   If(table, If(Not String.IsNullOrEmpty(srcFileName), "[" & srcFileName & "]", "table")),
                                   If(table, If(Not String.IsNullOrEmpty(srcFileName), quoteChar & srcFileName & quoteChar, "table")))

        End Select
        result.AppendLine("SELECT")
        delimiter = ""
        For i As Integer = 0 To columns.Count - 1
            If Not skippedColumns.Contains(columns(i)) Then
                result.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                columnTemplate, columns(i), delimiter))
                delimiter = ", "
            End If
        Next i
        result.AppendLine("FROM")
        result.Append("    ")
        result.Append(tabelToSelect)
        result.AppendLine(" t")
        Return result.ToString
    End Function

    Private Shared Function ReadAllText(ByVal fileName As String, ByVal fileEncoding As System.Text.Encoding) As String
        If String.IsNullOrEmpty(fileName) Then
            ' With no file name the text is read from standard input to its end, so every
            ' generator also works on piped data.
            Return Console.In.ReadToEnd
        Else
            Return IO.File.ReadAllText(fileName, fileEncoding)
        End If
    End Function
End Class
End Namespace
