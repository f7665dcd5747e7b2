' Turns .NET values into JSON text. GetJson creates a Formatter for each call, which walks the
' value recursively. A table keyed on the exact runtime type picks a category for known types.
' Dictionaries become objects, other enumerables become arrays, leftover value types become quoted
' ToString text, and other classes are written through their public instance properties. Dates,
' times and numbers go through the shared Format methods, whose output carries its own quotes and
' is shaped so the parser's date, time and number tests recognize it.
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml

Namespace Helpers
    Friend NotInheritable Class JsonValueFormatter
        ''' <summary>
        ''' Each format wraps its output in literal double quotes, so the result is a whole JSON
        ''' string token. The 0, 3 and 7 suffixes give the number of fraction digits, and the Format
        ''' methods pick one from the value's ticks.
        ''' </summary>
        Friend Const DateFormat As String = "'""'yyyy'-'MM'-'dd'""'"
        Friend Const TimeFormat0 As String = "'""'hh':'mm':'ss'""'"
        Friend Const TimeFormat3 As String = "'""'hh':'mm':'ss'.'fff'""'"
        Friend Const TimeFormat7 As String = "'""'hh':'mm':'ss'.'fffffff'""'"
        Friend Const DateTimeFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'"
        Friend Const DateTimeFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'"
        Friend Const DateTimeFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'"
        ''' <summary>
        ''' The Z variants write the stored clock fields as they are, followed by a literal Z;
        ''' nothing here converts the value.
        ''' </summary>
        Friend Const DateTimeZFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z''""'"
        Friend Const DateTimeZFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z''""'"
        Friend Const DateTimeZFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z''""'"
        ''' <summary>
        ''' zzz writes the offset as sign, hours and minutes, such as +02:00, which the parser's
        ''' DateTimeOffset formats read back.
        ''' </summary>
        Friend Const DateTimeOffsetFormat0 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'"
        Friend Const DateTimeOffsetFormat3 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'"
        Friend Const DateTimeOffsetFormat7 As String = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'"
        ''' <summary>
        ''' These six characters get a backslash. Backslash and quote are kept after it, and the
        ''' four control characters are replaced by their letter; every other character passes
        ''' through as it is.
        ''' </summary>
        Friend Shared ReadOnly QuotedChars As Char() = {"\"c, """"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, ChrW(12)}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a quoted, escaped JSON string, or the bare token null for Nothing. The builder
        ''' starts as a copy of value and is walked from the last special character backwards.
        ''' Inserting a backslash at j moves only the text after j, so earlier indexes found in the
        ''' unchanged value still match the builder. Example: a"b gives j = 1, the builder becomes
        ''' a\"b, and the result is "a\"b".
        ''' </summary>
        Friend Shared Function JsonEncode(value As String) As String
            If value Is Nothing Then
                Return "null"
            End If

            Dim j As Integer = value.LastIndexOfAny(QuotedChars)
            If j < 0 Then
                ' Nothing to escape, so the text is only wrapped in quotes.
                Return """" + value + """"
            End If
            Dim sb As StringBuilder = New StringBuilder(value)
            Do While Not (j < 0)
                Select Case sb(j)
                    Case ControlChars.Cr
                        sb(j) = "r"c

                    Case ControlChars.Lf
                        sb(j) = "n"c
                    Case ControlChars.Tab
                        sb(j) = "t"c
                    Case ChrW(12)
                        sb(j) = "f"c
                End Select
                sb.Insert(j, "\"c)
                ' LastIndexOfAny with a start index of -1 would throw, so the loop stops once
                ' position 0 is handled.
                If j = 0 Then
                    Exit Do
                End If
                ' Searches the original string, not the builder, starting just before the
                ' character just handled.
                j = value.LastIndexOfAny(QuotedChars, j - 1)
            Loop

            sb.Insert(0, """"c)
            sb.Append(""""c)
            Return sb.ToString()
        End Function

        Friend Shared Function Format(value As Boolean) As Object
            Return If(value, "true", "false")
        End Function

        Friend Shared Function Format(value As Date) As Object
            ' A value exactly at midnight is written as a date only, and a time part of even one
            ' tick selects the date-time form. The parser reads a 10-character date back as a Date
            ' at midnight, so this round-trips.
            If value.Date = value Then
                Return value.ToString(DateFormat, CultureInfo.InvariantCulture)
            End If

            Return FormatDateTime(value)
        End Function

        ''' <summary>
        ''' Always writes both date and time, with 0, 3 or 7 fraction digits chosen by the smallest
        ''' unit the ticks need.
        ''' </summary>
        Friend Shared Function FormatDateTime(value As Date) As Object
            ' Ticks are 100 ns, so there are 10,000,000 per second and 10,000 per millisecond. The
            ' first test is true when there is a fraction of a second, and the second when that
            ' fraction is finer than a millisecond. Example: 5,000,000 extra ticks give .500,
            ' 1,234,567 give .1234567, and a whole second gives no fraction.
            Dim hasSeconds As Boolean = (value.Ticks Mod 10000000L) > 0
            Dim hasMicroseconds As Boolean = hasSeconds AndAlso (value.Ticks Mod 10000L) > 0
            If hasMicroseconds Then
                Return value.ToString(DateTimeFormat7, CultureInfo.InvariantCulture)
            End If
            If hasSeconds Then
                Return value.ToString(DateTimeFormat3, CultureInfo.InvariantCulture)
            End If
            Return value.ToString(DateTimeFormat0, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Takes a Date, not a DateTimeOffset. Its clock fields are written as stored, with a
        ''' literal Z after them.
        ''' </summary>
        Friend Shared Function FormatDateTimeOffset(value As Date) As Object
            Dim hasSeconds As Boolean = (value.Ticks Mod 10000000L) > 0
            Dim hasMicroseconds As Boolean = hasSeconds AndAlso (value.Ticks Mod 10000L) > 0
            If hasMicroseconds Then
                Return value.ToString(DateTimeZFormat7, CultureInfo.InvariantCulture)
            End If
            If hasSeconds Then
                Return value.ToString(DateTimeZFormat3, CultureInfo.InvariantCulture)
            End If
            Return value.ToString(DateTimeZFormat0, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Writes the clock time of the offset value plus its offset. The fraction test runs on
        ''' those same clock ticks.
        ''' </summary>
        Friend Shared Function Format(value As DateTimeOffset) As Object
            Dim hasSeconds As Boolean = (value.Ticks Mod 10000000L) > 0
            Dim hasMicroseconds As Boolean = hasSeconds AndAlso (value.Ticks Mod 10000L) > 0
            If hasMicroseconds Then
                Return value.ToString(DateTimeOffsetFormat7, CultureInfo.InvariantCulture)
            End If
            If hasSeconds Then
                Return value.ToString(DateTimeOffsetFormat3, CultureInfo.InvariantCulture)
            End If
            Return value.ToString(DateTimeOffsetFormat0, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Format(value As TimeSpan) As Object
            ' A negative span, or one of a day or more, cannot fit hh:mm:ss, whose hours stop at
            ' 23, so it is written as an XML duration. Example: 26 hours has Days = 1 and goes to
            ' FormatDuration.
            If value < TimeSpan.Zero OrElse value.Days > 0 Then
                Return FormatDuration(value)
            End If

            Dim hasSeconds As Boolean = (value.Ticks Mod 10000000L) > 0
            Dim hasMicroseconds As Boolean = hasSeconds AndAlso (value.Ticks Mod 10000L) > 0
            If hasMicroseconds Then
                Return value.ToString(TimeFormat7, CultureInfo.InvariantCulture)
            End If
            If hasSeconds Then
                Return value.ToString(TimeFormat3, CultureInfo.InvariantCulture)
            End If
            Return value.ToString(TimeFormat0, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FormatDuration(value As TimeSpan) As Object
            ' XmlConvert writes an ISO 8601 duration such as P1DT2H. The parser's time formats do
            ' not match that form, so it reads back as a string.
            Return """" & XmlConvert.ToString(value) & """"
        End Function

        ''' <summary>
        ''' Maps an exact runtime type to the category number that Formatter.Add switches on. The
        ''' categories are 1 string-like, 2 integer, 3 floating point or decimal, 4 to 7 the
        ''' matching Format overload, 8 string-keyed dictionary, 9 object list and 10 quoted
        ''' ToString text. Lookup uses value.GetType(), so subclasses and other generic
        ''' instantiations miss the table and reach the interface checks in Add.
        ''' </summary>
        Private Shared ReadOnly GenericTypes As Dictionary(Of Type, Integer) = New Dictionary(Of Type, Integer) From {
             {GetType(String), 1},
             {GetType(Char), 1},
             {GetType(Integer), 2},
             {GetType(Long), 2},
             {GetType(Short), 2},
             {GetType(UInteger), 2},
             {GetType(ULong), 2},
             {GetType(UShort), 2},
             {GetType(Byte), 2},
             {GetType(SByte), 2},
             {GetType(Double), 3},
             {GetType(Decimal), 3},
             {GetType(Single), 3},
             {GetType(Date), 4},
             {GetType(DateTimeOffset), 5},
             {GetType(TimeSpan), 6},
             {GetType(Boolean), 7},
             {GetType(Dictionary(Of String, Object)), 8},
             {GetType(IDictionary(Of String, Object)), 8},
             {GetType(List(Of Object)), 9},
             {GetType(IList(Of Object)), 9},
             {GetType(PhysicalAddress), 10},
             {GetType(IPAddress), 10},
             {GetType(Guid), 10}
        }

        Friend Shared Function Format(value As Guid) As Object
            ' Uses the default hyphenated form. That form has dashes but no colon and is not 10
            ' characters long, so the parser reads it back as a string.
            Return """" & value.ToString() & """"
        End Function

        ''' <summary>
        ''' Each call builds its own Formatter, so no builder or setting is shared between calls.
        ''' </summary>
        Friend Shared Function GetJson(value As Object, ignoreNulls As Boolean) As String
            Dim formatter = New Formatter(value, ignoreNulls)
            Return formatter.Result
        End Function

        ''' <summary>
        ''' Does all its work in the constructor, and Result is fixed once built.
        ''' </summary>
        Private Class Formatter
            Private ReadOnly IgnoreNulls As Boolean
            Friend ReadOnly Result As String
            Private ReadOnly Sb As StringBuilder

            Public Sub New(value As Object, ignoreNullValues As Boolean)
                Me.IgnoreNulls = ignoreNullValues
                ' A null root becomes the token null without allocating a builder.
                If value Is Nothing Then
                    Me.Result = "null"
                    Return
                End If

                Sb = New StringBuilder()
                Add(value)
                Me.Result = Sb.ToString()
            End Sub

            ''' <summary>
            ''' Central dispatch for any value. The typed overloads call back into it for nested
            ''' members, so the whole graph is written depth first into the one builder.
            ''' </summary>
            Private Sub Add(value As Object)
                If value Is Nothing Then
                    Sb.Append("null")
                    Return
                End If

                Dim vt As Type = value.GetType()
                Dim generic As Integer
                If GenericTypes.TryGetValue(vt, generic) Then
                    Select Case generic
                        Case 1
                            ' A Char becomes a one-character string, so it is escaped like any
                            ' other string.
                            Add(CStr(value))

                        Case 2
                            ' Append(Object) writes the value's ToString text unquoted.
                            Sb.Append(value)

                        Case 3
                            Dim s As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                            ' GetTypedValue reads text without a '.' as an integer kind, so whole
                            ' values get .0 appended to stay floating point. Example: 3.0 is
                            ' written as 3.0, not 3. In exponent form the .0 goes before the E.
                            ' NaN and the infinities have no JSON number form and are quoted.
                            Dim e As Integer = s.IndexOf("E"c)
                            If s.Length > 0 AndAlso Not Char.IsDigit(s(s.Length - 1)) Then
                                Sb.Append(""""c).Append(s).Append(""""c)
                            ElseIf s.IndexOf("."c) >= 0 Then
                                ' Text that already has a point, such as a Decimal 3.00 that keeps
                                ' its trailing zeros, is written unchanged.
                                Sb.Append(s)
                            ElseIf e < 0 Then
                                Sb.Append(s).Append(".0")
                            Else
                                ' Example: 1E+20 has e = 1, so 1, then .0, then E+20 give 1.0E+20.
                                Sb.Append(s, 0, e).Append(".0").Append(s, e, s.Length - e)
                            End If

                        Case 4
                            Sb.Append(Format(CType(value, Date)))

                        Case 5
                            Sb.Append(Format(CType(value, DateTimeOffset)))

                        Case 6
                            Sb.Append(Format(CType(value, TimeSpan)))

                        Case 7
                            Sb.Append(Format(CBool(value)))

                        Case 8
                            Add(CType(value, IDictionary(Of String, Object)))

                        Case 9
                            ' An IList(Of Object) resolves to the IEnumerable overload and is
                            ' written as an array.
                            Add(CType(value, IList(Of Object)))

                        Case Else
                            ' Category 10 values are written as their ToString text in quotes,
                            ' with no escaping.
                            Sb.Append(""""c)
                            Sb.Append(value)
                            Sb.Append(""""c)
                    End Select

                    Return
                End If

                ' The dictionary test must come before the enumerable test, because a dictionary
                ' is also enumerable and would otherwise be written as an array of entries.
                ' Strings never reach this point because the table catches them first, so they are
                ' not split into characters.
                Dim dict = TryCast(value, IDictionary)
                If dict IsNot Nothing Then
                    Add(dict)
                    Return
                End If

                Dim arr = TryCast(value, IEnumerable)
                If arr IsNot Nothing Then
                    Add(arr)
                    Return
                End If

                ' Value types not in the table, such as enums or other structures, are written as
                ' quoted ToString text; an enum gives its member name.
                If vt.IsPrimitive OrElse vt.IsValueType Then
                    Sb.Append(""""c)
                    Sb.Append(value)
                    Sb.Append(""""c)
                Else
                    ' Any other reference type is written through reflection.
                    Add(value, vt)
                End If
            End Sub

            ''' <summary>
            ''' Keys go through the string overload, so they are escaped and quoted. With
            ''' IgnoreNulls set, entries whose value is Nothing are left out entirely; otherwise
            ''' they are written as null.
            ''' </summary>
            Private Sub Add(obj As IDictionary(Of String, Object))
                Sb.Append("{"c)

                For Each kvp As KeyValuePair(Of String, Object) In obj
                    If kvp.Value Is Nothing AndAlso IgnoreNulls Then
                        Continue For
                    End If

                    Add(kvp.Key)
                    Sb.Append(":"c)
                    Add(kvp.Value)
                    Sb.Append(","c)
                Next

                ' Every written entry ends with a comma, so a trailing comma is swapped for the
                ' brace. If no entry was written, the last character is the opening brace and the
                ' closing one is appended. Example: {"a":1, becomes {"a":1}.
                If Sb(Sb.Length - 1) = ","c Then
                    Sb(Sb.Length - 1) = "}"c
                Else
                    Sb.Append("}"c)
                End If
            End Sub

            Private Sub Add(obj As IDictionary)
                Sb.Append("{"c)

                For Each k As Object In obj.Keys
                    Dim v = obj(k)
                    If v Is Nothing AndAlso IgnoreNulls Then
                        Continue For
                    End If

                    ' Keys go through the general Add, so key text follows the same type rules as
                    ' values. Key text that is not already quoted is wrapped in quotes.
                    Dim keyStart As Integer = Sb.Length
                    Add(k)
                    ' Example: an Integer key 42 is written as 42, and since its first character
                    ' is not a quote it becomes "42". A String or Date key already starts with a
                    ' quote and is left alone.
                    If Sb(keyStart) <> """"c Then
                        Sb.Insert(keyStart, """"c)
                        Sb.Append(""""c)
                    End If
                    Sb.Append(":"c)
                    Add(v)
                    Sb.Append(","c)
                Next

                If Sb(Sb.Length - 1) = ","c Then
                    Sb(Sb.Length - 1) = "}"c
                Else
                    Sb.Append("}"c)
                End If
            End Sub

            ''' <summary>
            ''' Every element is written, and Nothing becomes null, because IgnoreNulls applies only
            ''' to object and dictionary members. An empty sequence gives [].
            ''' </summary>
            Private Sub Add(arr As IEnumerable)
                Sb.Append("["c)
                For Each o As Object In arr
                    Add(o)
                    Sb.Append(","c)
                Next

                If Sb(Sb.Length - 1) = ","c Then
                    Sb(Sb.Length - 1) = "]"c
                Else
                    Sb.Append("]"c)
                End If
            End Sub

            ''' <summary>
            ''' Writes public instance properties as name and value pairs, in the order
            ''' GetProperties returns them. A type with no public instance properties is written as
            ''' null, not as an empty object.
            ''' </summary>
            Private Sub Add(obj As Object, t As Type)
                Dim props() As PropertyInfo = t.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                If props.Length > 0 Then
                    Sb.Append("{"c)
                    For Each prop As PropertyInfo In props
                        Dim value = prop.GetValue(obj)
                        If value Is Nothing AndAlso IgnoreNulls Then
                            Continue For
                        End If

                        Add(prop.Name)
                        Sb.Append(":"c)
                        Add(value)
                        Sb.Append(","c)
                    Next

                    If Sb(Sb.Length - 1) = ","c Then
                        Sb(Sb.Length - 1) = "}"c
                    Else
                        Sb.Append("}"c)
                    End If

                    Return
                End If
                Sb.Append("null")
            End Sub

            ''' <summary>
            ''' Uses the same backwards escaping as JsonEncode, done in place in the shared builder.
            ''' i is where the string's first character lands, so index j of value is at j + i in
            ''' the builder, and inserting there moves only characters already handled. Example:
            ''' with [ and the opening quote already written, i = 2, and a"b puts the backslash at
            ''' index 3.
            ''' </summary>
            Private Sub Add(value As String)
                If value Is Nothing Then
                    Sb.Append("null")
                    Return
                End If

                Dim j As Integer = value.LastIndexOfAny(JsonValueFormatter.QuotedChars)
                If j < 0 Then
                    Sb.Append(""""c)
                    Sb.Append(value)
                    Sb.Append(""""c)
                    Return
                End If

                Sb.Append(""""c)
                Dim i As Integer = Sb.Length
                Sb.Append(value)
                Do While Not (j < 0)
                    Select Case (Sb(j + i))
                        Case ControlChars.Cr
                            Sb(j + i) = "r"c

                        Case ControlChars.Lf
                            Sb(j + i) = "n"c
                        Case ControlChars.Tab
                            Sb(j + i) = "t"c
                        Case ChrW(12)
                            Sb(j + i) = "f"c
                    End Select
                    Sb.Insert(j + i, "\"c)
                    If j = 0 Then
                        Exit Do
                    End If
                    j = value.LastIndexOfAny(JsonValueFormatter.QuotedChars, j - 1)
                Loop

                Sb.Append(""""c)
            End Sub
        End Class
    End Class
End Namespace
