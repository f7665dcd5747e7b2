Namespace Data.DbCore
  ''' <summary>
  ''' Adapts reader values for list output: numbers that fit a Double or the 15-digit integer range
  ''' stay numeric, dates and short spans become OLE Automation serials, and anything else is turned
  ''' into text led by QuotePrefix so it is kept verbatim as text.
  ''' </summary>
  Friend Class DbDataReaderListObjectFunctions : Inherits DbDataReaderAdaptiveFunctions

#Region "  Helpers  "

    ''' <summary>
    ''' When True, Boolean values come out as the Integer 1 or 0 instead of as a Boolean.
    ''' </summary>
    Friend Property BooleanAsBit As Boolean

    ''' <summary>
    ''' Prepended to every value this class chooses to return as quoted text; its length also counts
    ''' toward the 32767-character cap in GetStringValue.
    ''' </summary>
    Friend Property QuotePrefix As String = "'"

    Friend Property ValuesQuoted As Boolean = True

    ''' <summary>
    ''' Passed to ConvertByteArrayToString as the lead-in text for byte array values.
    ''' </summary>
    Friend Property BinaryPrefix As String = "0x"

#End Region ' Helpers

    ''' <summary>
    ''' Long and UInt64 values between these bounds (fifteen nines either side of zero) are returned
    ''' as numbers unchanged.
    ''' </summary>
    Private Const ExcelLongMinValue As Long = -999999999999999
    Private Const ExcelLongMaxValue As Long = 999999999999999
    Private Const ExcelTimeSpanFormat As String = "G"
    Private Const ExcelTimeSpanFormat7 As String = "hh':'mm':'ss'.'fffffff"
    Private Const ExcelDateTimeFormat7 As String = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fffffff"
    Private Const ExcelDateTimeOffsetFormat As String = "yyyy-MM-dd HH:mm:ss zzz"
    Private Const ExcelDateTimeOffsetFormat7 As String = "yyyy-MM-dd HH:mm:ss.fffffff zzz"

    ''' <summary>
    ''' Only read when UseFormatter is True; then its Culture, its seven-digit time and date formats
    ''' and its Format overloads replace the invariant formats below.
    ''' </summary>
    Friend Property Formatter As FormatSettings

    Friend Property UseFormatter As Boolean

    Friend Sub New()
    End Sub

    Friend Overrides Function GetValue(ByVal value As Single, ByVal context As IDbReaderColumnContext) As Object
      ' Going through Decimal keeps the Single's own short digits instead of its binary tail, so
      ' 0.1F does not become 0.100000001490116. NaN, infinities and values beyond the Decimal
      ' range are returned as a plain Double.
      Try
        Return Convert.ToDouble(CDec(value))
      Catch ex As OverflowException
        Return CDbl(value)
      End Try
    End Function

    ''' <summary>
    ''' Out of range, the value is written with "E19" (20 significant digits) and stays numeric only
    ''' when the mantissa ends in at least five zeros. For example, 10^15 gives
    ''' "1.0000000000000000000E+015" and is returned as a Long, while 1234567890123456789 gives
    ''' "1.2345678901234567890E+018" and is returned as "'1234567890123456789".
    ''' </summary>
    Friend Overrides Function GetValue(ByVal value As Long, ByVal context As IDbReaderColumnContext) As Object
      If value >= ExcelLongMinValue AndAlso value <= ExcelLongMaxValue Then
        Return value
      Else
        Dim li = value.ToString("E19")
        If li.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
          Return Me.QuotePrefix & value.ToString("G", Globalization.CultureInfo.InvariantCulture)
        Else
          Return value
        End If
      End If
    End Function

    ''' <summary>
    ''' A UInt64 is never negative, so in effect only the upper bound decides; the E19 trailing-zero
    ''' test then works as in the Long overload.
    ''' </summary>
    Friend Overrides Function GetValue(ByVal value As UInt64, ByVal context As IDbReaderColumnContext) As Object
      If value >= ExcelLongMinValue AndAlso value <= ExcelLongMaxValue Then
        Return value
      Else
        Dim li = value.ToString("E19")
        If li.IndexOf("00000E", StringComparison.Ordinal) < 0 Then
          Return Me.QuotePrefix & value.ToString("G", Globalization.CultureInfo.InvariantCulture)
        Else
          Return value
        End If
      End If
    End Function

    ''' <summary>
    ''' The value stays numeric only if it survives a round trip through Double. 0.1D comes back as
    ''' 0.1 and is returned as a Double, while 1.2345678901234567D loses digits in the round trip
    ''' and is returned as "'1.2345678901234567" using G29.
    ''' </summary>
    Friend Overrides Function GetValue(ByVal value As Decimal, ByVal context As IDbReaderColumnContext) As Object
      Dim lf = Convert.ToDouble(value)
      If CDec(lf) = value Then
        Return lf
      ElseIf Me.UseFormatter Then
        Return Me.QuotePrefix & value.ToString("G29", Me.Formatter.Culture)
      Else
        Return Me.QuotePrefix & value.ToString("G29", Globalization.CultureInfo.InvariantCulture)
      End If
    End Function

    Friend Overrides Function GetValue(ByVal value As TimeSpan, ByVal context As IDbReaderColumnContext) As Object
      Dim timeSpanHasMms As Boolean
      ' When the column has already been checked, its HasMicroseconds flag decides for every row;
      ' otherwise only this value's ticks below one millisecond are tested.
      If context.TimeSpanChecked Then
        timeSpanHasMms = context.HasMicroseconds
      Else
        timeSpanHasMms = value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
      End If
      ' A negative span or one over 365 days becomes text. Without the formatter, minus five
      ' minutes gives "'-0:00:05:00.0000000" from the invariant "G" format.
      If value < TimeSpan.Zero OrElse value.TotalDays > 365 Then
        If Me.UseFormatter Then
          Return Me.QuotePrefix & Me.Formatter.Format(value)
        Else
          Return Me.QuotePrefix & value.ToString("G", Globalization.CultureInfo.InvariantCulture)
        End If
      ElseIf timeSpanHasMms Then
        If Me.UseFormatter Then
          ' A positive span under one day is shown as a time of day by adding it to Date.MinValue;
          ' a zero span or one with whole days uses the span format.
          If value > TimeSpan.Zero AndAlso value.Days = 0 Then
            Return Me.QuotePrefix & (Date.MinValue.Add(value)).ToString(Me.Formatter.TimeFormat7, Me.Formatter.Culture)
          Else
            Return Me.QuotePrefix & value.ToString(Me.Formatter.TimeSpanFormat7, Me.Formatter.Culture)
          End If
        Else
          Return Me.QuotePrefix & value.ToString(ExcelTimeSpanFormat7, Globalization.CultureInfo.InvariantCulture)
        End If
      Else
        ' A whole-millisecond span within range is returned as the OLE Automation serial of a
        ' fixed base moment plus the span, so it stays numeric.
        Return (New Date(599_264_352_000_000_000L).Add(value)).ToOADate
      End If
    End Function

    Friend Overrides Function GetValue(ByVal value As Date, ByVal context As IDbReaderColumnContext) As Object
      Dim dateTimeHasMms As Boolean
      If context.DateTimeChecked Then
        dateTimeHasMms = context.HasMicroseconds
      Else
        dateTimeHasMms = value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
      End If
      If Not dateTimeHasMms Then
        ' A year-1 value with no sub-millisecond part is treated as a time of day: its offset from
        ' Date.MinValue goes through the same base moment as the TimeSpan overload.
        If value.Year = 1 Then
          Return (New Date(599_264_352_000_000_000L).Add(value.Subtract(Date.MinValue))).ToOADate
        ElseIf value >= DbDataReaderListObjectFunctions.OADate0 Then
          Return value.ToOADate
        End If
      End If
      If Me.UseFormatter Then
        Return Me.QuotePrefix & value.ToString(Me.Formatter.DateTimeFormat7, Me.Formatter.Culture)
      Else
        Return Me.QuotePrefix & value.ToString(ExcelDateTimeFormat7, Globalization.CultureInfo.InvariantCulture)
      End If
    End Function

    Friend Overrides Function GetValue(ByVal value As DateTimeOffset, ByVal context As IDbReaderColumnContext) As Object
      ' A year-1 offset value keeps only its clock time, which goes through the TimeSpan rules;
      ' its offset is dropped.
      If value.Year = 1 Then
        Return Me.GetValue(value.TimeOfDay, context)
      ElseIf Me.UseFormatter Then
        Return Me.Formatter.Format(value)
      Else
        ' Here any fraction of a second counts, not just sub-millisecond ticks. Unlike the other
        ' text results, these strings carry no QuotePrefix.
        Dim dateTimeOffsetHasMms As Boolean = (value.Ticks Mod TimeSpan.TicksPerSecond > 0)
        If dateTimeOffsetHasMms Then
          Return value.ToString(ExcelDateTimeOffsetFormat7, Globalization.CultureInfo.InvariantCulture)
        Else
          Return value.ToString(ExcelDateTimeOffsetFormat, Globalization.CultureInfo.InvariantCulture)
        End If
      End If
    End Function

    Friend Overrides Function GetValue(ByVal value As Byte(), ByVal context As IDbReaderColumnContext) As Object
      Return DbDataReaderCommonFunctions.ConvertByteArrayToString(value, Me.BinaryPrefix)
    End Function

    Friend Overrides Function GetValue(ByVal value As Guid, ByVal context As IDbReaderColumnContext) As Object
      Return value.ToString()
    End Function

    ''' <summary>
    ''' If(value, 1, 0) yields a boxed Integer, not a Byte or a Boolean.
    ''' </summary>
    Friend Overrides Function GetValue(ByVal value As Boolean, ByVal context As IDbReaderColumnContext) As Object
      If Me.BooleanAsBit Then
        Return If(value, 1, 0)
      Else
        Return value
      End If
    End Function

    ''' <summary>
    ''' A converted Date follows the Date overload's rules; any other result of the conversion is
    ''' passed back untouched.
    ''' </summary>
    Friend Overrides Function GetMySqlDateValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      value = DbDataReaderSpecificFunctions.ConvertMySqlDate(value)
      If TypeOf (value) Is Date Then
        Return Me.GetValue(CType(value, Date), context)
      Else
        Return value
      End If
    End Function

    Friend Overrides Function GetMySqlDateTimeValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      value = DbDataReaderSpecificFunctions.ConvertMySqlDateTime(value)
      If TypeOf (value) Is Date Then
        Return Me.GetValue(CType(value, Date), context)
      Else
        Return value
      End If
    End Function

    Friend Overrides Function GetPgSqlTimeStampTzValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      If TypeOf (value) Is DateTimeOffset Then
        Dim offsetValue As DateTimeOffset = CType(value, DateTimeOffset)
        ' Converting to the local zone first means the offset in the output is always the local
        ' one.
        offsetValue = TimeZoneInfo.ConvertTime(offsetValue, TimeZoneInfo.Local)
        Return Me.GetValue(offsetValue, context)
      Else
        Return value
      End If
    End Function

    Friend Overrides Function GetPgSqlTimeTzValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      Dim offsetValue As DateTimeOffset
      If TypeOf (value) Is DateTimeOffset Then
        offsetValue = CType(value, DateTimeOffset)
      ElseIf TypeOf (value) Is TimeSpan Then
        ' A bare TimeSpan is placed on today's date with the local offset, then the recursive call
        ' takes the DateTimeOffset branch.
        Dim spanValue = CType(value, TimeSpan)
        offsetValue = New DateTimeOffset(Date.Now.Date.Add(spanValue))
        Return Me.GetPgSqlTimeTzValue(offsetValue, context)
      Else
        Return value
      End If
      Dim dateTimeOffsetHasMms As Boolean
      ' When the column was checked, the column flags decide the precision; otherwise the ticks
      ' do. For example, 08:15:30.250 +02:00 has no sub-millisecond part but a sub-second one, so
      ' it gives "08:15:30.250 +02:00".
      If context.DateTimeChecked Then
        dateTimeOffsetHasMms = context.HasMicroseconds
      Else
        dateTimeOffsetHasMms = offsetValue.Ticks Mod TimeSpan.TicksPerMillisecond > 0
      End If
      Dim dateTimeOffsetHasMss As Boolean
      If context.DateTimeChecked Then
        dateTimeOffsetHasMss = context.HasMilliseconds
      Else
        dateTimeOffsetHasMss = dateTimeOffsetHasMms OrElse offsetValue.Ticks Mod TimeSpan.TicksPerSecond > 0
      End If
      Dim formatProvider As Globalization.CultureInfo = If(Me.UseFormatter, Me.Formatter.Culture, Globalization.CultureInfo.InvariantCulture)
      If dateTimeOffsetHasMms Then
        Return offsetValue.ToString("HH:mm:ss.fffffff zzz", formatProvider)
      ElseIf dateTimeOffsetHasMss Then
        Return offsetValue.ToString("HH:mm:ss.fff zzz", formatProvider)
      Else
        Return offsetValue.ToString("HH:mm:ss zzz", formatProvider)
      End If
    End Function

    Friend Overrides Function GetPgSqlIntervalValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      If TypeOf (value) Is TimeSpan Then
        Dim spanValue As TimeSpan = CType(value, TimeSpan)
        Dim timeSpanHasMms As Boolean
        If context.TimeSpanChecked Then
          timeSpanHasMms = context.HasMicroseconds
        Else
          timeSpanHasMms = spanValue.Ticks Mod TimeSpan.TicksPerMillisecond <> 0
        End If
        Dim timeSpanHasMss As Boolean
        If context.TimeSpanChecked Then
          timeSpanHasMss = context.HasMilliseconds
        Else
          timeSpanHasMss = timeSpanHasMms OrElse spanValue.Ticks Mod TimeSpan.TicksPerSecond <> 0
        End If
        Dim result As String
        ' Custom TimeSpan formats print parts as absolute values, so 1 day 2:03:04 gives "1
        ' 02:03:04" and minus 90 minutes first gives "0 01:30:00".
        If timeSpanHasMms Then
          result = spanValue.ToString("d' 'hh':'mm':'ss'.'fffffff", Globalization.CultureInfo.InvariantCulture)
        ElseIf timeSpanHasMss Then
          result = spanValue.ToString("d' 'hh':'mm':'ss'.'fff", Globalization.CultureInfo.InvariantCulture)
        Else
          result = spanValue.ToString("d' 'hh':'mm':'ss", Globalization.CultureInfo.InvariantCulture)
        End If
        ' The sign is added by hand for the reason above, along with QuotePrefix, so minus 90
        ' minutes becomes "'-0 01:30:00".
        If spanValue < TimeSpan.Zero Then
          result = Me.QuotePrefix & "-" & result
        End If
        Return result
      Else
        Return value
      End If
    End Function

    Friend Overrides Function GetValue(ByVal value As String, ByVal context As IDbReaderColumnContext) As Object
      ' The first call in a column does full parsing. Once a string is found to look like a number
      ' or date, the column's GetValue delegate is replaced by GetStringQuoted. Later rows then
      ' quote any candidate by its first or last character alone, without parsing.
      Dim deepCheck As Boolean = True
      value = DbDataReaderListObjectFunctions.GetStringValue(value, deepCheck, Me.QuotePrefix)
      If Not deepCheck Then
        ' Change for current column
        context.GetValue = New DbReaderValueFunction(AddressOf GetStringQuoted)
      End If
      Return value
    End Function

    ''' <summary>
    ''' The value is assumed to be a String; deepCheck False skips all parsing in GetStringValue.
    ''' </summary>
    Friend Function GetStringQuoted(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      Dim deepCheck As Boolean = False
      Return DbDataReaderListObjectFunctions.GetStringValue(CStr(value), deepCheck, Me.QuotePrefix)
    End Function

    Friend Shared Function GetStringValue(ByVal value As String, ByRef deepCheck As Boolean, ByVal quotePrefix As String) As String
      If value Is Nothing Then
        Return Nothing
      ElseIf value.Length = 0 Then
        Return value
      ElseIf value.Length >= 32767 Then
        If value(0) = "="c OrElse value(0) = "'"c OrElse value(0) = "@"c Then
          Return quotePrefix & value.Substring(0, 32767 - Len(quotePrefix))
        End If
        Return value.Substring(0, 32767)
      ElseIf value(0) = "="c OrElse value(0) = "'"c OrElse value(0) = "@"c Then
        Return quotePrefix & value
      End If
      ' A leading digit triggers an invariant number or date parse; "007" parses as 7 and becomes
      ' "'007", while "12 apples" fails both and goes on to the trailing-digit test.
      If "0123456789".IndexOf(value(0)) >= 0 Then
        If deepCheck = False Then Return quotePrefix & value
        Dim dbl As Double
        Dim dt As Date
        If Double.TryParse(value, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or
                                  Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowTrailingSign Or
                                  Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowThousands Or
                                  Globalization.NumberStyles.AllowExponent, Globalization.CultureInfo.InvariantCulture, dbl) OrElse
           Date.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
          deepCheck = False
          Return quotePrefix & value
        End If
      End If
      ' Strings of six or more characters that end in a digit are quoted if they parse as an
      ' invariant date. Shorter ones such as "abc 1" are returned as is.
      If value.Length >= 6 AndAlso "0123456789".IndexOf(value(value.Length - 1)) >= 0 Then
        If deepCheck = False Then Return quotePrefix & value
        Dim dt As Date
        If Date.TryParse(value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
          deepCheck = False
          Return quotePrefix & value
        End If
      End If
      ' Reaching here means the text was not recognised as formula-like, numeric or date-like, so
      ' it is returned unprefixed; deepCheck is left as it was passed in.
      Return value
    End Function

    ''' <summary>
    ''' Dictionary values are always dropped as Nothing, whatever their content.
    ''' </summary>
    Friend Overrides Function GetDictionaryValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      Return Nothing
    End Function

    ''' <summary>
    ''' List values are likewise always dropped as Nothing.
    ''' </summary>
    Friend Overrides Function GetListValue(ByVal value As Object, ByVal context As IDbReaderColumnContext) As Object
      Return Nothing
    End Function

    ''' <summary>
    ''' Lower bound for returning a Date as an OLE Automation serial in the Date overload.
    ''' </summary>
    Friend Const OADate0 As Date = #12/30/1899#

  End Class

  ''' <summary>
  ''' Shared helpers that read one column by ordinal and map DBNull to Nothing, zero or a given
  ''' default before converting the value.
  ''' </summary>
  Friend NotInheritable Class DataReaderHelper

    Private Sub New()
    End Sub ' Private to ensure the class cannot be instantiated.

    Friend Shared Function GetObject(ByVal reader As IDataReader, ByVal ordinal As Integer) As Object

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return reader.GetValue(ordinal)
      End If

    End Function

    Friend Shared Function GetString(ByVal reader As IDataReader, ByVal ordinal As Integer) As String

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        ' The value is converted with ToString and stripped of leading and trailing white space.
        Return reader.GetValue(ordinal).ToString.Trim()
      End If

    End Function

    Friend Shared Function GetInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer

      If reader.IsDBNull(ordinal) Then
        Return 0
      Else
        ' CType on an Object applies Visual Basic's runtime conversion, so a stored Short, Long,
        ' Decimal or numeric string is converted, and a value outside Integer range throws
        ' OverflowException.
        Return CType(reader.GetValue(ordinal), Integer)
      End If

    End Function

    Friend Shared Function GetNullableInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return CType(reader.GetValue(ordinal), Integer)
      End If

    End Function

    Friend Shared Function GetInt64(ByVal reader As IDataReader, ByVal ordinal As Integer) As Int64

      If reader.IsDBNull(ordinal) Then
        Return 0
      Else
        Return CType(reader.GetValue(ordinal), Int64)
      End If

    End Function

    Friend Shared Function GetNullableInt64(ByVal reader As IDataReader, ByVal ordinal As Integer) As Int64?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return CType(reader.GetValue(ordinal), Int64)
      End If

    End Function

    Friend Shared Function GetLong(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long

      If reader.IsDBNull(ordinal) Then
        Return 0
      Else
        Return CType(reader.GetValue(ordinal), Int64)
      End If

    End Function

    Friend Shared Function GetNullableLong(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return CType(reader.GetValue(ordinal), Int64)
      End If

    End Function

    Friend Shared Function GetNullableDouble(ByVal reader As IDataReader, ByVal ordinal As Integer) As Double?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return CType(reader.GetValue(ordinal), Double)
      End If

    End Function

    Friend Shared Function GetNullableDateTime(ByVal reader As IDataReader, ByVal ordinal As Integer) As Date?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        Return CType(reader.GetValue(ordinal), Date)
      End If

    End Function

    Friend Shared Function GetTimeSpan(ByVal reader As IDataReader, ByVal ordinal As Integer) As TimeSpan

      Dim value As TimeSpan? = DataReaderHelper.GetNullableTimeSpan(reader, ordinal)
      If value.HasValue Then
        Return value.Value
      Else
        ' Nothing for a TimeSpan is TimeSpan.Zero, so both DBNull and an unrecognised column type
        ' yield a zero span.
        Return Nothing
      End If

    End Function

    Friend Shared Function GetNullableTimeSpan(ByVal reader As IDataReader, ByVal ordinal As Integer) As TimeSpan?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      End If
      Dim value As Object = reader.GetValue(ordinal)
      If TypeOf (value) Is TimeSpan Then
        Return CType(value, TimeSpan)
      ElseIf TypeOf (value) Is Date Then
        Dim dt As Date = CType(value, Date)
        Return dt.TimeOfDay
      ElseIf TypeOf (value) Is Integer Then
        ' An Integer is read as seconds added to a fixed base date, and only the time of day is
        ' kept, so it wraps at 24 hours. For example, 90000 gives 01:00:00 and -60 gives 23:59:00.
        Dim secs As Integer = CType(value, Integer)
        Dim dt As Date = New Date(621_355_968_000_000_000L)
        dt = dt.AddSeconds(secs)
        Return dt.TimeOfDay
      End If
      ' Any other stored type yields Nothing rather than an exception.
      Return Nothing

    End Function

    Friend Shared Function GetNullableBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer) As Boolean?

      If reader.IsDBNull(ordinal) Then
        Return Nothing
      Else
        ' The False default is never used here, because DBNull has already been handled above.
        Return DataReaderHelper.GetBoolean(reader, ordinal, False)
      End If

    End Function

    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer) As Boolean
      ' Nothing for a Boolean is False, so DBNull reads as False.
      Return DataReaderHelper.GetBoolean(reader, ordinal, Nothing)
    End Function

    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer, ByVal defaultValue As Boolean) As Boolean

      If reader.IsDBNull(ordinal) Then
        Return defaultValue
      Else
        Dim value As Object = reader.GetValue(ordinal)
        If TypeOf (value) Is String Then
          ' Matching is case-insensitive but exact, so "yes" is True, while " yes" with a space or
          ' "T" is False.
          Select Case CType(value, String).ToUpperInvariant
            Case "TRUE", "YES", "Y", "1"
              Return True
            Case Else
          End Select
        ElseIf TypeOf (value) Is Boolean Then
          Return CType(value, Boolean)
        Else
          ' Other types count as True only when their text is "1", as for the Integer 1 or a Byte
          ' holding 1; everything else gives False.
          If value.ToString = "1" Then
            Return True
          End If
        End If
        Return False
      End If

    End Function

  End Class

End Namespace
