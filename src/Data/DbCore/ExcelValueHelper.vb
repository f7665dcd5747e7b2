' Converts single cell values between four forms: text typed on the ribbon, values written to or
' read from Excel cells, SQL literal text, and typed CLR values, always steered by a DbExcelType.
' Ribbon text goes through TryParseRibbonValue and the GetExcelValue overloads to become a cell
' value. Cell values go back to display text through ExcelValueToRibbonValue and the
' FormatRibbonValue overloads, and to typed values through TryParseExcelValue. SQL literals pass
' through SelectSqlValueToExcelValue and the private ParseSqlValue chain. ExcelValueEquals
' compares values of mixed types using the tolerance in DoubleValueEquals. The only shared mutable
' state is RibbonFormatter, which must be assigned before any FormatRibbonValue overload that uses
' it runs.
Imports System.Globalization

Namespace Data.DbCore
''' <summary>
''' Every member is Shared. RibbonFormatter is the only state the class holds, so calls from
''' different places share that one formatter.
''' </summary>
Friend NotInheritable Class ExcelValueHelper

    ''' <summary>
    ''' The constructor does nothing, and an instance carries no state of its own.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True on success and puts an Excel-ready value in excelValue: a number, a Boolean, a
    ''' DateTime, or text for things Excel cannot hold natively. On failure it returns False and
    ''' sets errorMessage to a hint for the user. Empty or whitespace input counts as success, and
    ''' in that case excelValue is left exactly as the caller passed it.
    ''' </summary>
    Friend Shared Function TryParseRibbonValue(ribbonValue As String, excelType As DbExcelType, culture As CultureInfo, ByRef excelValue As Object, ByRef errorMessage As String) As Boolean
        ' The untrimmed original is kept so that the Object fallback further down can store the
        ' text exactly as it was typed.
        Dim value0 As String = ribbonValue
        ribbonValue = ribbonValue.Trim

        ' Because excelValue is ByRef, returning here without assigning it leaves the caller's
        ' prior value in place. Callers must therefore initialise it, usually to Nothing.
        If String.IsNullOrEmpty(ribbonValue) Then
            Return True
        End If

        Dim dt As DateTime
        Dim st As TimeSpan
        Dim so As DateTimeOffset
        Dim bo As Boolean
        Dim lo As Long
        Dim d As Double
        Dim dec As Decimal

        Select Case excelType
            Case DbExcelType.String
                excelValue = ribbonValue
                Return True
            Case DbExcelType.Double
                ' A non-zero decimal result takes priority and goes through
                ' GetExcelValue(Decimal), which yields invariant text so no digits are lost. A
                ' zero decimal falls back to the Double.
                If ValueParser.TryParse(ribbonValue, culture, d, dec) Then
                    If dec = 0 Then
                        excelValue = d
                    Else
                        excelValue = GetExcelValue(dec)
                    End If
                    Return True
                End If
                errorMessage = "Enter a double value"
            Case DbExcelType.Integer
                If ValueParser.TryParse(ribbonValue, culture, lo) Then
                    excelValue = lo
                    Return True
                End If
                errorMessage = "Enter an integer value"
            Case DbExcelType.DateTime
                ' GetExcelValue turns the DateTime into an OLE serial number where it can, and
                ' into invariant text for values that have sub-millisecond ticks or fall before
                ' the base date.
                If ValueParser.TryParse(ribbonValue, culture, dt) Then
                    excelValue = GetExcelValue(dt)
                    Return True
                End If
                errorMessage = "Enter a Date value"
            Case DbExcelType.Date
                ' Accepted only when the parsed value has no time part, so input with a
                ' non-midnight time fails. Unlike the DateTime case, the DateTime is stored as it
                ' is, without going through GetExcelValue.
                If ValueParser.TryParse(ribbonValue, culture, dt) AndAlso dt.Date = dt Then
                    excelValue = dt
                    Return True
                End If
                errorMessage = "Enter a date value"
            Case DbExcelType.Time
                ' A time of 1:30 becomes the serial 0.0625, which is 1.5 hours divided by 24.
                ' Negative spans, spans over 365 days and spans with sub-millisecond ticks come
                ' back as invariant "G" text instead.
                If ValueParser.TryParse(ribbonValue, culture, st) Then
                    excelValue = GetExcelValue(st)
                    Return True
                End If
                errorMessage = "Enter a time value"
            Case DbExcelType.DateTimeOffset
                If ValueParser.TryParse(ribbonValue, culture, so) Then
                    excelValue = GetExcelValue(so)
                    Return True
                End If
                errorMessage = "Enter a Date or DateTimeOffset value"
            Case DbExcelType.Boolean
                ' The Boolean overload of ValueParser.TryParse takes no culture, so the accepted
                ' words are the same whatever culture is passed in.
                If ValueParser.TryParse(ribbonValue, bo) Then
                    excelValue = bo
                    Return True
                End If
                errorMessage = "Enter a boolean value (0/1, Y/N, Yes/No, True/False)"
            Case DbExcelType.Guid
                Dim guidValue As Guid
                If Guid.TryParse(ribbonValue, guidValue) Then
                    excelValue = GetExcelValue(guidValue)
                    Return True
                End If
                errorMessage = "Enter a GUID value"
            Case DbExcelType.Object
                ' The order of the attempts matters: DateTime first, then number, then
                ' DateTimeOffset, then Boolean. Text that both date and number parsing would
                ' accept is therefore stored as a date.
                If ValueParser.TryParse(ribbonValue, culture, dt) Then
                    excelValue = GetExcelValue(dt)
                    Return True
                End If
                If ValueParser.TryParse(ribbonValue, culture, d, dec) Then
                    If dec = 0 Then
                        excelValue = d
                    Else
                        excelValue = GetExcelValue(dec)
                    End If
                    Return True
                End If
                If ValueParser.TryParse(ribbonValue, culture, so) Then
                    excelValue = GetExcelValue(so)
                    Return True
                End If
                If ValueParser.TryParse(ribbonValue, bo) Then
                    excelValue = bo
                    Return True
                End If
                ' When nothing else parses, the original untrimmed text is stored, so the Object
                ' type never fails for non-empty input.
                excelValue = value0
                Return True
            ' Binary and Image values are not validated here. The trimmed text is stored as it is.
            Case DbExcelType.Binary, DbExcelType.Image
                excelValue = ribbonValue
                Return True
            ' Both Unknown and NotSupported always fail, whatever the input.
            Case DbExcelType.Unknown
                errorMessage = "Data type is unknown"
            Case DbExcelType.NotSupported
                errorMessage = "Data type not supported"
        End Select

        ' This only fills in a message when no branch set one, for example for a DbExcelType value
        ' that the Select does not list. A non-empty message that the caller passed in is kept in
        ' that case.
        If String.IsNullOrEmpty(errorMessage) Then
            errorMessage = "Invalid value"
        End If
        Return False
    End Function

    ''' <summary>
    ''' Passes a Nothing culture to ExcelValueToRibbonValue, so ValueParser decides how to read
    ''' culture-sensitive text.
    ''' </summary>
    Friend Shared Function ExcelInvariantValueToRibbonValue(value As Object, excelType As DbExcelType) As String
        Return ExcelValueToRibbonValue(value, excelType, Nothing)
    End Function

    ''' <summary>
    ''' Produces the text shown on the ribbon for a cell value. String input is parsed according to
    ''' excelType and then reformatted, while typed input is formatted directly. Nothing and
    ''' whitespace give an empty string. When a typed parse fails, control falls to the last line
    ''' and value.ToString is returned.
    ''' </summary>
    Friend Shared Function ExcelValueToRibbonValue(value As Object, excelType As DbExcelType, culture As CultureInfo) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim varString As String = TryCast(value, String)
        If varString IsNot Nothing Then
            ' "Null" and "Not Null" are matched ordinally and case-sensitively, and are returned
            ' before any parsing. A lower-case "null" is not matched and goes on to the
            ' type-specific parsing below.
            If String.IsNullOrWhiteSpace(varString) Then
                Return String.Empty
            ElseIf String.Equals(varString, "Null", StringComparison.Ordinal) OrElse
                   String.Equals(varString, "Not Null", StringComparison.Ordinal) Then
                Return varString
            End If

            Select Case excelType
                Case DbExcelType.String
                    Return varString
                Case DbExcelType.Integer
                    Dim lo As Long
                    If ValueParser.TryParse(varString, culture, lo) Then
                        ' Integer text read from a string is written back with CurrentCulture. The
                        ' non-string Integer branch below uses InvariantCulture instead.
                        Return lo.ToString("G", CultureInfo.CurrentCulture)
                    End If
                Case DbExcelType.Double
                    Dim d As Double
                    Dim dec As Decimal
                    If ValueParser.TryParse(varString, culture, d, dec) Then
                        ' FormatRibbonValue(Double, Decimal) prefers the decimal form, so 0.1 +
                        ' 0.2 arriving as a Double shows as 0.3 after rounding through CDec.
                        Return FormatRibbonValue(d, dec)
                    End If
                Case DbExcelType.DateTime
                    Dim dt As DateTime
                    If ValueParser.TryParse(varString, culture, dt) Then
                        ' DateTime and Date share one formatter call, so a Date value is displayed
                        ' by the same RibbonFormatter.Format(DateTime) as a full DateTime.
                        Return FormatRibbonValue(dt)
                    End If
                Case DbExcelType.Date
                    Dim dt As DateTime
                    If ValueParser.TryParse(varString, culture, dt) Then
                        Return FormatRibbonValue(dt)
                    End If
                Case DbExcelType.Time
                    Dim st As TimeSpan
                    If ValueParser.TryParse(varString, culture, st) Then
                        Return FormatRibbonValue(st)
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim so As DateTimeOffset
                    If ValueParser.TryParse(varString, culture, so) Then
                        Return FormatRibbonValue(so)
                    End If
                Case DbExcelType.Boolean
                    Dim bo As Boolean
                    If ValueParser.TryParse(varString, bo) Then
                        Return FormatRibbonValue(bo)
                    End If
                Case DbExcelType.Guid
                    Dim guidValue As Guid
                    If ValueParser.TryParse(varString, guidValue) Then
                        ' Guid.ToString with no arguments gives the hyphenated 36-character form
                        ' in lower case, whatever casing the source text used.
                        Return guidValue.ToString
                    End If
                Case DbExcelType.Binary, DbExcelType.Image
                    ' Binary, Image, Object and any other type return the string untouched, with
                    ' no parsing.
                    Return varString
                Case DbExcelType.Object
                    Return varString
                Case Else
                    Return varString
            End Select
        Else
            ' Typed values read from a cell or a data reader are handled here. Any case that does
            ' not return drops to the ToString fallback after the Select.
            Select Case excelType
                Case DbExcelType.String
                    Return value.ToString
                Case DbExcelType.Integer
                    Dim lo As Long
                    If ValueParser.TryParse(value, culture, lo) Then
                        Return lo.ToString("G", CultureInfo.InvariantCulture)
                    ElseIf TypeOf value Is Byte() Then
                        Return CULng(DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte()))).ToString("G", CultureInfo.InvariantCulture)
                    End If
                Case DbExcelType.Double
                    Dim d As Double
                    Dim dec As Decimal
                    If ValueParser.TryParse(value, culture, d, dec) Then
                        Return FormatRibbonValue(d, dec)
                    End If
                Case DbExcelType.DateTime
                    Dim dt As DateTime
                    If ValueParser.TryParse(value, culture, dt) Then
                        Return FormatRibbonValue(dt)
                    End If
                Case DbExcelType.Date
                    Dim dt As DateTime
                    If ValueParser.TryParse(value, culture, dt) Then
                        Return FormatRibbonValue(dt)
                    End If
                Case DbExcelType.Time
                    Dim st As TimeSpan
                    If ValueParser.TryParse(value, culture, st) Then
                        Return FormatRibbonValue(st)
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim so As DateTimeOffset
                    If ValueParser.TryParse(value, culture, so) Then
                        Return FormatRibbonValue(so)
                    End If
                Case DbExcelType.Boolean
                    Dim bo As Boolean
                    If ValueParser.TryParse(value, bo) Then
                        Return FormatRibbonValue(bo)
                    End If
                Case DbExcelType.Guid
                    ' Only a boxed Guid is formatted here. Any other non-string value in a Guid
                    ' column reaches the ToString fallback.
                    If TypeOf value Is Guid Then
                        Return DirectCast(value, Guid).ToString
                    End If
                Case DbExcelType.Object
                    ' Object columns format DateTime, Boolean, TimeSpan and DateTimeOffset through
                    ' the ribbon formatters, so a Boolean shows as "Yes" or "No". Everything else,
                    ' numbers included, uses the value's own ToString.
                    If TypeOf value Is DateTime Then
                        Return FormatRibbonValue(CDate(value))
                    End If
                    If TypeOf value Is Boolean Then
                        Return FormatRibbonValue(CBool(value))
                    End If
                    If TypeOf value Is TimeSpan Then
                        Return FormatRibbonValue(DirectCast(value, TimeSpan))
                    End If
                    If TypeOf value Is DateTimeOffset Then
                        Return FormatRibbonValue(DirectCast(value, DateTimeOffset))
                    End If
                    Return value.ToString
                Case Else
                    Return value.ToString
            End Select
        End If

        ' Reached only when a typed parse above did not return, so the raw ToString is shown
        ' rather than an empty string.
        Return value.ToString
    End Function

    ''' <summary>
    ''' Invariant wrapper. It passes a Nothing culture, which the String branch of
    ''' TryParseExcelValue replaces with InvariantCulture.
    ''' </summary>
    Friend Shared Function TryParseExcelInvariantValue(value As Object, excelType As DbExcelType, ByRef result As Object) As Boolean
        Return TryParseExcelValue(value, excelType, Nothing, result)
    End Function

    ''' <summary>
    ''' Converts a cell value into a typed CLR value for excelType. Unlike GetExcelValue, it keeps
    ''' DateTime, TimeSpan and Decimal as typed values rather than serials or text. It returns False
    ''' only when a typed parse fails. In that case result still receives a usable value: the byte
    ''' array itself, or the value's ToString.
    ''' </summary>
    Friend Shared Function TryParseExcelValue(value As Object, excelType As DbExcelType, culture As CultureInfo, ByRef result As Object) As Boolean
        ' Nothing counts as a successful empty value.
        If value Is Nothing Then
            result = Nothing
            Return True
        End If

        Dim varString As String = TryCast(value, String)
        If varString IsNot Nothing Then
            ' String input is parsed per type. Binary, Image, Object and any unlisted type accept
            ' the string as it is and always succeed.
            Select Case excelType
                Case DbExcelType.String
                    result = varString
                    Return True
                Case DbExcelType.Integer
                    Dim lo As Long
                    If ValueParser.TryParse(varString, culture, lo) Then
                        result = lo
                        Return True
                    End If
                Case DbExcelType.Double
                    Dim d As Double
                    Dim dec As Decimal
                    If ValueParser.TryParse(varString, culture, d, dec) Then
                        ' A non-zero decimal is kept as a Decimal so that digits a Double cannot
                        ' hold are not lost. Otherwise the Double is used.
                        If dec = 0 Then
                            result = d
                        Else
                            result = dec
                        End If
                        Return True
                    End If
                Case DbExcelType.DateTime
                    Dim dt As DateTime
                    If ValueParser.TryParse(varString, culture, dt) Then
                        result = dt
                        Return True
                    End If
                Case DbExcelType.Date
                    Dim dt As DateTime
                    If ValueParser.TryParse(varString, culture, dt) Then
                        result = dt
                        Return True
                    End If
                Case DbExcelType.Time
                    Dim st As TimeSpan
                    If ValueParser.TryParse(varString, culture, st) Then
                        result = st
                        Return True
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim so As DateTimeOffset
                    If ValueParser.TryParse(varString, culture, so) Then
                        result = so
                        Return True
                    End If
                Case DbExcelType.Boolean
                    Dim bo As Boolean
                    If ValueParser.TryParse(varString, bo) Then
                        result = bo
                        Return True
                    End If
                Case DbExcelType.Guid
                    Dim guidValue As Guid
                    If ValueParser.TryParse(varString, guidValue) Then
                        result = guidValue
                        Return True
                    End If
                Case DbExcelType.Binary, DbExcelType.Image
                    result = varString
                    Return True
                Case DbExcelType.Object
                    result = varString
                    Return True
                Case Else
                    result = varString
                    Return True
            End Select
        Else
            Select Case excelType
                Case DbExcelType.String
                    ' A non-string value bound for a String column is rendered as text. Numbers
                    ' use the given culture, or InvariantCulture when none is given.
                    If culture Is Nothing Then
                        culture = CultureInfo.InvariantCulture
                    End If
                    Dim valueType As Type = value.GetType
                    ' The switch keys on Type.Name, so any type with one of these simple names
                    ' matches, whatever namespace it belongs to.
                    Select Case valueType.Name
                        Case "Double", "Single"
                            result = CDbl(value).ToString("G", culture)
                            Return True
                        ' Every listed signed type fits in a Long, so CLng cannot overflow here.
                        ' The unsigned types are handled separately with CULng.
                        Case "Int32", "Int64", "Byte", "SByte", "Int16"
                            result = CLng(value).ToString("G", culture)
                            Return True
                        Case "UInt64", "UInt16", "UInt32"
                            result = CULng(value).ToString("G", culture)
                            Return True
                        Case "Decimal"
                            result = CDec(value).ToString("G", culture)
                            Return True
                        Case "DateTime"
                            Dim dt As Date = CDate(value)
                            ' The text keeps only the precision the value actually has. A value
                            ' with sub-millisecond ticks gets seven fraction digits, one at
                            ' exactly 250 ms gets ".250", and a whole second gets no fraction.
                            If dt.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
                                result = dt.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
                            ElseIf dt.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
                                result = dt.ToString(ExcelDateTimeFormat3, CultureInfo.InvariantCulture)
                            Else
                                result = dt.ToString(ExcelDateTimeFormat, CultureInfo.InvariantCulture)
                            End If
                            Return True
                        ' Byte arrays pass through unchanged even for a String column, so callers
                        ' may receive a Byte() rather than a String here.
                        Case "Byte[]"
                            result = value
                            Return True
                        Case "BitArray"
                            ' A BitArray becomes a string of '0' and '1' characters, with index 0
                            ' first.
                            result = ToBitString(DirectCast(value, BitArray))
                            Return True
                    End Select
                    ' Any other type, Guid included, falls back to ToString and still counts as
                    ' success.
                    result = value.ToString
                    Return True
                Case DbExcelType.Integer
                    Dim lo As Long
                    If ValueParser.TryParse(value, culture, lo) Then
                        result = lo
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte()))
                        Return True
                    End If
                Case DbExcelType.Double
                    Dim d As Double
                    Dim dec As Decimal
                    If ValueParser.TryParse(value, culture, d, dec) Then
                        If dec = 0 Then
                            result = d
                        Else
                            result = dec
                        End If
                        Return True
                    End If
                Case DbExcelType.DateTime
                    Dim dt As DateTime
                    If ValueParser.TryParse(value, culture, dt) Then
                        result = dt
                        Return True
                    ElseIf value.GetType.Name = "MySqlDateTime" Then
                        result = "0000-00-00 00:00:00"
                        Return True
                    End If
                Case DbExcelType.Date
                    Dim dt As DateTime
                    If ValueParser.TryParse(value, culture, dt) Then
                        result = dt
                        Return True
                    ElseIf value.GetType.Name = "MySqlDateTime" Then
                        result = "0000-00-00"
                        Return True
                    End If
                Case DbExcelType.Time
                    Dim st As TimeSpan
                    If ValueParser.TryParse(value, culture, st) Then
                        result = st
                        Return True
                    End If
                Case DbExcelType.DateTimeOffset
                    Dim so As DateTimeOffset
                    If ValueParser.TryParse(value, culture, so) Then
                        result = so
                        Return True
                    End If
                Case DbExcelType.Boolean
                    Dim bo As Boolean
                    If ValueParser.TryParse(value, bo) Then
                        result = bo
                        Return True
                    End If
                Case DbExcelType.Guid
                    ' A Guid column accepts either a boxed Guid or raw bytes. Both are returned as
                    ' they are, without conversion.
                    If TypeOf value Is Guid Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = value
                        Return True
                    End If
                Case DbExcelType.Binary, DbExcelType.Image
                    If TypeOf value Is String Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Byte() Then
                        result = value
                        Return True
                    ElseIf TypeOf value Is Guid Then
                        ' A Guid in a Binary or Image column becomes its 16-byte array from
                        ' Guid.ToByteArray.
                        result = DirectCast(value, Guid).ToByteArray
                        Return True
                    End If
                Case DbExcelType.Object
                    ' Object columns accept any non-string value unchanged.
                    result = value
                    Return True
                Case Else
                    result = value.ToString
                    Return True
            End Select
        End If

        ' Failure path. The caller still gets the bytes or the text, together with a False return.
        If TypeOf value Is Byte() Then
            result = value
        Else
            result = value.ToString
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds the text one character per bit, index 0 first. An empty BitArray gives an empty
    ''' string, because chars(-1) declares a zero-length array.
    ''' </summary>
    Friend Shared Function ToBitString(bits As BitArray) As String
        Dim length As Integer = bits.Count
        Dim chars(length - 1) As Char
        For i As Integer = 0 To bits.Count - 1
            chars(i) = If(bits.Item(i), "1"c, "0"c)
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Must be assigned before any FormatRibbonValue overload that reads it is called. Otherwise
    ''' those calls throw a NullReferenceException.
    ''' </summary>
    Friend Shared Property RibbonFormatter As FormatSettings

    Friend Shared Function FormatRibbonValue(ts As TimeSpan) As String
        Return RibbonFormatter.Format(ts)
    End Function

    Friend Shared Function FormatRibbonValue(dto As DateTimeOffset) As String
        Return RibbonFormatter.Format(dto)
    End Function

    Friend Shared Function FormatRibbonValue(dt As DateTime) As String
        Return RibbonFormatter.Format(dt)
    End Function

    Friend Shared Function FormatRibbonValue([bool] As Boolean) As String
        ' Always English "Yes" or "No", independent of RibbonFormatter and of culture.
        Return If([bool], "Yes", "No")
    End Function

    Friend Shared Function FormatRibbonValue(dec As Decimal) As String
        ' "G29" allows up to 29 significant digits and drops trailing zeros, so 1.50 shows as 1.5.
        ' The decimal separator comes from RibbonFormatter.Culture.
        Return dec.ToString("G29", RibbonFormatter.Culture)
    End Function

    Friend Shared Function FormatRibbonValue(d As Double, dec As Decimal) As String
        ' A zero decimal means only the Double is meaningful. CDec then rounds it to 15
        ' significant digits, so 0.30000000000000004 displays as 0.3.
        If dec = 0 Then
            Return FormatRibbonValue(CDec(d))
        Else
            Return FormatRibbonValue(dec)
        End If
    End Function

    ''' <summary>
    ''' Maps a boxed value to something an Excel cell can take: Int32, Double, Boolean, an OLE
    ''' serial, or text. Types with specific rules are dispatched to the typed overloads below.
    ''' Every other type becomes its ToString.
    ''' </summary>
    Friend Shared Function GetExcelValue(value As Object) As Object 'Read + Write
        If value Is Nothing Then
            Return Nothing
        End If
        Dim valueType As Type = value.GetType
        Select Case valueType.Name
            Case "String"
                Return value
            ' Small integral types are widened to Int32 so the cell receives a plain integer.
            Case "Int32", "SByte", "Byte", "Int16", "UInt16"
                Return CInt(value)
            Case "Double", "Single"
                Return CDbl(value)
            Case "DateTime"
                Return GetExcelValue(CDate(value))
            Case "DateTimeOffset"
                Return GetExcelValue(DirectCast(value, DateTimeOffset))
            Case "TimeSpan"
                Return GetExcelValue(DirectCast(value, TimeSpan))
            Case "Boolean"
                Return value
            Case "Int64"
                ' Values that fit in Int32 become Int32. Larger ones, such as 3000000000, become
                ' invariant text so that no digits are lost in a Double cell.
                Dim i64 As Long = CLng(value)
                If i64 >= Integer.MinValue AndAlso i64 <= Integer.MaxValue Then
                    Return CInt(i64)
                Else
                    Return i64.ToString("G", CultureInfo.InvariantCulture)
                End If
            Case "UInt64", "UInt32"
                ' The same rule as for Int64. Unsigned values above Integer.MaxValue become
                ' invariant text.
                Dim u64 As ULong = CULng(value)
                If u64 >= Integer.MinValue AndAlso u64 <= Integer.MaxValue Then
                    Return CInt(u64)
                Else
                    Return u64.ToString("G", CultureInfo.InvariantCulture)
                End If
            Case "Decimal"
                ' The Double is used only when it converts back to exactly the same decimal. 0.1
                ' survives the round trip and becomes a Double. 12345678901234567.89 does not,
                ' because CDec rounds the Double to 15 significant digits, so it becomes the text
                ' "12345678901234567.89".
                Dim dec As Decimal = CDec(value)
                Dim d As Double = Convert.ToDouble(dec)
                If CDec(d) = dec Then
                    Return d
                Else
                    Return GetExcelValue(dec)
                End If
            Case "Guid"
                Return value.ToString
            Case Else
                Return value.ToString
        End Select
    End Function

    Friend Shared Function GetExcelValue(value As TimeSpan) As Object 'Write Only
        ' Only non-negative spans of at most 365 days with whole-millisecond ticks become a
        ' serial, counted from OADate0. Six hours gives 0.25. Anything else becomes invariant "G"
        ' text, such as "-0:01:00:00.0000000" for minus one hour.
        If value >= TimeSpan.Zero AndAlso value.TotalDays <= 365 AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond = 0 Then
            Dim dt As DateTime = OADate0
            dt = dt.Add(value)
            Return dt.ToOADate
        End If
        Return value.ToString("G", CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function GetExcelValue(value As DateTime) As Object 'Write Only
        ' Date.MinValue is written as the serial 0, which is the base date itself.
        If value = Date.MinValue Then
            Return 0
        End If

        ' Sub-millisecond ticks cannot survive a serial, so such values become seven-digit
        ' invariant text instead.
        If value.Ticks Mod TimeSpan.TicksPerMillisecond > 0 Then
            Return value.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
        ElseIf value.Year = 1 Then
            Dim dt As Date = OADate0
            dt = dt.Add(value.Subtract(Date.MinValue))
            Return dt.ToOADate
        ElseIf value < OADate0 Then
            Return value.ToString(ExcelDateTimeFormat7, CultureInfo.InvariantCulture)
        Else
            Return value.ToOADate
        End If
    End Function

    Friend Shared Function GetExcelValue(value As DateTimeOffset) As Object 'Write Only
        ' Any sub-second part switches to the seven-fraction-digit format. Both formats keep the
        ' offset, because a serial cannot carry one.
        If value.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
            Return value.ToString(ExcelDateTimeOffsetFormat7, CultureInfo.InvariantCulture)
        Else
            Return value.ToString(ExcelDateTimeOffsetFormat, CultureInfo.InvariantCulture)
        End If
    End Function

    Friend Shared Function GetExcelValue(value As Guid) As Object 'Write Only
        Return value.ToString
    End Function

    Friend Shared Function GetExcelValue(value As Decimal) As Object 'Write Only
        ' Invariant "G" keeps the decimal's scale, so 1.50 is written as "1.50".
        Return value.ToString("G", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Parses filter text, either a SQL expression or, when sqlOnly is False, a ribbon array in
    ''' brackets. Recognised expressions are returned as a DbExpression with their operands
    ''' converted for Excel. Anything else is parsed as a single SQL literal. Empty input gives
    ''' Nothing.
    ''' </summary>
    Friend Shared Function SelectSqlValueToExcelValue(value As String, excelType As DbExcelType, sqlOnly As Boolean) As Object
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If

        Dim dbExpr As DbExpression = Nothing
        If DbExpression.TryParse(value, dbExpr, sqlOnly) Then
            Select Case dbExpr.Kind
                Case DbExpressionType.IsNull, DbExpressionType.IsNotNull
                    ' IsNull and IsNotNull carry no operand to convert, so they are returned as
                    ' they are.
                    Return dbExpr
                Case DbExpressionType.Unary
                    ' Operands are parsed with Excel conversion turned on, so dates become serials
                    ' and long decimals become text, the same as cell values.
                    dbExpr.Value1 = ParseSqlValue(dbExpr.SourceValue1, excelType, True)
                    Return dbExpr
                Case DbExpressionType.Binary
                    dbExpr.Value1 = ParseSqlValue(dbExpr.SourceValue1, excelType, True)
                    dbExpr.Value2 = ParseSqlValue(dbExpr.SourceValue2, excelType, True)
                    Return dbExpr
                Case DbExpressionType.Array
                    ' The bracket form is only honoured when sqlOnly is False. The parsed elements
                    ' are stored in dbExpr.Values.
                    If Not sqlOnly AndAlso dbExpr.SourceExpression(0) = "["c Then
                        ArrayValueHelper.ParseRibbonArray(dbExpr.SourceExpression, excelType, dbExpr.Values)
                    Else
                        ArrayValueHelper.ParseSqlArray(dbExpr.SourceExpression, excelType, dbExpr.Values)
                    End If
                    Return dbExpr
            End Select
        End If

        ' Reached when the text is not a recognised expression, or is one of the other expression
        ' kinds. The whole string is then treated as one literal.
        Return ParseSqlValue(value, excelType, True)
    End Function

    Friend Shared Function SqlValueToExcelValue(value As String, excelType As DbExcelType) As Object
        ' Same as the private overload with conversion on: dates, times and long decimals come
        ' back in Excel form.
        Return ParseSqlValue(value, excelType, True)
    End Function

    Friend Shared Function ParseSqlValue(value As String, excelType As DbExcelType) As Object
        ' Same parser with conversion off: DateTime, TimeSpan, DateTimeOffset and Decimal come
        ' back as typed CLR values.
        Return ParseSqlValue(value, excelType, False)
    End Function

    Private Shared Function ParseSqlValue(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        'SELECT NULL
        'SELECT NULL::varchar(25)
        'SELECT CAST(NULL AS varchar(25))
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        value = value.Trim
        ' "NULL" is matched ignoring case, but the CAST and "::" prefixes must be upper-case,
        ' exactly as written here.
        If String.Equals(value, "NULL", StringComparison.OrdinalIgnoreCase) OrElse
            value.StartsWith("CAST(NULL AS", StringComparison.Ordinal) OrElse
            value.StartsWith("NULL::", StringComparison.Ordinal) Then
            Return Nothing
        End If

        Dim isQuoted As Boolean = False
        ' The last character decides the literal style. 'O''Brien' becomes O'Brien, and N'abc'
        ' becomes abc. Both are then parsed as quoted text.
        Select Case value.Chars(value.Length - 1)
            Case "'"c
                If value(0) = "'"c Then
                    value = value.Substring(1, value.Length - 2).Replace("''", "'")
                    isQuoted = True
                ElseIf value.StartsWith("N'", StringComparison.Ordinal) Then
                    value = value.Substring(2, value.Length - 3).Replace("''", "'")
                    isQuoted = True
                End If
            Case "#"
                Dim dt As DateTime
                ' A literal wrapped in # is parsed as one of the SqlDateTimeFormats. If parsing
                ' fails, the original text, hashes included, is returned. Text that ends in # but
                ' does not start with it goes on to the unquoted parser.
                If value(0) = "#"c Then
                    If DateTime.TryParseExact(value.Substring(1, value.Length - 2), SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                        If convertToExcelValue Then
                            Return GetExcelValue(dt)
                        Else
                            Return dt
                        End If
                    Else
                        Return value
                    End If
                End If
        End Select

        If Not isQuoted Then
            ' Unquoted text may be a number, a Boolean or a bare date. Quoted text skips number
            ' parsing entirely.
            Return ParseSqlValueNonQuoted(value, excelType, convertToExcelValue)
        Else
            Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
        End If
    End Function

    ''' <summary>
    ''' Returns a Double or Decimal for numeric text, a Boolean for Boolean columns, and parsed
    ''' dates or times for the date types. All other text is returned unchanged.
    ''' </summary>
    Private Shared Function ParseSqlValueNonQuoted(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        ' Text longer than 29 characters is returned as text before any Boolean or number
        ' handling.
        If value.Length > 29 Then
            'if Buffer overflow then it's not a number
            Return value
        ElseIf excelType = DbExcelType.Boolean Then
            Return ParseSqlBoolean(value)
        End If

        ' Text such as 0x1F is recognised by its second character and returned unchanged.
        If value.Length > 1 AndAlso value(1) = "x"c Then
            'Hexadecimal number is not supported
            Return value
        End If

        Dim d As Double
        ' Strings shorter than 16 characters are parsed as a Double. NumberStyles.Number allows
        ' thousands separators and signs but not exponents, so "1,234.5" gives 1234.5 and "1e5"
        ' does not parse.
        If value.Length < 16 Then
            If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                Return d
            ElseIf excelType = DbExcelType.Date OrElse
                excelType = DbExcelType.DateTime OrElse
                excelType = DbExcelType.Time Then
                Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
            Else
                Return value
            End If
        Else
            'If Can be handled as a Double
            Dim der As Decimal
            ' Longer numeric strings go through Decimal. "1234567890123456" does not survive the
            ' round trip, because the Double converts back to 1234567890123460, so it stays a
            ' Decimal, or becomes text when conversion is on.
            If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, der) Then
                d = Convert.ToDouble(der)
                If CDec(d) = der Then
                    Return d
                ElseIf convertToExcelValue Then
                    Return GetExcelValue(der)
                Else
                    Return der
                End If
            End If

            'If value could be a DateTime literal
            If excelType = DbExcelType.DateTime OrElse
                excelType = DbExcelType.DateTimeOffset Then
                Return ParseSqlValueQuoted(value, excelType, convertToExcelValue)
            Else
                Return value
            End If
        End If
    End Function

    ''' <summary>
    ''' Parses text against the fixed invariant formats for the requested type. It returns the typed
    ''' value or, with conversion on, its Excel form. Text that matches no format is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function ParseSqlValueQuoted(value As String, excelType As DbExcelType, convertToExcelValue As Boolean) As Object
        Dim dto As DateTimeOffset
        If excelType = DbExcelType.DateTimeOffset Then
            If DateTimeOffset.TryParseExact(value, SqlDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                If convertToExcelValue Then
                    Return GetExcelValue(dto)
                Else
                    Return dto
                End If
            End If
            Return value
        End If

        Dim dt As DateTime
        If excelType = DbExcelType.DateTime OrElse excelType = DbExcelType.Date Then
            If DateTime.TryParseExact(value, SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                If convertToExcelValue Then
                    Return GetExcelValue(dt)
                Else
                    Return dt
                End If
            End If
            Return value
        End If

        Dim ts As TimeSpan
        ' A Time string that does not match a time-span format comes back unchanged.
        If excelType = DbExcelType.Time Then
            If TimeSpan.TryParseExact(value, SqlTimeSpanFormats, CultureInfo.InvariantCulture, ts) Then
                If convertToExcelValue Then
                    Return GetExcelValue(ts)
                Else
                    Return ts
                End If
            End If
            Return value
        End If

        If excelType = DbExcelType.Boolean Then
            ' Quoted Boolean text uses the same fixed word list as the unquoted path.
            Return ParseSqlBoolean(value)
        End If

        If excelType = DbExcelType.Object Then
            ' For Object, DateTimeOffset is tried first, then DateTime, then TimeSpan. The order
            ' matters because text with an offset would otherwise not match a DateTime format at
            ' all.
            If DateTimeOffset.TryParseExact(value, SqlDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                If convertToExcelValue Then
                    Return GetExcelValue(dto)
                Else
                    Return dto
                End If
            ElseIf DateTime.TryParseExact(value, SqlDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                If convertToExcelValue Then
                    Return GetExcelValue(dt)
                Else
                    Return dt
                End If
            ElseIf TimeSpan.TryParseExact(value, SqlTimeSpanFormats, CultureInfo.InvariantCulture, ts) Then
                If convertToExcelValue Then
                    Return GetExcelValue(ts)
                Else
                    Return ts
                End If
            End If
        End If

        ' String, numeric and Guid types land here, so a quoted literal for them stays as its
        ' unquoted text.
        Return value
    End Function

    ''' <summary>
    ''' Matching is case-sensitive against a fixed list. "TrUe" gives False, and anything not
    ''' listed, "0" and "no" included, gives False, never an error.
    ''' </summary>
    Public Shared Function ParseSqlBoolean(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If
        Select Case value
            Case "1",
            "true", "TRUE", "True",
            "Y", "y", "YES", "yes", "Yes"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares two values that may come from different sources, such as a cell Double against a
    ''' database Int64 or a typed value against text. Doubles are compared with tolerance, and
    ''' serials are matched to dates. Any pairing without a rule gives False.
    ''' </summary>
    Friend Shared Function ExcelValueEquals(x As Object, y As Object, culture As CultureInfo) As Boolean
        ' Object.Equals handles identical values and two Nothings. After that, a single Nothing is
        ' never equal to anything.
        If Object.Equals(x, y) Then Return True
        If y Is Nothing Then Return False
        If x Is Nothing Then Return False

        Dim tx As Type = x.GetType
        Dim ty As Type = y.GetType
        ' Values of the same type that Equals rejected can only still match if they are
        ' floating-point values within tolerance.
        If tx Is ty Then
            Select Case tx.Name
                Case "Double", "Single"
                    Return DoubleValueEquals(CDbl(x), CDbl(y))
            End Select
            Return False
        End If
        ' The pair is swapped so that a String is always y. The cases below then only need a
        ' "String" branch on the y side.
        If tx.Name = "String" Then
            Dim z As Object = x : x = y : y = z
            Dim p As Type = tx : tx = ty : ty = p
        End If

        Select Case tx.Name
            Case "Double", "Single"
                Dim d As Double = CDbl(x)
                Select Case ty.Name
                    Case "Double", "Int32"
                        Return DoubleValueEquals(d, CDbl(y))
                    Case "DateTime"
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        Return Date.FromOADate(d) = CDate(y)
                    Case "String"
                        Dim s As String = CStr(y)
                        If String.IsNullOrEmpty(s) Then
                            Return False
                        End If
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        ' Long text is compared as a Decimal, because a Double would lose digits
                        ' beyond about 15.
                        If s.Length > 15 Then
                            Dim l As Decimal
                            If Decimal.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                                culture, l) Then
                                Return CDec(x) = l
                            End If
                        Else
                            Dim l As Double
                            If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                                culture, l) Then
                                Return DoubleValueEquals(d, l)
                            End If
                        End If
                        ' Text that is not numeric may still be a date. That is only possible when
                        ' d is a valid serial.
                        If d < 0 OrElse d > OADateMaxValue Then  'Date.FromOADate is < 0 or > 2,958,465
                            Return False
                        End If
                        ' A Single is never compared as a date serial, since it lacks the
                        ' precision for one.
                        If tx.Name = "Single" Then Return False
                        Dim dt As DateTime
                        ' Text without ':', '/', '.' or '-' cannot be a date, so the date parse is
                        ' skipped. For example, 2.5 compared with "abc" returns False here.
                        If s.IndexOfAny(DateTimeChars) < 0 Then
                            Return False
                        ElseIf ValueParser.TryParse(s, culture, dt) Then
                            Return Date.FromOADate(d) = dt
                        End If
                        Return False
                    Case "Int64"
                        Dim yd As Double = CDbl(y)
                        If Not DoubleValueEquals(d, yd) Then
                            Return False
                        ElseIf yd >= NegativeSaveLong AndAlso yd <= PositiveSaveLong Then
                            Return True
                        End If
                        'Value like 123450000000000
                        Dim s As String = CLng(y).ToString("E19")
                        If s.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                            Return False
                        End If
                        Return True
                    Case "UInt64"
                        Dim yd As Double = CDbl(y)
                        If Not DoubleValueEquals(d, yd) Then
                            Return False
                        ElseIf yd >= NegativeSaveLong AndAlso yd <= PositiveSaveLong Then
                            Return True
                        End If
                        'Value like 123450000000000
                        Dim s As String = CULng(y).ToString("E19")
                        If s.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                            Return False
                        End If
                        Return True
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        ' True matches 1 and False matches 0, within tolerance.
                        Return If(CBool(y), DoubleValueEquals(d, 1.0#), DoubleValueEquals(d, 0.0#))
                    Case "Single", "Byte", "SByte", "Int16", "UInt16", "UInt32"
                        Return DoubleValueEquals(d, CDbl(y))
                    Case "TimeSpan"
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        ' The TimeSpan is laid onto the base date, so 0.25 matches six hours.
                        Return OADate0.Add(DirectCast(y, TimeSpan)) = Date.FromOADate(d)
                    Case "DateTimeOffset"
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        ' The serial becomes a DateTimeOffset with the local offset, and the two
                        ' are compared as instants.
                        Return DirectCast(y, DateTimeOffset) = New DateTimeOffset(Date.FromOADate(d))
                End Select
                Return False
            ' A DateTime matches a serial through Date.FromOADate, or text parsed by ValueParser
            ' with the given culture.
            Case "DateTime"
                Dim dx As DateTime = CDate(x)
                Select Case ty.Name
                    Case "Double"
                        Dim d As Double = CDbl(y)
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        Return dx = Date.FromOADate(d)
                    Case "String"
                        Dim t As DateTime
                        If Not ValueParser.TryParse(CStr(y), culture, t) Then
                            Return False
                        End If
                        Return dx = t
                    Case "DateTime"
                        Return dx = CDate(y)
                End Select
                Return False
            ' Small signed integers compare exactly with other integers, within tolerance with
            ' floating-point values, and by parsing with text.
            Case "Int32", "Byte", "SByte", "Int16"
                Dim i As Integer = CInt(x)
                Select Case ty.Name
                    Case "Int32", "Byte", "SByte", "Int16"
                        Return i = CInt(y)
                    Case "Int64"
                        Return i = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return i = CULng(y)
                    Case "Double", "Single"
                        Return DoubleValueEquals(CDbl(x), CDbl(y))
                    Case "String"
                        Dim s As String = CStr(y)
                        If String.IsNullOrEmpty(s) Then
                            Return False
                        End If
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim n As Integer
                        ' With AllowDecimalPoint, "5.0" parses to 5, but "5.5" fails and gives
                        ' False.
                        If Integer.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                            culture, n) Then
                            Return i = n
                        End If
                        Return False
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), i = 1, i = 0)
                End Select
                Return False
            Case "Int64"
                Dim l As Long = CLng(x)
                Select Case ty.Name
                    Case "Double", "Single"
                        ' This mirrors the Double-versus-Int64 rule: within tolerance, and for
                        ' more than 15 digits the E19 form must end in five zeros.
                        If Not DoubleValueEquals(CDbl(x), CDbl(y)) Then
                            Return False
                        ElseIf l >= NegativeSaveLong AndAlso l <= PositiveSaveLong Then
                            Return True
                        End If
                        'Value like 123450000000000
                        Dim s As String = l.ToString("E19")
                        If s.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                            Return False
                        End If
                        Return True
                    Case "String"
                        Dim s As String = CStr(y)
                        If String.IsNullOrEmpty(s) Then
                            Return False
                        End If
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim n As Long
                        If Long.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                            culture, n) Then
                            Return l = n
                        End If
                        Return False
                    Case "Int32", "Int64", "Byte", "SByte", "Int16"
                        Return l = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return l = CULng(y)
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), l = 1, l = 0)
                End Select
                Return False
            Case "UInt64", "UInt32", "UInt16"
                Dim ul As ULong = CULng(x)
                Select Case ty.Name
                    Case "Double", "Single"
                        ' The same five-zero rule as above, applied to unsigned values.
                        If Not DoubleValueEquals(CDbl(x), CDbl(y)) Then
                            Return False
                        ElseIf ul >= NegativeSaveLong AndAlso ul <= PositiveSaveLong Then
                            Return True
                        End If
                        'Value like 123450000000000
                        Dim s As String = ul.ToString("E19")
                        If s.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
                            Return False
                        End If
                        Return True
                    Case "String"
                        Dim s As String = CStr(y)
                        If String.IsNullOrEmpty(s) Then
                            Return False
                        End If
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim u As ULong
                        If ULong.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                            culture, u) Then
                            Return ul = u
                        End If
                        Return False
                    Case "Int32", "Int64", "Byte", "SByte", "Int16"
                        Return ul = CLng(y)
                    Case "UInt64", "UInt32", "UInt16"
                        Return ul = CULng(y)
                    Case "Decimal"
                        Return CDec(x) = CDec(y)
                    Case "Boolean"
                        Return If(CBool(y), ul = 1, ul = 0)
                End Select
                Return False
            Case "Decimal"
                Dim dec As Decimal = CDec(x)
                Select Case ty.Name
                    ' A Decimal is compared exactly after converting the other number with CDec. A
                    ' Double is therefore rounded to 15 significant digits before the comparison.
                    Case "Double", "Single", "Int32", "Int64", "Byte", "SByte", "Int16", "UInt64", "UInt16", "UInt32"
                        Return dec = CDec(y)
                    Case "String"
                        Dim s As String = CStr(y)
                        If String.IsNullOrEmpty(s) Then
                            Return False
                        End If
                        If culture Is Nothing Then culture = CultureInfo.InvariantCulture
                        Dim l As Decimal
                        If Decimal.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                            culture, l) Then
                            Return dec = l
                        End If
                        Return False
                    Case "Decimal"
                        Return dec = CDec(y)
                    Case "Boolean"
                        If CBool(y) Then
                            Return dec = 1
                        Else
                            Return dec = 0
                        End If
                End Select
                Return False

            Case "Boolean"
                Dim b As Boolean = CBool(x)
                Select Case ty.Name
                    Case "Double", "Single"
                        ' Boolean against a number is true only for 1 or 0. Against text it
                        ' accepts "1" or "0" and, ignoring case, "True" or "False". "Yes" and "No"
                        ' never match.
                        Return If(b, DoubleValueEquals(CDbl(y), 1.0#), DoubleValueEquals(CDbl(y), 0.0#))
                    Case "String"
                        Dim s As String = CStr(y)
                        If b Then
                            Return s = "1" OrElse String.Equals(s, "True", StringComparison.OrdinalIgnoreCase)
                        Else
                            Return s = "0" OrElse String.Equals(s, "False", StringComparison.OrdinalIgnoreCase)
                        End If
                    Case "Int32", "Byte", "SByte", "Int16"
                        Return If(b, CInt(y) = 1, CInt(y) = 0)
                    Case "Int64"
                        Return If(b, CLng(y) = 1, CLng(y) = 0)
                    Case "UInt64", "UInt16", "UInt32"
                        Return If(b, CULng(y) = 1, CULng(y) = 0)
                    Case "Decimal"
                        Return If(b, CDec(y) = 1, CDec(y) = 0)
                    Case "Boolean"
                        Return b = CBool(y)
                End Select
                Return False
            Case "TimeSpan"
                Dim st As TimeSpan = DirectCast(x, TimeSpan)
                Select Case ty.Name
                    Case "Double"
                        Dim d As Double = CDbl(y)
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        ' As in the reverse case, the serial is matched against the span laid onto
                        ' the base date.
                        Return OADate0.Add(st) = Date.FromOADate(d)
                    Case "DateTime"
                        Dim dt As DateTime = CDate(y)
                        ' Both the year-1 form and the base-date form match. These are the two
                        ' ways a bare time can appear as a DateTime.
                        Return Date.MinValue.Add(st) = dt OrElse OADate0.Add(st) = dt
                    Case "String"
                        Dim t As TimeSpan
                        If ValueParser.TryParse(CStr(y), culture, t) Then
                            Return st = t
                        End If
                        Return False
                End Select
                Return False
            Case "DateTimeOffset"
                Dim so As DateTimeOffset = DirectCast(x, DateTimeOffset)
                Select Case ty.Name
                    Case "Double"
                        Dim d As Double = CDbl(y)
                        If d < 0 OrElse d > OADateMaxValue Then
                            Return False
                        End If
                        ' The serial and the DateTime are turned into DateTimeOffsets with the
                        ' local offset before comparing.
                        Return so = New DateTimeOffset(Date.FromOADate(d))
                    Case "DateTime"
                        Return so = New DateTimeOffset(CDate(y))
                    Case "String"
                        Dim t As DateTimeOffset
                        If ValueParser.TryParse(CStr(y), culture, t) Then
                            Return so = t
                        End If
                        Return False
                End Select
                Return False
            Case "Guid"
                Dim guid1 As Guid = DirectCast(x, Guid)
                Select Case ty.Name
                    Case "String"
                        Dim guid2 As Guid
                        ' Text is parsed into a Guid, so differences in casing or format do not
                        ' matter.
                        If ValueParser.TryParse(CStr(y), guid2) Then
                            Return guid1 = guid2
                        Else
                            Return False
                        End If
                    Case "Guid"
                        Return guid1 = CType(y, Guid)
                End Select
                Return False
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Two tests are applied. An absolute difference within ±1.4e-15 matches, so 0 equals 1e-16.
    ''' Otherwise the difference relative to dx must be within the same band, so 1e10 equals 1e10 +
    ''' 1e-6, since the relative difference is 1e-16. Once the absolute test fails, a zero on either
    ''' side means no match.
    ''' </summary>
    Friend Shared Function DoubleValueEquals(dx As Double, dy As Double) As Boolean
        If dx = dy Then
            Return True
        End If

        Dim d As Double = dx - dy
        If d > NegativeThreshold AndAlso d < PositiveThreshold Then
            Return True
        ElseIf dx = 0 OrElse dy = 0 Then
            Return False
        End If

        d /= dx
        Return (d > NegativeThreshold AndAlso d < PositiveThreshold)
    End Function

    ''' <summary>
    ''' Literal quotes keep the separators fixed whatever culture is passed in, and the formats are
    ''' always used with InvariantCulture.
    ''' </summary>
    Private Const ExcelDateTimeFormat As String = "yyyy'-'MM'-'dd' 'HH':'mm':'ss"
    Private Const ExcelDateTimeOffsetFormat As String = "yyyy-MM-dd HH:mm:ss zzz"
    Private Const ExcelDateTimeFormat3 As String = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fff"
    Private Const ExcelDateTimeFormat7 As String = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fffffff"
    Private Const ExcelDateTimeOffsetFormat7 As String = "yyyy-MM-dd HH:mm:ss.fffffff zzz"
    Private Const ExcelTimeSpanFormat As String = "G"
    ''' <summary>
    ''' The inclusive upper limit checked before every Date.FromOADate call in ExcelValueEquals.
    ''' </summary>
    Private Const OADateMaxValue As Double = 2958465.0
    Private Const PositiveThreshold As Double = 0.0000000000000014 '1.4 * 10 ^ -15
    Private Const NegativeThreshold As Double = -0.0000000000000014 '-1.4 * 10 ^ -15
    ''' <summary>
    ''' Fifteen digits, a range in which every Long is exactly representable as a Double.
    ''' </summary>
    Private Const PositiveSaveLong As Long = 999999999999999
    Private Const NegativeSaveLong As Long = -999999999999999
    ''' <summary>
    ''' The OLE Automation base date, whose serial is 0. Time-of-day values are laid onto it.
    ''' </summary>
    Private Const OADate0 As Date = #12/30/1899#

    ''' <summary>
    ''' A string must contain at least one of these characters before ExcelValueEquals tries to
    ''' parse it as a date.
    ''' </summary>
    Private Shared ReadOnly DateTimeChars As Char() = {":"c, "/"c, "."c, "-"c}
    ''' <summary>
    ''' These are tried in order by TryParseExact. FFFFFFF makes the fraction optional, so whole
    ''' seconds and up to seven fraction digits are both accepted.
    ''' </summary>
    Friend Shared ReadOnly SqlDateTimeOffsetFormats As String() = {"yyyy-MM-dd HH:mm:ss zzz",
                                                                   "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz",
                                                                   "yyyy-MM-dd'T'HH:mm:sszzz",
                                                                   "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz",
                                                                   "yyyyMMdd HH:mm:ss zzz",
                                                                   "yyyyMMdd HH:mm:ss.FFFFFFF zzz"}

    ''' <summary>
    ''' This list includes date-only forms, so a bare date is accepted for both DateTime and Date
    ''' columns.
    ''' </summary>
    Friend Shared ReadOnly SqlDateTimeFormats As String() = {"yyyy-MM-dd HH:mm:ss",
                                                             "yyyy-MM-dd HH:mm:ss.FFFFFFF",
                                                             "yyyy-MM-dd'T'HH:mm:ss",
                                                             "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF",
                                                             "yyyyMMdd HH:mm:ss",
                                                             "yyyyMMdd HH:mm:ss.FFFFFFF",
                                                             "yyyy-MM-dd",
                                                             "yyyyMMdd"}

    ''' <summary>
    ''' The day forms accept, for example, "1.02:03:04" as one day, two hours, three minutes and
    ''' four seconds.
    ''' </summary>
    Friend Shared ReadOnly SqlTimeSpanFormats As String() = {"h':'m':'s",
                                                             "h':'m':'s'.'FFFFFFF",
                                                             "d'.'h':'m':'s",
                                                             "d'.'h':'m':'s'.'FFFFFFF"}

End Class
End Namespace
