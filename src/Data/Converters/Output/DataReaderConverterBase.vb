' Turns tabular data, either every result set of a DbDataReader or a two-dimensional object array,
' into formatted text values, while the actual writing is left to derived converters through
' DoConvertDataReader. Callers set up the selected columns and aliases, constant added values,
' per-column type hints in ColumnTypes and date/time formats, then call ConvertDataReader or
' ConvertArray. Those calls first run SetOutputFormats and then pass an IDataSource to the
' override. The helpers depend on running in order: CalculateOutputColumns fills the shared
' OutputColumns list, and CalculateOutputFormats then assigns each entry a FormatType and Format.
' After that, GetReaderValue and GetValue turn each cell into text using those settings, the
' derived format fields and the RowNumber counter.
Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace Data.Converters.Output

    Partial Friend Class DataReaderConverterBase
        Implements IDataReaderConverter

        ' Public Properties
        Public Property ServerType As DbServerType Implements IDataReaderConverter.ServerType
        ''' <summary>
        ''' These three defaults are used only when DateTimeFormat, DateFormat or TimeFormat is
        ''' still empty when SetOutputFormats runs.
        ''' </summary>
        Friend Property DefaultDateTimeFormat As String = "G"
        Friend Property DefaultDateFormat As String = "d"
        Friend Property DefaultTimeFormat As String = "HH:mm:ss"
        ''' <summary>
        ''' When this is Nothing at conversion time, SetOutputFormats replaces it with the invariant
        ''' culture, and that culture then drives every ToString and the DecimalSeparator.
        ''' </summary>
        Friend Property OutputCulture As Globalization.CultureInfo
        ''' <summary>
        ''' When True, the automatic column layout adds no leading "_RowNum" column; an explicit
        ''' column list ignores this flag.
        ''' </summary>
        Public Property SkipRowNumber As Boolean = True
        Public Property SkipHeaderOutput As Boolean = False
        Public Property NewLine As String = Environment.NewLine
        Friend Property NoRound As Boolean
        Friend Property Limit As Integer
        Friend Property Offset As Integer
        Friend Property IsSingleTask As Boolean

        ' Private/Protected fields
        Private Protected RowNumName As String = "#"
        ''' <summary>
        ''' These are the fixed layouts accepted when text is recognised or parsed as a date or
        ''' time; the FFFFFFF parts allow zero to seven fractional digits, so "10:15:30" and
        ''' "10:15:30.5" both match the time patterns.
        ''' </summary>
        Private Shared ReadOnly StringDateTimeOffsetFormats As String() = {"yyyy-MM-dd HH:mm:ss zzz", "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", "yyyy-MM-dd HH:mm:sszzz", "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", "yyyy-MM-dd'T'HH:mm:sszzz", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz"}
        Private Shared ReadOnly StringDateTimeFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"}
        Private Shared ReadOnly StringDateFormats As String() = {"yyyy-MM-dd"}
        Private Shared ReadOnly StringTimeFormats As String() = {"HH:mm:ss", "HH:mm:ss.FFFFFFF"}
        Private Shared ReadOnly StringTimeTzFormats As String() = {"HH:mm:sszz", "HH:mm:ss.FFFFFFFzz"}
        ''' <summary>
        ''' This is the first character of the output culture's decimal separator;
        ''' GetFormattedNumber uses it to count fractional digits in already formatted Decimal text.
        ''' </summary>
        Private DecimalSeparator As Char = "."c
        ''' <summary>
        ''' SetOutputFormats derives this whole group: each kind has a plain variant, a
        ''' 3-digit-fraction variant and a 7-digit-fraction variant, and the formatting methods pick
        ''' one per value from its sub-second ticks.
        ''' </summary>
        Public DateFormat As String
        Public TimeFormat As String
        Public TimeFormat3 As String
        Public TimeFormat7 As String
        Public TimeFormatTz As String
        Public TimeFormatTz3 As String
        Public TimeFormatTz7 As String
        Public TimeSpanFormat As String
        Public TimeSpanFormat3 As String
        Public TimeSpanFormat7 As String
        Public DateTimeFormat As String
        Public DateTimeFormat3 As String
        Public DateTimeFormat7 As String
        Public DateTimeOffsetFormat As String
        Public DateTimeOffsetFormat3 As String
        Public DateTimeOffsetFormat7 As String

        ' Private methods

        Private Function CheckFormat(value As String) As Boolean
            ' A null or empty format is accepted, so a Set method can clear a format, and
            ' SetOutputFormats will later fill it back in with the default.
            If String.IsNullOrEmpty(value) Then Return True
            Try
                ' The format is tried on the current time; an invalid pattern throws and leaves
                ' the stored format unchanged, so the Set methods keep the previous value
                ' silently.
                DateAndTime.Now.ToString(value, OutputCulture)
                Return True
            Catch e As FormatException
            Catch e As ArgumentOutOfRangeException
            End Try
            Return False
        End Function

        Public Sub SetDateTimeFormat(value As String)
            If CheckFormat(value) Then DateTimeFormat = value
        End Sub

        Public Sub SetDateFormat(value As String)
            If CheckFormat(value) Then DateFormat = value
        End Sub

        Public Sub SetTimeFormat(value As String)
            If CheckFormat(value) Then TimeFormat = value
        End Sub

        Private Sub SetOutputFormats()
            ' Every later ToString call depends on a non-null culture, so this fallback must run
            ' first.
            If OutputCulture Is Nothing Then OutputCulture = Globalization.CultureInfo.InvariantCulture
            If Not String.IsNullOrEmpty(OutputCulture.NumberFormat.NumberDecimalSeparator) Then
                DecimalSeparator = OutputCulture.NumberFormat.NumberDecimalSeparator(0)
            End If

            If String.IsNullOrEmpty(DateFormat) Then DateFormat = DefaultDateFormat
            If String.IsNullOrEmpty(TimeFormat) Then TimeFormat = DefaultTimeFormat
            If String.IsNullOrEmpty(DateTimeFormat) Then DateTimeFormat = DefaultDateTimeFormat

            ' Fraction digits are inserted after the seconds, so "HH:mm:ss" becomes
            ' "HH:mm:ss.fff"; a pattern without "ss", such as the default "G", comes out of every
            ' Replace unchanged, so all three variants are equal.
            TimeFormat3 = TimeFormat.Replace("ss", "ss.fff")
            TimeFormat7 = TimeFormat.Replace("ss", "ss.fffffff")
            TimeFormatTz = TimeFormat & " zzz"
            TimeFormatTz3 = TimeFormat3 & " zzz"
            TimeFormatTz7 = TimeFormat7 & " zzz"

            DateTimeFormat3 = DateTimeFormat.Replace("ss", "ss.fff")
            DateTimeFormat7 = DateTimeFormat.Replace("ss", "ss.fffffff")

            ' The offset is joined right after the seconds: with a "T" past position 0,
            ' "yyyy-MM-ddTHH:mm:ss" becomes "yyyy-MM-ddTHH:mm:sszzz"; otherwise a space is added
            ' first, giving "... ss zzz".
            DateTimeOffsetFormat = DateTimeFormat.Replace("ss", "ss" & If(DateTimeFormat.IndexOf("T"c) > 0, "zzz", " zzz"))
            DateTimeOffsetFormat3 = DateTimeOffsetFormat.Replace("ss", "ss.fff")
            DateTimeOffsetFormat7 = DateTimeOffsetFormat.Replace("ss", "ss.fffffff")

            ' TimeSpan custom formats need literal separators quoted and use "hh" for hours.
            ' "HH:mm:ss" becomes "hh':'mm':'ss". The last two Replace calls fold colons that were
            ' already escaped as "\:" or already quoted as "':'" back to a single "':'", so they
            ' are not quoted twice.
            TimeSpanFormat = TimeFormat.Replace("H", "h").Replace(":", "':'").Replace("\':'", "':'").Replace("'':''", "':'")
            TimeSpanFormat3 = TimeSpanFormat.Replace("ss", "ss'.'fff")
            TimeSpanFormat7 = TimeSpanFormat.Replace("ss", "ss'.'fffffff")
        End Sub

        Public Property Result As String Implements IDataReaderConverter.Result
        Public Property DetectDatesInStrings As Boolean Implements IDataReaderConverter.DetectDatesInStrings
        ''' <summary>
        ''' Keys are source column names and the values select an entry of DbTypeOutputFormatTypes;
        ''' a hint found here takes priority over the reader's field type.
        ''' </summary>
        Public Property ColumnTypes As IDictionary(Of String, DbTypeEx) Implements IDataReaderConverter.ColumnTypes
        Private ReadOnly _Columns As New List(Of String)
        Private ReadOnly _Aliases As New List(Of String)

        ''' <summary>
        ''' This list is rebuilt by each CalculateOutputColumns call and holds one entry per output
        ''' column in output order.
        ''' </summary>
        Friend ReadOnly OutputColumns As New List(Of OutputColumn)
        ''' <summary>
        ''' These are name/value pairs written as constant columns; an explicit column list takes
        ''' the value in place of a reader field with the same name.
        ''' </summary>
        Private Protected ReadOnly AddedValues As New List(Of KeyValuePair(Of String, Object))
        ''' <summary>
        ''' The numeric value of a DbTypeEx is used directly as an index into this array, so the
        ''' array's order must follow that enum's numbering.
        ''' </summary>
        Private ReadOnly DbTypeOutputFormatTypes As OutputFormatType()
        ''' <summary>
        ''' Cells of columns whose DataIndex is -1 return this value as their row number.
        ''' </summary>
        Protected RowNumber As Integer

        ' Constructor
        Public Sub New()
            ' This dictionary uses the default string comparer, so type hints must match column
            ' names with the same letter case.
            ColumnTypes = New Dictionary(Of String, DbTypeEx)(4)
            DbTypeOutputFormatTypes = {OutputFormatType.Object, OutputFormatType.String, OutputFormatType.String,     ' 0-2
                                       OutputFormatType.Binary, OutputFormatType.Binary, OutputFormatType.Boolean,  ' 3-5
                                       OutputFormatType.Integer, OutputFormatType.Double, OutputFormatType.Date,    ' 6-8
                                       OutputFormatType.DateTimeUnknown, OutputFormatType.DateTimeUnknown,          ' 9-10
                                       OutputFormatType.DateTimeOffset, OutputFormatType.Double,                    ' 11-12
                                       OutputFormatType.Double, OutputFormatType.TimeSpan, OutputFormatType.Guid,   ' 13-15
                                       OutputFormatType.Binary, OutputFormatType.Integer, OutputFormatType.Integer, ' 16-18
                                       OutputFormatType.Integer, OutputFormatType.String, OutputFormatType.Object,  ' 19-21
                                       OutputFormatType.Object, OutputFormatType.Integer, OutputFormatType.Double,  ' 22-24
                                       OutputFormatType.Binary, OutputFormatType.String, OutputFormatType.String,   ' 25-27
                                       OutputFormatType.TimeSpan, OutputFormatType.Integer, OutputFormatType.Integer,
                                       OutputFormatType.Integer, OutputFormatType.Double, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.String, OutputFormatType.String,
                                       OutputFormatType.String, OutputFormatType.Object}
        End Sub

        ' Public methods

        Public Sub ConvertDataReader(reader As Common.DbDataReader) Implements IDataReaderConverter.ConvertDataReader

            ' A null reader or one with no fields produces no output, and Result is left as it
            ' was.
            If reader Is Nothing OrElse reader.FieldCount = 0 Then Return

            SetOutputFormats()

            ' Do...Loop While runs the body before calling NextResult, so the current result set
            ' is converted first and then each following one in turn, each wrapped in its own
            ' DataReaderSource.
            Do
                Dim data As IDataSource = New DataReaderSource(reader)
                DoConvertDataReader(data)
            Loop While reader.NextResult

        End Sub

        Public Sub ConvertArray(data As Object(,), transposed As Boolean) Implements IDataReaderConverter.ConvertArray

            SetOutputFormats()
            Dim arr As IDataSource = New ArrayDataSource(data, transposed)
            ' Unlike ConvertDataReader, this has no guard for null or empty data.
            DoConvertDataReader(arr)

        End Sub

        ''' <summary>
        ''' The base does nothing here; derived converters override it to build their output.
        ''' </summary>
        Private Protected Overridable Sub DoConvertDataReader(reader As IDataSource)
        End Sub

        Public Sub SetOutputColumns(columns As IList(Of String), aliases As IList(Of String)) Implements IDataReaderConverter.SetOutputColumns
            _Columns.Clear()
            _Aliases.Clear()
            Me.OutputColumns.Clear()
            ' A null or empty list leaves no explicit selection, and CalculateOutputColumns then
            ' falls back to every reader field.
            If columns Is Nothing OrElse columns.Count = 0 Then Return
            _Columns.AddRange(columns)
            If aliases Is Nothing OrElse aliases.Count = 0 Then
                _Aliases.AddRange(columns)
                Return
            End If
            ' _Aliases always ends up the same length as _Columns, which CalculateOutputColumns
            ' relies on when it reads _Aliases(i). A short alias list is padded with the column
            ' names, so columns {a,b,c} with aliases {x} give {x,b,c}. Extra aliases beyond the
            ' column count are dropped.
            If aliases.Count = _Columns.Count Then
                _Aliases.AddRange(aliases)
            Else
                For i = 0 To columns.Count - 1
                    _Aliases.Add(If(i < aliases.Count, aliases(i), columns(i)))
                Next
            End If
        End Sub

        Public Sub AddValues(values As IList(Of KeyValuePair(Of String, Object))) Implements IDataReaderConverter.AddValues
            ' Each call replaces the earlier set rather than adding to it.
            AddedValues.Clear()
            Me.AddedValues.AddRange(values)
        End Sub

        Private Protected Sub CalculateOutputColumns(reader As IDataSource)
            ' Arrays have no schema, so whether row 0 holds headers has to be decided before names
            ' are looked up.
            If TypeOf reader Is ArrayDataSource Then SetArrayHasHeaders(reader)

            Dim addedColumns As New Dictionary(Of String, OutputColumn)(StringComparer.OrdinalIgnoreCase)
            OutputColumns.Clear()

            If Not _Columns.Count = 0 Then
                Dim ec As Integer = 0  ' empty columns
                For i As Integer = 0 To _Columns.Count - 1
                    ' A requested "_RowNum" column gets DataIndex -1, so it shows RowNumber, and
                    ' every other column starts at -2, a constant cell; the reader loop below
                    ' replaces this with a real field index when a name matches.
                    Dim column As New OutputColumn(_Columns(i), _Aliases(i), If([String].Equals(_Columns(i), "_RowNum", StringComparison.OrdinalIgnoreCase), -1, -2))
                    OutputColumns.Add(column)
                    Dim col As String = _Columns(i)
                    If String.IsNullOrEmpty(col) Then
                        ec += 1
                        ' Unnamed requested columns get the keys "empty::1", "empty::2" and so on,
                        ' so that the nth unnamed column can pair with the nth unnamed reader
                        ' field.
                        col = "empty::" & ec.ToString(CultureInfo.InvariantCulture)
                    End If
                    addedColumns(col) = column
                Next
                For Each kv As KeyValuePair(Of String, Object) In AddedValues
                    Dim column As OutputColumn = Nothing
                    If addedColumns.TryGetValue(kv.Key, column) Then
                        column.Value = kv.Value
                        ' The key is removed so the reader loop can no longer claim the column,
                        ' which makes the added value win over a field with the same name.
                        addedColumns.Remove(kv.Key)
                    End If
                Next
                ec = 0
                If reader.HasHeaders Then
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim column As OutputColumn = Nothing
                        Dim name = reader.GetName(i)
                        ' Empty header names are numbered the same way as the requested columns
                        ' above, so the names line up.
                        If String.IsNullOrEmpty(name) Then
                            ec += 1
                            name = "empty::" & ec.ToString(CultureInfo.InvariantCulture)
                        End If
                        If addedColumns.TryGetValue(name, column) Then
                            column.DataIndex = i
                        End If
                    Next
                Else
                    For i = 0 To reader.FieldCount - 1
                        Dim column As OutputColumn = Nothing
                        If addedColumns.TryGetValue(reader.GetName(i), column) Then
                            column.DataIndex = i
                        End If
                    Next
                End If
            Else
                ' This branch builds the automatic layout: an optional row-number column, then the
                ' added values, then each reader field that is not hidden by one of those.
                If Not SkipRowNumber Then
                    Dim column = New OutputColumn("_RowNum", RowNumName, -1)
                    OutputColumns.Add(column)
                    addedColumns(column.SourceColumnName) = column
                End If
                For Each a In AddedValues
                    Dim column As New OutputColumn(a.Key, a.Value)
                    OutputColumns.Add(column)
                    addedColumns(column.SourceColumnName) = column
                Next
                If reader.FieldCount = 0 Then Return

                ' don't include a {Row} column if it's the first column
                Dim rowFieldOffset As Integer = If([String].Equals(reader.GetName(0), "_RowNum", StringComparison.OrdinalIgnoreCase), 1, 0)
                'It the reader already have a column RowNum just set it's value
                If rowFieldOffset = 1 AndAlso Not SkipRowNumber Then
                    OutputColumns(0).DataIndex = 0
                End If

                For i As Integer = rowFieldOffset To reader.FieldCount - 1
                    Dim name As String = reader.GetName(i)
                    ' Unnamed fields are named by their position counting from 1, so an unnamed
                    ' third field becomes "F3".
                    If String.IsNullOrEmpty(name) Then name = String.Format(CultureInfo.InvariantCulture, "F{0}", i + 1)
                    Dim column As New OutputColumn(name, i)
                    ' Names are compared without regard to case, so a field named like an added
                    ' value or the row-number column is left out.
                    If Not String.IsNullOrEmpty(column.SourceColumnName) AndAlso Not addedColumns.ContainsKey(column.SourceColumnName) Then
                        OutputColumns.Add(column)
                    End If
                Next
            End If
        End Sub

        Private Protected Sub CalculateOutputFormats(reader As IDataSource, quoteChar As String)
            If TypeOf reader Is ArrayDataSource Then
                CalculateArrayOutputFormats(reader, quoteChar)
            Else
                CalculateDataReaderOutputFormats(reader, quoteChar)
            End If
        End Sub

        ''' <summary>
        ''' Columns with no reader field (negative DataIndex) are skipped and get no Format here.
        ''' For the rest, a ColumnTypes hint is used first; otherwise the field's CLR type decides,
        ''' and a type not listed keeps its earlier FormatType.
        ''' </summary>
        Private Sub CalculateDataReaderOutputFormats(reader As IDataSource, quoteChar As String)
            For Each c As OutputColumn In OutputColumns
                If c.DataIndex < 0 Then Continue For

                If Not DetectOutputFormatByDbType(c) Then
                    Dim tp = reader.GetFieldType(c.DataIndex)
                    Select Case tp.Name
                        Case "String"
                            c.FormatType = OutputFormatType.String
                        Case "Decimal", "Double", "Single"
                            c.FormatType = OutputFormatType.Double
                        Case "DateTime"
                            ' A DateTime field is narrowed using the provider's type name, so
                            ' "date" and "time" columns format without the unused part; any other
                            ' name gives DateTimeUnknown.
                            Dim dt = reader.GetDataTypeName(c.DataIndex)?.ToLowerInvariant()
                            Select Case dt
                                Case "date"
                                    c.FormatType = OutputFormatType.Date
                                Case "time"
                                    c.FormatType = OutputFormatType.Time
                                Case Else
                                    If Not DetectOutputFormatByDbType(c) Then
                                        c.FormatType = OutputFormatType.DateTimeUnknown
                                    End If
                            End Select
                        Case "TimeSpan"
                            c.FormatType = OutputFormatType.TimeSpan
                        Case "DateTimeOffset"
                            c.FormatType = OutputFormatType.DateTimeOffset
                        Case "Byte[]"
                            c.FormatType = OutputFormatType.Binary
                        Case "Guid"
                            c.FormatType = OutputFormatType.Guid
                        Case "BitArray"
                            c.FormatType = OutputFormatType.Integer
                    End Select
                End If

                ' Only string columns are wrapped in quoteChar through the "{0}" composite format;
                ' every other type is written bare.
                If c.FormatType = OutputFormatType.String Then
                    c.Format = quoteChar & "{0}" & quoteChar
                Else
                    c.Format = "{0}"
                End If
            Next
        End Sub

        Private Function DetectOutputFormatByDbType(c As OutputColumn) As Boolean
            Dim dbTypeEx As DbTypeEx
            ' A column with no hint returns False and leaves its FormatType untouched, so the
            ' caller falls back to the field's CLR type.
            If Not ColumnTypes.TryGetValue(c.SourceColumnName, dbTypeEx) Then
                Return False
            End If
            c.FormatType = DbTypeOutputFormatTypes(dbTypeEx)
            Return True
        End Function

        Private Sub CalculateArrayOutputFormats(data As IDataSource, quoteChar As String)
            SetArrayHasHeaders(data)
            ' When row 0 is headers and it is the only row, there is no data to infer types from,
            ' so the formats stay as they are.
            If data.HasHeaders AndAlso data.RowCount = 1 Then Return
            For Each c As OutputColumn In OutputColumns
                If c.DataIndex < 0 Then
                    If c.FormatType = OutputFormatType.String Then c.Format = quoteChar & "{0}" & quoteChar
                    Continue For
                End If
                ' Only columns still Unknown are inferred from the array data, so types set
                ' earlier are kept.
                If c.FormatType = OutputFormatType.Unknown Then
                    c.FormatType = GetArrayOutputFormat(data, c.DataIndex)
                End If
                If c.FormatType = OutputFormatType.String Then c.Format = quoteChar & "{0}" & quoteChar
            Next
        End Sub

        ''' <summary>
        ''' Row 0 counts as a header row unless a cell there looks like data. Nothing and strings
        ''' pass. A whole-number Double passes only when its invariant text has 1, 2 or 4
        ''' characters: 12.0 gives "12" and passes, while 123.0 gives "123" and 1.5 is not whole, so
        ''' both mark the row as data. Any other type also marks it as data.
        ''' </summary>
        Friend Shared Sub SetArrayHasHeaders(data As IDataSource)
            data.HasHeaders = True
            For i As Integer = 0 To data.FieldCount - 1
                Dim value As Object = data.Value(0, i)
                If value Is Nothing Then Continue For
                If TypeOf value Is String Then Continue For
                If TypeOf value Is Double Then
                    If CDbl(value) = Math.Truncate(CDbl(value)) Then
                        Select Case CDbl(value).ToString(CultureInfo.InvariantCulture).Length
                            Case 1, 2, 4
                                Continue For
                        End Select
                    End If
                    data.HasHeaders = False
                    Exit For
                End If
                data.HasHeaders = False
                Exit For
            Next
        End Sub

        Friend Shared Function DetectActualStringFormat(value As Object, currentType As OutputFormatType) As OutputFormatType
            Dim s As String = TryCast(value, String)
            ' Text without "-" or ":" cannot match any pattern, so it returns the given type
            ' without trying to parse.
            If s Is Nothing OrElse s.IndexOfAny({"-"c, ":"c}) < 0 Then Return currentType

            Dim dt As DateTime
            ' The date-and-time patterns are tried before the offset patterns, so text without an
            ' offset is never reported as DateTimeOffset; NoCurrentDateDefault makes time-only
            ' text parse onto the first day of year 1 rather than today.
            If DateTime.TryParseExact(s, StringDateTimeFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return OutputFormatType.DateTime
            End If

            If DateTime.TryParseExact(s, StringDateFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return OutputFormatType.Date
            End If

            If DateTime.TryParseExact(s, StringTimeFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return OutputFormatType.Time
            End If

            Dim dto As DateTimeOffset
            If DateTimeOffset.TryParseExact(s, StringDateTimeOffsetFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dto) Then
                Return OutputFormatType.DateTimeOffset
            End If

            Return currentType
        End Function

        Protected Function GetReaderValue(reader As IDataSource, c As OutputColumn) As Object
            Select Case c.DataIndex
                ' -2 marks a constant column with its value fixed on the column, and -1 marks the
                ' row-number counter; any other index reads the source.
                Case -2 : Return c.Value
                Case -1 : Return RowNumber
                Case Else : Return GetReaderValue(reader, c.DataIndex)
            End Select
        End Function

        Private Shared Function GetReaderValue(reader As IDataSource, col As Integer) As Object
            ' Database nulls become Nothing, which GetValue then turns into an empty string.
            Return If(reader.IsDBNull(col), Nothing, reader.GetValue(col))
        End Function

        ''' <summary>
        ''' These overridable hooks let a derived converter escape or reformat strings, booleans,
        ''' GUIDs and binary values; the base returns plain text, for example Boolean.ToString gives
        ''' "True" or "False".
        ''' </summary>
        Private Protected Overridable Function GetStringValue(value As String) As String
            Return value
        End Function

        Private Protected Overridable Function GetBooleanValue(value As Boolean) As String
            Return value.ToString
        End Function


        Private Protected Overridable Function GetGuidValue(value As Guid) As String
            Return GetGuidValue(value.ToString)
        End Function

        Private Protected Overridable Function GetGuidValue(value As String) As String
            Return value
        End Function

        Private Protected Overridable Function GetBinaryValue(value As Byte()) As String
            ' Bytes are written as hexadecimal text with a "0x" prefix.
            Return DbDataReaderCommonFunctions.ConvertByteArrayToHexString(value, "0x", Nothing)
        End Function

        Private Protected Overridable Function GetBinaryValue(value As String) As String
            ' Other hex notations are converted to the "0x" form: "\x0A" becomes "0x0A" and
            ' "X'0A'" becomes "0x0A" once the X' and the closing quote are removed. Text shorter
            ' than three characters is returned as it is.
            If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then Return value
            Select Case value.Substring(0, 2)
                Case "0x" : Return value
                Case "\x" : Return "0" & value.Substring(1)
                Case "X'" : Return "0x" & value.Substring(2, value.Length - 3)
                Case Else : Return value
            End Select
        End Function

        Private Protected Function GetValue(value As Object, c As OutputColumn, ByRef alignRight As Boolean) As String
            Dim valueType As OutputFormatType = c.FormatType

            ' This is reset on every call, so only the numeric paths below report right alignment.
            alignRight = False
            If value Is Nothing Then Return String.Empty
            Dim tn = value.GetType.Name

            Dim formatted As String

            ' Text values are parsed according to the column's FormatType so they come out
            ' formatted like native values; when parsing fails the case falls through to
            ' GetStringValue and the raw text is kept.
            If tn = "String" Then
                Dim s As String = CType(value, String)
                Select Case c.FormatType
                    Case OutputFormatType.String
                    Case OutputFormatType.DateTime, OutputFormatType.Date,
                         OutputFormatType.Time, OutputFormatType.DateTimeUnknown
                        Dim dt As Date
                        If TryParseTypedValue(s, valueType, dt) Then Return GetFormattedValue(dt, valueType)
                    Case OutputFormatType.TimeSpan
                        Dim ts As TimeSpan
                        If ValueParser.TryParse(s, CultureInfo.InvariantCulture, ts) Then Return GetFormattedValue(ts)
                    Case OutputFormatType.DateTimeOffset
                        Dim dto As DateTimeOffset
                        If DateTimeOffset.TryParseExact(s, StringDateTimeOffsetFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dto) Then
                            Return GetFormattedValue(dto)
                        ElseIf DateTimeOffset.TryParseExact(s, StringTimeTzFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dto) Then
                            ' Text that matches only a time with an offset is written with the
                            ' time-only offset formats.
                            Return GetFormattedTimeTz(dto)
                        End If
                    Case OutputFormatType.Double, OutputFormatType.Currency
                        alignRight = True
                        Dim dblResult As Double
                        Dim decResult As Decimal
                        If ValueParser.TryParse(s, CultureInfo.InvariantCulture, dblResult, decResult) Then
                            ' The Double result is used when the Decimal result is zero, and
                            ' otherwise the Decimal one, which then goes through the rounding
                            ' rules in GetFormattedNumber.
                            If decResult = 0 Then
                                Return GetFormattedNumber(dblResult, "Double", valueType)
                            Else
                                Return GetFormattedNumber(decResult, "Decimal", valueType)
                            End If
                        End If
                    Case OutputFormatType.Integer
                        alignRight = True
                        ' Integer text is returned unchanged and marked for right alignment.
                        Return s
                    Case OutputFormatType.Boolean
                        Dim boolResult As Boolean
                        If ValueParser.TryParse(s, boolResult) Then Return GetBooleanValue(boolResult)
                    Case OutputFormatType.Guid : Return GetGuidValue(s)
                    Case OutputFormatType.Binary : Return GetBinaryValue(s)
                End Select
                Return GetStringValue(s)
            End If

            ' The match is on the short type name only, so any type with one of these names is
            ' caught whatever its namespace.
            Select Case tn
                Case "DateTime"
                    formatted = GetFormattedValue(CType(value, Date), valueType)
                Case "DateTimeOffset"
                    formatted = GetFormattedValue(CType(value, DateTimeOffset))
                Case "TimeSpan"
                    formatted = GetFormattedValue(CType(value, TimeSpan))
                Case "MySqlDateTime"
                    value = DbDataReaderSpecificFunctions.ConvertMySqlDateTime(value)
                    ' The conversion may give back something other than a DateTime, and that
                    ' result is written as a string.
                    formatted = If(TypeOf value Is DateTime, GetFormattedValue(CType(value, Date), valueType), CType(value, String))
                Case "Boolean"
                    formatted = GetBooleanValue(CType(value, Boolean))
                Case "Guid"
                    formatted = GetGuidValue(CType(value, Guid))
                Case "Byte[]"
                    ' In an Integer column, bytes are read as an unsigned number rather than hex.
                    If valueType = OutputFormatType.Integer Then
                        alignRight = True
                        formatted = DbDataReaderCommonFunctions.ConvertByteArrayToULong(value).ToString
                    Else
                        formatted = GetBinaryValue(CType(value, Byte()))
                    End If
                Case "BitArray"
                    formatted = CType(DbDataReaderCommonFunctions.ConvertBitArrayToString(value), String)
                Case Else
                    ' Every type not listed is treated as numeric and right aligned.
                    alignRight = True
                    formatted = GetFormattedNumber(value, tn, valueType)
            End Select

            Return formatted
        End Function

        Private Shared Function TryParseTypedValue(s As String, valueType As OutputFormatType, ByRef dt As Date) As Boolean
            Select Case valueType
                ' DateTimeUnknown uses the full date-and-time patterns, so a bare date or time
                ' string in such a column is not parsed.
                Case OutputFormatType.DateTime, OutputFormatType.DateTimeUnknown
                    If DateTime.TryParseExact(s, StringDateTimeFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
                Case OutputFormatType.Date
                    If DateTime.TryParseExact(s, StringDateFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
                Case OutputFormatType.Time
                    If DateTime.TryParseExact(s, StringTimeFormats, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
            End Select
            Return False
        End Function

        Private Function GetFormattedValue(dt As Date, valueType As OutputFormatType) As String
            If valueType = OutputFormatType.Date Then Return dt.ToString(Me.DateFormat, Me.OutputCulture)
            ' There are 10,000,000 ticks in a second and 10,000 in a millisecond. A value with
            ' half a second, 5,000,000 ticks past the second, has remainder 0 modulo 10,000 and
            ' gets the 3-digit format, while one with 1,234 extra ticks gets the 7-digit format.
            Dim useMs As Boolean = (dt.Ticks Mod 10000000L) > 0
            Dim use7Ms As Boolean = useMs AndAlso (dt.Ticks Mod 10000L) > 0
            If valueType = OutputFormatType.Time Then
                If use7Ms Then Return dt.ToString(Me.TimeFormat7, Me.OutputCulture)
                If useMs Then Return dt.ToString(Me.TimeFormat3, Me.OutputCulture)
                Return dt.ToString(Me.TimeFormat, Me.OutputCulture)
            End If
            If use7Ms Then Return dt.ToString(Me.DateTimeFormat7, Me.OutputCulture)
            If useMs Then Return dt.ToString(Me.DateTimeFormat3, Me.OutputCulture)
            Return dt.ToString(Me.DateTimeFormat, Me.OutputCulture)
        End Function

        Private Function GetFormattedValue(dto As DateTimeOffset) As String

            ' Year 1 is what time-only text parses to, so such values are written as a time with
            ' an offset.
            If dto.Year = 1 Then Return GetFormattedTimeTz(dto)

            If ServerType = DbServerType.PostgreSQL Then
                ' For PostgreSQL the value is shifted to UTC and written with offset zero, so
                ' 10:00 at +02:00 is written as 08:00 at +00:00.
                dto = New DateTimeOffset(dto.UtcDateTime)
            End If

            Dim useMs = (dto.Ticks Mod 10000000L) > 0
            Dim use7Ms = useMs AndAlso (dto.Ticks Mod 10000L) > 0
            If use7Ms Then Return dto.ToString(Me.DateTimeOffsetFormat7, Me.OutputCulture)
            If useMs Then Return dto.ToString(Me.DateTimeOffsetFormat3, Me.OutputCulture)
            Return dto.ToString(Me.DateTimeOffsetFormat, Me.OutputCulture)
        End Function

        Private Function GetFormattedTimeTz(dto As DateTimeOffset) As String
            ' This uses the same tick rule as the other formatters; 10 ^ 7 is a Double in Visual
            ' Basic, so the remainder is computed in floating point.
            Dim useMs As Boolean = (dto.Ticks Mod 10 ^ 7) > 0
            Dim use7Ms As Boolean = useMs AndAlso (dto.Ticks Mod 10 ^ 4) > 0
            If use7Ms Then Return dto.ToString(Me.TimeFormatTz7, Me.OutputCulture)
            If useMs Then Return dto.ToString(Me.TimeFormatTz3, Me.OutputCulture)
            Return dto.ToString(Me.TimeFormatTz, Me.OutputCulture)
        End Function

        Private Function GetFormattedValue(ts As TimeSpan) As String
            ' Day counts and negative spans cannot be written with the hour-based custom format,
            ' so they use the culture's general long form, which always includes days and seven
            ' fractional digits.
            If ts.Days <> 0 OrElse ts < TimeSpan.Zero Then Return ts.ToString("G", Me.OutputCulture)
            Dim useMs = (ts.Ticks Mod 10 ^ 7) > 0
            Dim use7Ms = useMs AndAlso (ts.Ticks Mod 10 ^ 4) > 0
            If use7Ms Then Return ts.ToString(Me.TimeSpanFormat7, Me.OutputCulture)
            If useMs Then Return ts.ToString(Me.TimeSpanFormat3, Me.OutputCulture)
            Return ts.ToString(Me.TimeSpanFormat, Me.OutputCulture)
        End Function

        Private Function GetFormattedNumber(value As Object, typeName As String, valueType As OutputFormatType) As String
            ' Currency is always written with four fixed decimals, so 12.5 becomes "12.5000".
            If valueType = OutputFormatType.Currency Then Return CDbl(value).ToString("F4", Me.OutputCulture)

            Select Case typeName
                Case "Double"
                    Dim d As Double = CDbl(value)
                    Dim s As String = d.ToString("G", Me.OutputCulture)
                    ' Double "G" switches to an exponent for large or tiny magnitudes, such as
                    ' "1E+15" or "1E-05". Going through Decimal "G29" prints these, within its range, as plain digits
                    ' instead, for example "1000000000000000".
                    If s.Length > 4 AndAlso s(s.Length - 4) = "E" AndAlso Math.Abs(d) < CDbl(Decimal.MaxValue) Then
                        s = CDec(d).ToString("G29", Me.OutputCulture)
                    End If
                    Return s
                Case "Single"
                    Return CSng(value).ToString("G", Me.OutputCulture)
                Case "Decimal"
                    Dim dec As Decimal = CDec(value)
                    Dim sdec = dec.ToString("G29", Me.OutputCulture)
                    ' With NoRound the full Decimal text is returned, up to 29 significant digits.
                    If NoRound Then Return sdec

                    Dim di = sdec.IndexOf(DecimalSeparator)
                    ' Values with no fraction or fewer than five fractional digits are returned as
                    ' they are.
                    If di < 0 OrElse sdec.Length - di - 1 < 5 Then
                        Return sdec
                    End If

                    ' Longer fractions are reformatted through Single, which keeps far fewer
                    ' significant digits and so shortens the fraction. If that result has an
                    ' exponent or still has five or more fractional digits, the full Decimal text
                    ' is used after all.
                    Dim s As String = CSng(dec).ToString("G", Me.OutputCulture)
                    Dim c As Integer = s.Length
                    If c > 4 AndAlso s(c - 4) = "E" Then
                        Return sdec
                    End If
                    di = s.IndexOf(DecimalSeparator)
                    ' The result is padded to an even number of fractional digits: Single text
                    ' with no separator gets two zeros, and one or three digits get one more zero,
                    ' so "2.5" becomes "2.50".
                    If di < 0 Then Return s & DecimalSeparator & "00"
                    Dim ac As Integer = c - di - 1
                    If ac < 5 Then
                        Select Case ac
                            Case 1 : Return s & "0"
                            Case 3 : Return s & "0"
                            Case Else : Return s
                        End Select
                    Else
                        Return sdec
                    End If
                Case Else
                    ' Other types, such as integers, are formatted with the output culture through
                    ' their default format.
                    Return String.Format(Me.OutputCulture, "{0}", value)
            End Select
        End Function

    End Class

End Namespace
