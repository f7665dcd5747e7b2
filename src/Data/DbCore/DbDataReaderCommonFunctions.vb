Imports System.Collections
Imports System.Globalization
Imports Galtario.Helpers

Namespace Data.DbCore

    ''' <summary>
    ''' Value converters that do not depend on a provider. The Function(value As Object) As Object
    ''' ones are column converters of DbDataReaderWrapper, which never passes Nothing or DBNull to
    ''' them; a value they cannot convert is returned unchanged.
    ''' </summary>
    Friend NotInheritable Class DbDataReaderCommonFunctions

        Private Sub New()
        End Sub

#Region "To String"

        Friend Shared Function ConvertToString(value As Object) As Object
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ConvertBitArrayToString(value As Object) As Object
            Dim bits = TryCast(value, BitArray)
            If bits Is Nothing Then Return value
            Return ToBitString(bits)
        End Function

        ''' <summary>
        ''' Bit 0 comes first, as PostgreSQL prints bit strings: B'1010' gives "1010".
        ''' </summary>
        Friend Shared Function ToBitString(value As BitArray) As String
            If value Is Nothing Then Return Nothing
            Dim chars(value.Length - 1) As Char
            For i As Integer = 0 To value.Length - 1
                chars(i) = If(value(i), "1"c, "0"c)
            Next
            Return New String(chars)
        End Function

        ''' <summary>
        ''' PostgreSQL bytea output form: "\x" and lower-case hex digits.
        ''' </summary>
        Friend Shared Function ConvertByteArrayToStringPostgreSql(value As Object) As Object
            Dim bytes = TryCast(value, Byte())
            If bytes Is Nothing Then Return value
            Return ConvertByteArrayToString(bytes, "\x")
        End Function

        ''' <summary>
        ''' SQL Server binary form: "0x" and upper-case hex digits. Values that are not bytes, such
        ''' as the objects of user-defined types, give their text.
        ''' </summary>
        Friend Shared Function ConvertByteArrayToStringSqlServer(value As Object) As Object
            Dim bytes = TryCast(value, Byte())
            If bytes Is Nothing Then Return ConvertToString(value)
            Return ConvertByteArrayToString(bytes, "0x")
        End Function

        ''' <summary>
        ''' The prefix followed by the hex digits, lower-case after the PostgreSQL prefix "\x" and
        ''' upper-case otherwise.
        ''' </summary>
        Friend Shared Function ConvertByteArrayToString(value As Byte(), binaryPrefix As String) As String
            If value Is Nothing Then Return Nothing
            Return binaryPrefix & ToHex(value, binaryPrefix = "\x")
        End Function

        ''' <summary>
        ''' The whole SQL literal for the prefix: "0x0A1B", "\x0a1b", "'\x0a1b'" for the prefix
        ''' "'\", and "X'0A1B'" for the prefix "X'" with the quote "'". A prefix of Nothing gives
        ''' the bare digits, which the caller puts into its own format.
        ''' </summary>
        Friend Shared Function ConvertByteArrayToHexString(value As Byte(), prefix As String, quote As String) As String
            If value Is Nothing Then Return Nothing
            If prefix = "'\" Then Return "'\x" & ToHex(value, True) & "'"
            Return prefix & ToHex(value, prefix = "\x") & quote
        End Function

        Private Shared Function ToHex(value As Byte(), lowerCase As Boolean) As String
            Dim hex As String = Convert.ToHexString(value)
            Return If(lowerCase, hex.ToLowerInvariant(), hex)
        End Function

#End Region

#Region "From String"

        Friend Shared Function ConvertStringToBoolean(value As Object) As Object
            Dim result As Boolean
            If ValueParser.TryParse(value, result) Then Return result
            ' PostgreSQL text form of booleans.
            Select Case TryCast(value, String)
                Case "t" : Return True
                Case "f" : Return False
            End Select
            Return value
        End Function

        Friend Shared Function ConvertStringToDecimal(value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
            Dim result As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        Friend Shared Function ConvertStringToGuid(value As Object) As Object
            Dim result As Guid
            If ValueParser.TryParse(value, result) Then Return result
            Return value
        End Function

        Friend Shared Function ConvertStringToInt(value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Dim result As Integer
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        Friend Shared Function ConvertStringToLong(value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            Dim result As Long
            If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        ''' <summary>
        ''' Reads hex digits, with or without a "0x" or "\x" prefix, as the inverse of the binary
        ''' string forms above.
        ''' </summary>
        Friend Shared Function ConvertStringToByteArray(value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return value
            Dim hex As String = s
            If hex.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse hex.StartsWith("\x", StringComparison.OrdinalIgnoreCase) Then hex = hex.Substring(2)
            Try
                Return Convert.FromHexString(hex)
            Catch ex As FormatException
                Return value
            End Try
        End Function

        ''' <summary>
        ''' Accepts hours above 23 and a sign, as MySQL TIME text such as "-838:59:59" has.
        ''' </summary>
        Friend Shared Function ConvertTimeStringToTimeSpan(value As Object) As Object
            Return ConvertToTimeSpan(value)
        End Function

        Friend Shared Function ConvertToDateTime(value As Object) As Object
            Dim result As Date
            If ValueParser.TryParse(value, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        Friend Shared Function ConvertToDateTimeOffset(value As Object) As Object
            Dim result As DateTimeOffset
            If ValueParser.TryParse(value, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        Friend Shared Function ConvertToTimeSpan(value As Object) As Object
            Dim result As TimeSpan
            If ValueParser.TryParse(value, CultureInfo.InvariantCulture, result) Then Return result
            Return value
        End Function

        ''' <summary>
        ''' Turns JSON text, as Snowflake VARIANT columns give it, into the value it holds: a quoted
        ''' string into its text, numbers and true/false into numbers and Booleans, null into
        ''' Nothing. Objects and arrays keep their JSON text.
        ''' </summary>
        Friend Shared Function ConvertToObject(value As Object) As Object
            Dim s = TryCast(value, String)
            If s Is Nothing Then Return value
            Dim text As String = s.Trim()
            If text.Length = 0 Then Return value
            Select Case text(0)
                Case "{"c, "["c
                    Return value
                Case """"c
                    If text.Length > 1 AndAlso text(text.Length - 1) = """"c Then Return JsonHelper.UnquoteValue(text.Substring(1, text.Length - 2))
                    Return value
                Case Else
                    Return JsonHelper.GetStandardJsonValue(text)
            End Select
        End Function

#End Region

#Region "Other types"

        Friend Shared Function ConvertBooleanToInt(value As Object) As Object
            Return If(CBool(value), 1, 0)
        End Function

        Friend Shared Function ConvertByteToBoolean(value As Object) As Object
            Return CByte(value) <> 0
        End Function

        ''' <summary>
        ''' 16 bytes in the order of Guid.ToByteArray, the order SQL Server keeps uniqueidentifier
        ''' values in (see ValueParser.ConvertBinaryStringToGuidString).
        ''' </summary>
        Friend Shared Function ConvertByteArrayToGuid(value As Object) As Object
            Dim bytes = TryCast(value, Byte())
            If bytes Is Nothing OrElse bytes.Length <> 16 Then Return value
            Return New Guid(bytes)
        End Function

        ''' <summary>
        ''' Reads the bytes as one big-endian unsigned number, as MySQL BIT values come:
        ''' {&amp;H01, &amp;H02} gives 258. Nothing gives 0.
        ''' </summary>
        Friend Shared Function ConvertByteArrayToULong(value As Object) As Object
            Dim bytes = TryCast(value, Byte())
            Dim result As ULong = 0
            If bytes IsNot Nothing Then
                For Each b In bytes
                    result = (result << 8) Or b
                Next
            End If
            Return result
        End Function

        Friend Shared Function ConvertToULong(value As Object) As Object
            Return CULng(value)
        End Function

        ''' <summary>
        ''' Widens through the shortest text of the Single, so 0.1F gives 0.1 and not
        ''' 0.100000001490116.
        ''' </summary>
        Friend Shared Function ConvertSingle(value As Object) As Object
            If TypeOf value IsNot Single Then Return CDbl(value)
            Return Double.Parse(CSng(value).ToString("R", CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A number of days, as OLE dates and Excel keep times: 0.25 gives 06:00:00 (see
        ''' ValueParser.TryParse for the Double rules).
        ''' </summary>
        Friend Shared Function ConvertDecimalToTimeSpan(value As Object) As Object
            Dim result As TimeSpan
            If ValueParser.TryParse(CDbl(value), result) Then Return result
            Return value
        End Function

        ''' <summary>
        ''' Gives the instant with the local offset. A UTC value is moved to local time first;
        ''' an unspecified one is taken as local already.
        ''' </summary>
        Friend Shared Function ConvertLocalDateTimeToDateTimeOffset(value As Object) As Object
            If TypeOf value IsNot Date Then Return value
            Dim dt As Date = CDate(value)
            If dt.Kind = DateTimeKind.Utc Then
                dt = dt.ToLocalTime()
            Else
                dt = Date.SpecifyKind(dt, DateTimeKind.Local)
            End If
            Return New DateTimeOffset(dt)
        End Function

#End Region

    End Class

End Namespace
