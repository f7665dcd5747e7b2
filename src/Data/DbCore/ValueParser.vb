' Converts loosely typed database values, given as objects or as strings, into TimeSpan, Date,
' DateTimeOffset, Guid, Long, Double or Decimal, and Boolean through overloaded TryParse functions
' that return False when no reading succeeds. Each Object overload checks the runtime type, copies
' values that already have the target type, and sends strings on to the matching String overload.
' Most String overloads try a chain of parses in turn: fixed invariant formats, then the caller's
' culture, then the invariant culture, then hand-made splitting. The time overloads call each
' other: a date string can fall back to TimeSpan parsing and a time string to Date parsing.
' Doubles are read as OLE Automation dates. No state is shared apart from the read-only format
' arrays and constants.
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE0270 ' Null check can be simplified
Imports System.Globalization

Namespace Data.DbCore

    Friend Class ValueParser

#Region "datetime"

        ''' <summary>
        ''' In these custom TimeSpan formats h, m, s and d take one or more digits, and the fraction
        ''' may follow either '.' or ','. The h field only accepts 0 to 23, so larger hour counts
        ''' are handled by hand further down.
        ''' </summary>
        Friend Shared ReadOnly TimeSpanFormats As String() =
           {"h':'m", "h':'m':'s", "h':'m':'s'.'FFFFFFF", "h':'m':'s','FFFFFFF",
            "d':'h':'m':'s", "d'.'h':'m':'s", "d':'h':'m':'s'.'FFFFFFF", "d':'h':'m':'s','FFFFFFF",
            "d'.'h':'m':'s'.'FFFFFFF", "d'.'h':'m':'s','FFFFFFF", "d' 'h':'m':'s'.'FFFFFFF"}

        ''' <summary>
        ''' These are a time of day with a trailing offset, with or without a space before it, such
        ''' as 10:20:30+02 or 10:20:30.5 +02:00.
        ''' </summary>
        Friend Shared ReadOnly TimeSpanOffsetFormats As String() = {"HH:mm:sszz", "HH:mm:ss.FFFFFFFzz",
                  "HH:mm:sszzz", "HH:mm:ss.FFFFFFFzzz",
                  "HH:mm:ss zzz", "HH:mm:ss.FFFFFFF zzz"}

        ''' <summary>
        ''' A Date strictly between OADate0 and OADate1 is read as a duration counted from OADate0,
        ''' so 1900-01-01 06:00 becomes 2 days 6 hours.
        ''' </summary>
        Friend Const OADate0 As Date = #12/30/1899#
        Friend Const OADate1 As Date = #12/31/1900#

        ''' <summary>
        ''' These are tried first with NoCurrentDateDefault, so the time-only formats give a date in
        ''' year 1 rather than today's date.
        ''' </summary>
        Friend Shared ReadOnly DateTimeFormats As String() =
           {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
            "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF",
            "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFFFFFF",
            "yyyy-MM-dd", "yyyyMMdd",
            "HH:mm:ss", "HH:mm:ss.FFFFFFF"}

        Friend Shared ReadOnly DateTimeOffsetFormats As String() =
           {"yyyy-MM-dd HH:mm:ss zzz", "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz",
            "yyyy-MM-dd'T'HH:mm:sszzz", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz",
            "yyyyMMdd HH:mm:ss zzz", "yyyyMMdd HH:mm:ss.FFFFFFF zzz"}

        ' It is not possible to distinguish between DATETIME and TIMESPAN values
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef ts As TimeSpan) As Boolean
            ' Date and Double inputs go to overloads that decide whether the value is a duration
            ' or a time of day. Any other type returns False.
            If value Is Nothing Then Return False
            If TypeOf (value) Is String Then Return TryParse(CStr(value), culture, ts)
            If TypeOf (value) Is Date Then Return TryParse(CDate(value), ts)
            If TypeOf (value) Is Double Then Return TryParse(CDbl(value), ts)
            If TypeOf (value) Is TimeSpan Then
                ts = CType(value, TimeSpan)
                Return True
            End If
            If TypeOf (value) Is TimeOnly Then
                ts = CType(value, TimeOnly).ToTimeSpan()
                Return True
            End If
            Return False
        End Function

        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef ts As TimeSpan) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            value = value.Trim()

            ' Only the unsigned text is parsed, and the sign is applied at the end. A negative
            ' value also skips the Date parse.
            Dim isNegative = (value(0) = "-"c)
            If isNegative OrElse value(0) = "+"c Then value = value.Substring(1)

            ' A colon at position 0, or no colon at all, skips both exact format lists.
            Dim index = value.IndexOf(":"c)
            If index > 0 Then
                If TimeSpan.TryParseExact(value, TimeSpanFormats, CultureInfo.InvariantCulture, ts) Then
                    If isNegative Then ts = ts.Negate()
                    Return True
                End If
                Dim dto As DateTimeOffset
                If DateTimeOffset.TryParseExact(value, TimeSpanOffsetFormats, CultureInfo.InvariantCulture, Nothing, dto) Then
                    ' The offset is converted to the machine's local zone before the time of day
                    ' is taken, so 10:00:00+02:00 becomes 08:00:00 on a UTC machine.
                    ts = dto.LocalDateTime.TimeOfDay
                    Return True
                End If
            End If

            ' a simple int or double should be interpreted as a datetime
            Dim d As Date
            ' A Date parse that succeeds is passed to the Date overload, which may turn a future
            ' date into a difference from today.
            If Not isNegative Then
                If culture IsNot Nothing AndAlso Date.TryParse(value, culture, DateTimeStyles.NoCurrentDateDefault, d) Then
                    Return TryParse(d, ts)
                End If
                If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then
                    Return TryParse(d, ts)
                End If
            End If

            ' This is the hand-made path for hours above 23 or a day prefix. For "25:30:00" the
            ' exact formats reject hour 25, hours = 25, ":30:00" becomes "0:30:00", and adding
            ' 90000 seconds gives 1.01:30:00.
            If index < 2 Then Return False ' at least 2 digits for hours before ":"
            Dim hours As Integer
            ' When the text before the colon is not an integer, it is read as days, a space, then
            ' a time. For "3 10:00:00" with no earlier match, i = 1, "10:00:00" parses, and 3 days
            ' are added. Negative values of this shape return False.
            If Not Integer.TryParse(value.Substring(0, index), NumberStyles.Integer, CultureInfo.InvariantCulture, hours) Then
                If isNegative Then Return False
                ' days and time are separated by a space
                Dim i = value.LastIndexOf(" "c, index)
                If i < 0 Then Return False
                If Not TimeSpan.TryParseExact(value.Substring(i + 1), TimeSpanFormats, CultureInfo.InvariantCulture, ts) Then Return False
                Dim days As Integer
                If Not Integer.TryParse(value.Substring(0, i), NumberStyles.Integer, CultureInfo.InvariantCulture, days) Then Return False
                ts = ts.Add(TimeSpan.FromDays(days))
            Else
                ' hours are supposed to be < 24
                If Not TimeSpan.TryParseExact("0" & value.Substring(index), TimeSpanFormats, CultureInfo.InvariantCulture, ts) Then Return False
                ts = ts.Add(TimeSpan.FromSeconds(hours * 3600))
            End If
            If isNegative Then ts = ts.Negate()
            Return True
        End Function

        ' datetime or double - the latter can only be interpreted as DATETIME with OADate()
        Public Shared Function TryParse(value As Date, ByRef ts As TimeSpan) As Boolean
            ' Year-1 values come from time-only parses and keep their day count. A date after
            ' today becomes the distance from today's midnight, so tomorrow 02:00 gives
            ' 1.02:00:00. Any other date keeps only its time of day.
            If value = Date.MinValue Then
                ts = value.TimeOfDay
            ElseIf value.Year = 1 Then
                ts = value.Subtract(Date.MinValue)
            ElseIf value > Date.Now.Date Then
                ts = value.Subtract(Date.Now.Date)
            ElseIf value > OADate0 AndAlso value < OADate1 Then
                ts = value.Subtract(OADate0)
            Else
                ts = value.TimeOfDay
            End If
            Return True
        End Function

        Public Shared Function TryParse(value As Double, ByRef ts As TimeSpan) As Boolean
            ' For example, 0.25 gives 06:00:00 and 1.5 gives 1.12:00:00. A value far enough in the
            ' future is measured from today's midnight instead.
            If value < 0 OrElse value > 2958465 Then Return False ' not in Range for OADate
            Dim d = Date.FromOADate(value)
            ' Unlike the Date overload, this test has no lower bound besides the range check, so
            ' 0.0 gives a zero TimeSpan.
            If d < OADate1 Then
                ts = d.Subtract(OADate0)
            ElseIf d > Date.Now.Date Then
                ts = d.Subtract(Date.Now.Date)
            Else
                ts = d.TimeOfDay
            End If
            Return True
        End Function

        ''' <summary>
        ''' The Select matches the simple type name, so MySqlDateTime is recognised without a
        ''' compile-time reference to its type. DateOnly becomes that day at midnight, and Double is
        ''' read as an OLE Automation date.
        ''' </summary>
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef dt As Date) As Boolean
            If value Is Nothing Then Return False
            Dim t = value.GetType()
            Select Case t.Name
                Case "String" : Return TryParse(CStr(value), culture, dt)
                Case "DateTime" : dt = CDate(value) : Return True
                Case "DateOnly" : dt = CType(value, DateOnly).ToDateTime(TimeOnly.MinValue) : Return True
                Case "Double"
                    Dim d1 = CDbl(value)
                    If d1 < 0 OrElse d1 > 2958465 Then Return False
                    dt = Date.FromOADate(d1)
                    Return True
                Case "MySqlDateTime" : Return DbDataReaderSpecificFunctions.TryParseMySqlDateTime(value, dt)
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Exact invariant formats win over culture parsing, so "2024-01-05" style text never
        ''' depends on the culture's day and month order.
        ''' </summary>
        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef dt As Date) As Boolean
            If String.IsNullOrEmpty(value) Then Return False

            ' try exact format
            If Date.TryParseExact(value, DateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
            ' try culture format
            If culture IsNot Nothing AndAlso Date.TryParse(value, culture, DateTimeStyles.NoCurrentDateDefault, dt) Then Return True
            ' try invariant format
            If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then Return True

            ' check for date and time separated by " "
            Dim index = value.IndexOf(":"c)
            ' Without a colon there is no time part to split off. This also ends the recursion,
            ' since the date part at 170 normally has no colon.
            If index < 0 Then Return False
            ' The split falls on the last space before the first colon. A time part above 23
            ' hours, such as "24:30:00", then rolls the date forward to the next day at 00:30.
            index = value.LastIndexOf(" "c, index)
            Dim ts As TimeSpan, d2 As Date
            If index < 0 Then
                If Not TryParse(value, culture, ts) Then Return False
                d2 = Date.MinValue
            Else
                If Not TryParse(value.Substring(index + 1), culture, ts) Then Return False
                If Not TryParse(value.Substring(0, index), culture, d2) Then Return False
            End If
            dt = d2.Add(ts)
            Return True
        End Function

        ''' <summary>
        ''' This accepts the two exact invariant forms, ISO text with 'T' at index 10, and the
        ''' "\/Date(ms)\/" form. RoundtripKind keeps the Kind shown by a trailing Z or offset.
        ''' </summary>
        Friend Shared Function TryParseJsonDate(value As String, ByRef dt As Date) As Boolean
            If value Is Nothing Then Return False
            If Date.TryParseExact(value, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, Nothing, dt) Then Return True
            If value.Length > 10 AndAlso value(10) = "T"c Then
                If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dt) Then Return True
            End If
            ' must start with "\/Date(" and end with ")\/"
            If value.EndsWith(")\/", StringComparison.Ordinal) AndAlso value.StartsWith("\/Date(", StringComparison.OrdinalIgnoreCase) Then
                Dim ms As Long
                ' Substring(7, Length - 10) strips the 7-character prefix and the 3-character
                ' suffix, so "\/Date(1000)\/" gives epoch plus 1 second. Any offset inside the
                ' parentheses makes the parse fail.
                If Not Long.TryParse(value.Substring(7, value.Length - 10), NumberStyles.Integer, CultureInfo.InvariantCulture, ms) Then Return False
                dt = New Date(621355968000000000L).AddMilliseconds(ms) ' January 1, 1970
                Return True
            End If
            Return False
        End Function

        '  DateTimeOffset - Some Db providers store DateTimeOffset values as STRING, others as DATETIME
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef dto As DateTimeOffset) As Boolean
            ' A Date becomes a DateTimeOffset through its constructor, so a Utc Kind gets a zero
            ' offset and other kinds get the local offset. A Double is first turned into a Date as
            ' an OLE Automation date.
            If value Is Nothing Then Return False
            If TypeOf (value) Is String Then Return TryParse(CStr(value), culture, dto)
            If TypeOf (value) Is Date Then Return TryParse(CDate(value), dto)
            If TypeOf (value) Is Double Then
                Dim d = CDbl(value)
                If d < 0 OrElse d > 2958465 Then Return False ' not in Range for OADate
                Return TryParse(Date.FromOADate(d), dto)
            End If
            If TypeOf (value) Is DateTimeOffset Then
                dto = CType(value, DateTimeOffset)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' The exact offset formats come first. Then the culture, including a retry after changing
        ''' the comma, then the invariant culture. Last of all comes a plain Date parse wrapped with
        ''' the local offset.
        ''' </summary>
        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef dto As DateTimeOffset) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            If DateTimeOffset.TryParseExact(value, DateTimeOffsetFormats, CultureInfo.InvariantCulture, Nothing, dto) Then Return True

            ' We might be left with some culture format
            If culture IsNot Nothing Then
                If DateTimeOffset.TryParse(value, culture, Nothing, dto) Then Return True
                ' MySql may use commas as separator for fractions of a second
                Dim index = value.IndexOf(":"c)
                If index > 0 Then
                    ' Only the first comma after the first colon is replaced, so "10:20:30,5
                    ' +02:00" is retried as "10:20:30.5 +02:00".
                    index = value.IndexOf(","c, index)
                    If index > 0 Then
                        Dim s = value.Substring(0, index) & "." & value.Substring(index + 1)
                        If DateTimeOffset.TryParse(s, culture, Nothing, dto) Then Return True
                    End If
                End If
            End If

            ' Hopefully an invariant format
            If DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture, Nothing, dto) Then Return True
            ' A Date might have been returned
            Dim d As Date
            If TryParse(value, culture, d) Then
                dto = New DateTimeOffset(d)
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function TryParse(value As Date, ByRef dto As DateTimeOffset) As Boolean
            dto = New DateTimeOffset(value)
            Return True
        End Function

#End Region

#Region "guid"
        ''' <summary>
        ''' Strings go through hex-literal conversion before Guid.TryParse. Guid values are returned
        ''' as they are, and any other type, byte arrays included, gives False.
        ''' </summary>
        Public Shared Function TryParse(value As Object, ByRef g As Guid) As Boolean
            If value Is Nothing Then Return False
            Dim s = TryCast(value, String)
            If s IsNot Nothing Then Return TryParse(s, g)
            If TypeOf (value) Is Guid Then
                g = CType(value, Guid)
                Return True
            End If
            Return False
        End Function

        Public Shared Function TryParse(value As String, ByRef g As Guid) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            value = ConvertBinaryStringToGuidString(value)
            Return Guid.TryParse(value, g)
        End Function

        ''' <summary>
        ''' A 16-byte hex literal such as 0x00112233445566778899AABBCCDDEEFF, 34 characters, or the
        ''' same digits wrapped in X'...', 35 characters, is rewritten as
        ''' 33221100-5544-7766-8899-AABBCCDDEEFF. The byte order of the first three groups is
        ''' reversed. Other text is returned unchanged, and Guid.TryParse checks the digits.
        ''' </summary>
        Friend Shared Function ConvertBinaryStringToGuidString(value As String) As String
            If String.IsNullOrEmpty(value) Then Return Nothing
            If (value.Length = 34 AndAlso value(0) = "0"c AndAlso value(1) = "x"c) OrElse
                    (value.Length = 35 AndAlso value(0) = "X"c AndAlso value(1) = "'"c AndAlso value(value.Length - 1) = "'"c) Then
                Return value.Substring(8, 2) & value.Substring(6, 2) & value.Substring(4, 2) & value.Substring(2, 2) & "-" &
                       value.Substring(12, 2) & value.Substring(10, 2) & "-" &
                       value.Substring(16, 2) & value.Substring(14, 2) & "-" &
                       value.Substring(18, 4) & "-" & value.Substring(22, 12)
            End If
            Return value
        End Function
#End Region

#Region "integers"

        ''' <summary>
        ''' Double, Single and Decimal are rounded with Math.Round's default to-even rule, so 2.5
        ''' gives 2 and 3.5 gives 4. Booleans map to 1 and 0.
        ''' </summary>
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef int As Long) As Boolean
            If value Is Nothing Then Return False
            Dim t = value.GetType()
            Select Case t.Name
                Case "Byte", "SByte", "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64"
                    int = CType(value, Long)
                    Return True
                Case "String" : Return TryParse(CStr(value), culture, int)
                Case "Double", "Single"
                    int = CLng(Math.Round(CDbl(value), 0))
                    Return True
                Case "Decimal"
                    int = Convert.ToInt64(Math.Round(CDec(value), 0))
                    Return True
                Case "Boolean"
                    int = If(CBool(value), 1, 0)
                    Return True
                Case "Byte[]"
                    ' The byte array's value is only accepted when it fits in a Long. Otherwise
                    ' the function falls through to False.
                    Dim u64 = CULng(DbDataReaderCommonFunctions.ConvertByteArrayToULong(TryCast(value, Byte())))
                    ' max value for Long
                    If u64 <= Int64.MaxValue Then int = CType(u64, Long) : Return True
            End Select
            Return False
        End Function

        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef int As Long) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            ' Only the culture pass allows thousands separators and exponents. With en-US, "1,234"
            ' gives 1234, while a null culture leaves only the invariant pass, which rejects it.
            If culture IsNot Nothing AndAlso Long.TryParse(value, NumberStyles.Integer Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, culture, int) Then Return True
            ' try invariant culture
            If Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, int) Then Return True
            Return False
        End Function

#End Region

#Region "doubles and decimals"

        ''' <summary>
        ''' In the Int64, UInt64 and Decimal branch both outputs are computed. The Double is kept
        ''' and dec cleared only if it converts back to the same Decimal. For example,
        ''' 9007199254740993 does not survive as a Double, so d is cleared and dec keeps it. Other
        ''' branches leave dec as the caller passed it.
        ''' </summary>
        Public Shared Function TryParse(value As Object, culture As CultureInfo, ByRef d As Double, ByRef dec As Decimal) As Boolean
            If value Is Nothing Then Return False
            Dim t = value.GetType()
            Select Case t.Name
                Case "Double", "Byte", "SByte", "Int16", "Int32", "UInt16", "UInt32"
                    d = CType(value, Double)
                    Return True
                Case "Single"
                    ' Going through Decimal gives Single 0.1 as 0.1, not the widened
                    ' 0.100000001490116.
                    d = Convert.ToDouble(CDec(value))
                    Return True
                Case "Int64", "UInt64", "Decimal"
                    dec = CDec(value)
                    d = CDbl(value)
                    If CType(d, Decimal) = dec Then dec = 0D Else d = 0.0#
                    Return True
                Case "String" : Return TryParse(CStr(value), culture, d, dec)
                Case "Boolean"
                    d = If(CBool(value), 1.0#, 0.0#)
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Strings shorter than 16 characters are parsed as Double with dec cleared. Longer ones go
        ''' through Decimal so that digits beyond Double precision are not lost.
        ''' </summary>
        Public Shared Function TryParse(value As String, culture As CultureInfo, ByRef d As Double, ByRef dec As Decimal) As Boolean
            If String.IsNullOrEmpty(value) Then Return False

            ' special case: DECIMAL with more than 15 digits
            If value.Length < 16 Then
                dec = 0D
                If culture IsNot Nothing AndAlso Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, culture, d) Then Return True
                If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return True
                ' allow percents, too
                If value.Length > 1 AndAlso value.EndsWith("%", StringComparison.Ordinal) Then
                    Dim v = value.Substring(0, value.Length - 1)
                    If culture IsNot Nothing Then
                        If Double.TryParse(v, NumberStyles.Number, culture, d) Then
                            d /= 100.0#
                            Return True
                        End If
                    End If
                    If Double.TryParse(v, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                        d /= 100.0#
                        Return True
                    End If
                End If
            Else
                ' The culture parse has no action of its own. Success in either Decimal parse
                ' reaches the same check that keeps exactly one of d or dec.
                If culture IsNot Nothing AndAlso Decimal.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, culture, dec) Then
                ElseIf Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, dec) Then
                Else
                    Return False
                End If
                d = Convert.ToDouble(dec)
                If CType(d, Decimal) = dec Then dec = 0D Else d = 0.0#
                Return True
            End If
            Return False
        End Function

#End Region

#Region "bool"

        ''' <summary>
        ''' Numbers only convert when they are exactly 1 or 0. Any other value leaves the Select and
        ''' returns False.
        ''' </summary>
        Public Shared Function TryParse(value As Object, ByRef [bool] As Boolean) As Boolean
            If value Is Nothing Then Return False
            Dim t = value.GetType()
            Select Case t.Name
                Case "Boolean" : [bool] = CBool(value) : Return True
                Case "String" : Return TryParse(CStr(value), [bool])
                Case "Byte", "SByte", "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64"
                    Dim i = CLng(value)
                    If i = 1 Then [bool] = True : Return True
                    If i = 0 Then [bool] = False : Return True
                Case "Double", "Single", "Decimal"
                    Dim d = CDbl(value)
                    If d = 1.0# Then [bool] = True : Return True
                    If d = 0.0# Then [bool] = False : Return True
            End Select
            Return False
        End Function

        Public Shared Function TryParse(value As String, ByRef [bool] As Boolean) As Boolean
            If String.IsNullOrEmpty(value) Then Return False

            ' The case-sensitive list is checked first. After that, YES, TRUE, NO and FALSE match
            ' in any casing, so "yES" is True. Single letters other than Y, y, N and n, such as
            ' "t", are rejected, and nothing is trimmed, so " 1" fails.
            Select Case value
                Case "1", "Y", "y", "Yes", "True" : [bool] = True : Return True
                Case "0", "N", "n", "No", "False" : [bool] = False : Return True
            End Select

            Select Case value.ToUpperInvariant()
                Case "YES", "TRUE" : [bool] = True : Return True
                Case "NO", "FALSE" : [bool] = False : Return True
            End Select
            Return False
        End Function

#End Region

    End Class

End Namespace
