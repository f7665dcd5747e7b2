' Turns JSON token text back into typed values, matching the forms the formatter writes.
' GetTypedValue sorts quoted text by its inner dash and colon and tries date-time with offset,
' date-time, date or time before falling back to an unescaped string. Unquoted text is tried as
' Integer, Boolean, Long and ULong, or as Double or Decimal when it has a point. Through its ByRef
' argument it also returns the TryGet function that succeeded, whose GetValueFunction shape lets
' it convert further token text the same way. GetTypedStringValue applies the same date and time
' sorting to text that is already unquoted.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Helpers
    Friend NotInheritable Class JsonValueParser
        ''' <summary>
        ''' Hours, minutes and seconds, with an optional fraction of up to seven digits; F digits
        ''' may be absent, so .5 and .5000000 both match. TimeSpan hours here run 0 to 23, and no
        ''' sign is accepted.
        ''' </summary>
        Private Shared ReadOnly TimeStringParseFormats As String() = {
            "hh':'mm':'ss",
            "hh':'mm':'ss'.'FFFFFFF"
        }

        ''' <summary>
        ''' Date and time joined by T or a space, with an optional fraction; the literal Z is
        ''' accepted only in the T forms.
        ''' </summary>
        Private Shared ReadOnly StringDateTimeFormats As String() = {
            "yyyy-MM-dd'T'HH:mm:ss",
            "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF",
            "yyyy-MM-dd'T'HH:mm:ss'Z'",
            "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF'Z'",
            "yyyy-MM-dd HH:mm:ss",
            "yyyy-MM-dd HH:mm:ss.FFFFFFF"
        }

        ''' <summary>
        ''' The same date-time forms ending in an offset such as +02:00; the space-separated forms
        ''' take the offset with or without a space before it.
        ''' </summary>
        Private Shared ReadOnly StringDateTimeOffsetFormats As String() = {
            "yyyy-MM-dd'T'HH:mm:sszzz",
            "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz",
            "yyyy-MM-dd HH:mm:ss zzz",
            "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz",
            "yyyy-MM-dd HH:mm:sszzz",
            "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz"
        }

        ''' <summary>
        ''' Unix epoch, built without a kind, so the dates derived from it are Unspecified.
        ''' </summary>
        Private Shared ReadOnly EpochZero As Date = New Date(1970, 1, 1)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for null or empty text and for a lone quote.
        ''' </summary>
        Friend Shared Function GetTypedValue(s As String, ByRef converter As GetValueFunction) As Object
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If

            Dim value As Object = Nothing
            If s.Chars(0) = """"c Then
                If s.Length = 1 Then
                    Return Nothing
                End If

                ' Drops the first and last characters, taking the last one to be the closing
                ' quote.
                s = s.Substring(1, s.Length - 2)
                Dim hasDash As Integer = s.IndexOf("-"c)
                Dim hasColon As Integer = s.IndexOf(":"c)
                ' An index above 0 is required, so a leading minus does not count as a date dash.
                ' Example: "10:30:00" has only a colon and is tried as a time, while text with a
                ' date, time and offset has both and is tried as DateTimeOffset first.
                If (hasDash > 0) AndAlso (hasColon > 0) Then
                    If (TryGetDateTimeOffset(s, value)) Then
                        ' The converter handed back is the quoted variant, which strips the quotes
                        ' itself before parsing.
                        converter = AddressOf TryGetQuotedDateTimeOffset
                        Return value
                    End If

                    If (TryGetDateTime(s, value)) Then
                        converter = AddressOf TryGetQuotedDateTime
                        Return value
                    End If
                ElseIf hasDash > 0 Then
                    If (TryGetDate(s, value)) Then
                        converter = AddressOf TryGetQuotedDate
                        Return value
                    End If
                ElseIf hasColon > 0 Then
                    If (TryGetTime(s, value)) Then
                        converter = AddressOf TryGetQuotedTime
                        Return value
                    End If
                End If

                ' Quoted text that matches no date or time form is returned unescaped as a string.
                value = JsonHelper.UnquoteValue(s)
                converter = AddressOf TryGetQuotedString
                Return value
            End If

            ' Without a point the text is tried as the narrowest integer first. Example:
            ' 3000000000 exceeds Integer and becomes a Long, and values above Long.MaxValue become
            ' ULong. Boolean sits between them because true and false fail every number parse.
            If s.IndexOf("."c) < 0 Then
                If (TryGetInteger(s, value)) Then
                    converter = AddressOf TryGetInteger
                    Return value
                End If

                If (TryGetBoolean(s, value)) Then
                    converter = AddressOf TryGetBoolean
                    Return value
                End If

                If (TryGetLong(s, value)) Then
                    converter = AddressOf TryGetLong
                    Return value
                End If

                If (TryGetULong(s, value)) Then
                    converter = AddressOf TryGetULong
                    Return value
                End If
            Else
                If (TryGetDouble(s, value)) Then
                    converter = AddressOf TryGetDouble
                    Return value
                End If
            End If

            ' A token that matches nothing, such as null or 1E5 without a point, is returned as
            ' its own text, and converter is left unchanged. The formatter always writes a point
            ' before an exponent, so its own numbers do not end up here.
            Return s
        End Function

        ''' <summary>
        ''' For text with no quotes, this applies the same dash and colon sorting as the quoted
        ''' branch of GetTypedValue, using the unquoted converters and no number parsing. Anything
        ''' else is returned as it is, with TryGetString.
        ''' </summary>
        Friend Shared Function GetTypedStringValue(s As String, ByRef converter As GetValueFunction) As Object
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If

            Dim value As Object = Nothing
            Dim hasDash As Integer = s.IndexOf("-"c)
            Dim hasColon As Integer = s.IndexOf(":"c)
            If (hasDash > 0) AndAlso (hasColon > 0) Then
                If (TryGetDateTimeOffset(s, value)) Then
                    converter = AddressOf TryGetDateTimeOffset
                    Return value
                End If

                If (TryGetDateTime(s, value)) Then
                    converter = AddressOf TryGetDateTime
                    Return value
                End If
            ElseIf hasDash > 0 Then
                If (TryGetDate(s, value)) Then
                    converter = AddressOf TryGetDate
                    Return value
                End If
            ElseIf hasColon > 0 Then
                If (TryGetTime(s, value)) Then
                    converter = AddressOf TryGetTime
                    Return value
                End If
            End If

            converter = AddressOf TryGetString
            Return s
        End Function


        Friend Shared Function TryGetQuotedString(s As String, ByRef value As Object) As Boolean
            ' Drops the first and last characters without checking them, then unescapes; it always
            ' reports success.
            value = JsonHelper.UnquoteValue(s.Substring(1, s.Length - 2))
            Return True
        End Function

        Friend Shared Function TryGetString(s As String, ByRef value As Object) As Boolean
            value = s
            Return True
        End Function

        Friend Shared Function TryGetBoolean(s As String, ByRef value As Object) As Boolean
            ' Only the exact lowercase words match.
            Select Case s
                Case "true"
                    value = True
                    Return True
                Case "false"
                    value = False
                    Return True
            End Select
            Return False
        End Function

        Friend Shared Function TryGetDouble(s As String, ByRef value As Object) As Boolean
            Dim d As Double
            ' Short text goes to Double first. The limit counts every character, including sign,
            ' point and exponent, not only digits. Example: 3.14 is 4 characters and becomes a
            ' Double.
            If (s.Length < 16) OrElse ((s.Chars(0) = "-"c) AndAlso (s.Length < 17)) Then
                If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, d) Then
                    value = d
                    Return True
                End If
            End If

            ' Longer text such as 0.12345678901234567, which is 19 characters, becomes a Decimal,
            ' which keeps more digits than a Double.
            Dim m As Decimal
            ' Unlike the Double attempt, Float allows no group separators. Text outside Decimal's
            ' range gets a Double attempt.
            If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, m) Then
                value = m
                Return True
            End If

            ' Example: 1.2345678901234567E+300 is 23 characters and outside Decimal's range, so it
            ' ends here as a Double.
            If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, d) Then
                value = d
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetInteger(s As String, ByRef value As Object) As Boolean
            Dim i As Integer
            ' Only an optional leading sign is allowed: no spaces, group separators, point or
            ' exponent.
            If Integer.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, i) Then
                value = i
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetLong(s As String, ByRef value As Object) As Boolean
            Dim lInt As Long
            If Long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, lInt) Then
                value = lInt
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetULong(s As String, ByRef value As Object) As Boolean
            Dim lInt As ULong
            ' GetTypedValue calls this only after Long has failed, so from there it takes values
            ' above Long.MaxValue.
            If ULong.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, lInt) Then
                value = lInt
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetQuotedTime(s As String, ByRef value As Object) As Boolean
            ' The length checks count both quotes: 10 is the 8 characters of hh:mm:ss plus 2. The
            ' ones below are 10 + 2 for a date, 19 + 2 for a date and time, and 22 + 2, matching
            ' TryGetDateTimeOffset's own minimum. They only reject short text early, and
            ' TryParseExact still decides.
            If s.Length < 10 Then
                Return False
            End If
            Return TryGetTime(s.Substring(1, s.Length - 2), value)
        End Function

        Friend Shared Function TryGetQuotedDate(s As String, ByRef value As Object) As Boolean
            If s.Length < 12 Then
                Return False
            End If
            Return TryGetDate(s.Substring(1, s.Length - 2), value)
        End Function

        Friend Shared Function TryGetQuotedDateTime(s As String, ByRef value As Object) As Boolean
            If s.Length < 21 Then
                Return False
            End If
            Return TryGetDateTime(s.Substring(1, s.Length - 2), value)
        End Function

        Friend Shared Function TryGetQuotedDateTimeOffset(s As String, ByRef value As Object) As Boolean
            If s.Length < 24 Then
                Return False
            End If
            Return TryGetDateTimeOffset(s.Substring(1, s.Length - 2), value)
        End Function

        Friend Shared Function TryGetTime(s As String, ByRef value As Object) As Boolean
            Dim ts As TimeSpan
            If TimeSpan.TryParseExact(s, TimeStringParseFormats, CultureInfo.InvariantCulture, ts) Then
                value = ts
                Return True
            End If
            Return False
        End Function

        Friend Shared Function TryGetDate(s As String, ByRef value As Object) As Boolean
            Dim dt As Date
            ' Takes exactly 10 characters in the formatter's DateFormat layout without its quotes;
            ' the result is a Date at midnight.
            If s.Length = 10 AndAlso Date.TryParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                value = dt
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetDateTime(s As String, ByRef value As Object) As Boolean
            Dim dt As Date

            ' 19 characters is the shortest accepted form: yyyy-MM-dd, a separator, then HH:mm:ss.
            If (s.Length > 18) AndAlso Date.TryParseExact(s, StringDateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                value = dt
                Return True
            End If

            Return False
        End Function

        Friend Shared Function TryGetDateTimeOffset(s As String, ByRef value As Object) As Boolean
            Dim dto As DateTimeOffset
            ' Requires at least 22 characters before trying the offset formats.
            If s.Length > 21 AndAlso DateTimeOffset.TryParseExact(s, StringDateTimeOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dto) Then
                value = dto
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Treats a Long, an Integer or integer text as seconds since the epoch. Example: 86400
        ''' gives midnight one day after the epoch. Any other value, or text that does not parse, is
        ''' returned unchanged, and AddSeconds throws if the result falls outside the Date range.
        ''' </summary>
        Friend Shared Function GetDateFromUnixTimestamp(value As Object) As Object
            If TypeOf value Is Long Then
                Return EpochZero.AddSeconds(CLng(value))
            End If

            If TypeOf value Is Integer Then
                Return EpochZero.AddSeconds(CInt(value))
            End If

            If TypeOf value Is String Then
                Dim seconds As Long
                ' NumberStyles.Integer allows surrounding spaces and a sign, so " -60 " gives one
                ' minute before the epoch.
                If Long.TryParse(CStr(value), NumberStyles.[Integer], CultureInfo.InvariantCulture, seconds) Then
                    Return EpochZero.AddSeconds(seconds)
                End If
            End If

            Return value
        End Function

        ''' <summary>
        ''' The shape shared by the TryGet functions: it takes token text, sets value and returns
        ''' whether the text parsed.
        ''' </summary>
        Friend Delegate Function GetValueFunction(json As String, ByRef value As Object) As Boolean
    End Class
End Namespace
