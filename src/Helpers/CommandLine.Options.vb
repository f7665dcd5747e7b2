' Parses command-line tokens into the running object's own properties by reflection, and also
' accepts options from text lines and from dictionary/list data shaped like JSON. ParseCommandLine
' sorts the tokens after the first into options (starting with "/" or "-") and positional
' parameters, and keeps the raw option text. It sets an enum "Mode" property from the second
' parameter, then matches the collected options against each public property name and hands the
' text to SetOptionValue for conversion. SetTextOptions and SetJsonOptions reach the same
' conversion through SetSafeOptionValue, which stores names that have no matching property in
' UserOptions. HasOption, GetOptionValue, GetOptionValues and UnknownOptions read only the raw
' options, so they reflect ParseCommandLine's input and not options set from text or JSON.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Helpers
Partial Friend Class CommandLine

    ''' <summary>
    ''' Positional tokens in command-line order. Index 0 is the first token. Item, Count and the
    ''' shift methods work on this list.
    ''' </summary>
    Private ReadOnly _Parameters As New List(Of String)
    ''' <summary>
    ''' Option text with the leading "/" or "-" removed, kept verbatim (including any "=value") and
    ''' in order. Duplicates are kept, so repeated list options can be collected later.
    ''' </summary>
    Private ReadOnly _RawOptions As New List(Of String)
    ''' <summary>
    ''' Public property names registered by ParseCommandLine, compared case-insensitively.
    ''' UnknownOptions depends on it, so it is empty until ParseCommandLine has run.
    ''' </summary>
    Private ReadOnly KnownOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds values for names with no matching property (from SetSafeOptionValue) and enum option
    ''' text that failed to parse.
    ''' </summary>
    Friend ReadOnly Property UserOptions As New Dictionary(Of String, Object)

    Private Protected Sub ParseCommandLine(args As String())

        If args Is Nothing Then Exit Sub

        ' Keys are case-insensitive, and a later token with the same key overwrites an earlier
        ' one, so the last occurrence wins. A key given without "=" stores Nothing, which
        ' SetOptionValue turns into True for Boolean properties.
        Dim newOptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Skip the first token. This is the function name.
        For i = 0 To args.Length - 1
            Dim token = args(i)
            ' The token at index 0 is never read as an option, even if it starts with "/".
            ' Example: {"tool", "/x=1", "file"} gives Parameters {"tool", "file"}, RawOptions
            ' {"x=1"} and x→"1".
            If i > 0 AndAlso
               (token.StartsWith("/", StringComparison.Ordinal) OrElse
               token.StartsWith("-", StringComparison.Ordinal)) Then
                Dim beforeEqSign As String
                Dim afterEqSign As String
                Dim keyStr = token.Substring(1)
                ' A bare "/" or "-" is dropped entirely: it is neither a parameter nor an option.
                If Not String.IsNullOrEmpty(keyStr) Then
                    _RawOptions.Add(keyStr)

                    ' See of there is a "=" in the option.
                    Dim eqPos = keyStr.IndexOf("="c)
                    ' "/=abc" is kept in RawOptions but has no key, so it never reaches a
                    ' property.
                    If eqPos = 0 Then
                        Continue For
                    ElseIf eqPos < 0 Then
                        beforeEqSign = keyStr
                        ' Add this key to the options.
                        newOptions(keyStr) = Nothing
                    Else
                        beforeEqSign = keyStr.Substring(0, eqPos)
                        afterEqSign = keyStr.Substring(eqPos + 1)
                        ' Add this key and its value to the options.
                        newOptions(beforeEqSign) = keyStr.Substring(eqPos + 1)
                    End If
                End If
            Else
                ' Deal with a parameter.
                _Parameters.Add(token)
            End If
        Next i

        ' Try convert first token to enum
        Dim modeProp = Me.GetType.GetProperty("Mode", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        ' Parameter 1, the first positional token after the leading one, is taken as the mode name
        ' when the class has an enum Mode property.
        If _Parameters.Count >= 2 AndAlso modeProp IsNot Nothing AndAlso modeProp.PropertyType.IsEnum Then
            Try
                ' Punctuation is normalised before parsing, so "to-csv" becomes "tocsv" and "a+b"
                ' becomes "aplusb". The result is then matched case-insensitively against the enum
                ' names.
                Dim s = _Parameters(1).Replace(".", "").Replace("-", "").Replace("+", "plus")
                ' Spaces, commas and semicolons rule the text out, because Enum.Parse would accept
                ' a comma-separated list as a combination of names.
                If s.Length > 0 AndAlso s.IndexOfAny({" "c, ","c, ";"c}) < 0 Then
                    ' An unmatched name throws ArgumentException, which is swallowed, so Mode
                    ' keeps its previous value.
                    modeProp.SetValue(Me, System.Enum.Parse(modeProp.PropertyType, s, True))
                End If
            Catch ex As ArgumentException
            End Try
        End If

        For Each prop In Me.GetType.GetProperties
            ' Every public property name is registered as known, whether or not it was given on
            ' the command line.
            KnownOptions.Add(prop.Name)
            Dim textVal As String = Nothing
            ' The option name must equal the property name, ignoring case. Unlike GetProperty,
            ' there is no underscore-stripping retry here.
            If Not newOptions.TryGetValue(prop.Name, textVal) Then
                ' Option not given
            ElseIf prop.PropertyType Is GetType(IList(Of String)) Then
                ' List properties are filled from the raw options, so every "/name=value"
                ' occurrence is appended in order, not just the last one. The property's current
                ' list instance is what receives the values.
                GetOptionValues(prop.Name, CType(prop.GetValue(Me), IList(Of String)))
            Else
                ' Scalar properties get the last value given. A flag without "=" passes Nothing.
                SetOptionValue(prop, textVal)
            End If
        Next

    End Sub

    Friend Sub SetOptionValue(p As PropertyInfo, s As String)
        If p Is Nothing Then Exit Sub
        ' Properties without both a public getter and a public setter are skipped silently.
        If p.GetGetMethod Is Nothing OrElse p.GetSetMethod Is Nothing Then Exit Sub

        'See if it is a simple string.
        If p.PropertyType Is GetType(String) Then
            p.SetValue(Me, s)
            Exit Sub
        End If

        'See if it is a simple boolean
        If p.PropertyType Is GetType(Boolean) OrElse
           p.PropertyType Is GetType(Boolean?) Then
            ' Only "false" (any case) or "0" gives False. Anything else, including Nothing from a
            ' bare flag or text such as "no", gives True.
            If String.Equals(s, Boolean.FalseString, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(s, "0", StringComparison.Ordinal) Then
                p.SetValue(Me, False)
                Exit Sub
            End If
            p.SetValue(Me, True)
            Exit Sub
        End If

        'See if it is a simple integer.
        If p.PropertyType Is GetType(Integer) OrElse
           p.PropertyType Is GetType(Integer?) Then
            Dim i As Integer
            ' If parsing fails, control falls through the remaining type checks, none of which
            ' match Integer, so the property is left unchanged.
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                p.SetValue(Me, i)
                Exit Sub
            End If
        End If

        'See if it is a simple double.
        If p.PropertyType Is GetType(Double) Then
            Dim d As Double
            ' NumberStyles.Number with the invariant culture accepts thousands separators and a
            ' "." decimal point, so "1,234.5" becomes 1234.5.
            If Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                p.SetValue(Me, d)
                Exit Sub
            End If
        End If

        'See if it is a simple date.
        If p.PropertyType Is GetType(Date) Then
            Dim d As Date
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                p.SetValue(Me, d)
                Exit Sub
            End If
        End If

        ' Try convert to enum
        If p.PropertyType.BaseType Is GetType(System.Enum) Then
            Try
                p.SetValue(Me, System.Enum.Parse(p.PropertyType, s, True))
            Catch ex As ArgumentException
                UserOptions(p.Name) = s
            End Try
            Exit Sub
        End If

        ' STRING ARRAY

        If p.PropertyType Is GetType(IList(Of String)) Then
            ' Appends a single value, creating and assigning a new list first when the property
            ' holds Nothing.
            Dim list As IList(Of String) = CType(p.GetValue(Me), IList(Of String))
            If list Is Nothing Then
                list = New List(Of String)
                p.SetValue(Me, list)
            End If
            list.Add(s)
            Exit Sub
        End If

        'No simple types found.

    End Sub

    Private Function GetProperty(name As String) As PropertyInfo
        Dim tp = Me.GetType
        ' Looks up a public instance property ignoring case. If that fails and the name has an
        ' underscore after the first character, it retries with all underscores removed, so
        ' "output_file" finds OutputFile.
        Dim p = tp.GetProperty(name, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
        If p Is Nothing AndAlso name.IndexOf("_"c) > 0 Then p = tp.GetProperty(name.Replace("_", ""), BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
        Return p
    End Function

    Friend Sub SetOptionValue(name As String, value As Object)
        Dim p = GetProperty(name)
        ' Names with no matching property are ignored, because the PropertyInfo overload exits on
        ' Nothing.
        SetOptionValue(p, value)
    End Sub

    ''' <summary>
    ''' Like SetOptionValue(name, value), but a name that matches no property keeps its raw value in
    ''' UserOptions instead of being dropped.
    ''' </summary>
    Friend Sub SetSafeOptionValue(name As String, value As Object)
        Dim p = GetProperty(name)
        If p IsNot Nothing Then
            SetOptionValue(p, value)
        Else
            UserOptions(name) = value
        End If
    End Sub

    Friend Sub SetOptionValue(p As PropertyInfo, value As Object)
        If p Is Nothing Then Exit Sub
        ' Use correct SetString conwertion for string
        ' SetValue(Me, CObj(s)) can throw InnerException: 'Int32' cannot be used as a type for property 'xxx'.
        ' iF SetValue(Me, s)    can throw InnerException: Must be type 'Boolean' ... 'String'.
        Dim s = TryCast(value, String)
        ' Strings, and Nothing for Boolean properties, go through the string conversion so that
        ' text becomes a typed value. Other values are assigned as they are.
        If s IsNot Nothing OrElse (value Is Nothing AndAlso
           (p.PropertyType Is GetType(Boolean) OrElse p.PropertyType Is GetType(Boolean?))) Then
            SetOptionValue(p, s)
        Else
            Try
                p.SetValue(Me, value)
            Catch ex As ArgumentException
                ' A type mismatch is rethrown with a "/name=value" prefix so the message points at
                ' the offending option.
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, "/{0}={1} : {2}", p.Name, value, ex.Message), ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads one option per line. Blank lines and lines starting with "#" are skipped, and a
    ''' leading "/" is optional. Keys and values are trimmed. When names is given, it receives each
    ''' key in order.
    ''' </summary>
    Private Protected Sub SetTextOptions(text As String, names As IList(Of String))
        If String.IsNullOrEmpty(text) Then Exit Sub
        ' Splitting on both CR and LF and dropping empty entries handles CRLF, LF and CR line
        ' endings alike.
        Dim lines = text.Split({Convert.ToChar(13), Convert.ToChar(10)}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines
            If String.IsNullOrWhiteSpace(line) Then Continue For
            line = line.Trim
            If line(0) = "#"c Then Continue For
            If line(0) = "/"c Then line = line.Substring(1)
            Dim eqPos = line.IndexOf("="c)
            ' A line starting with "=" has no key and is skipped without being added to names.
            If eqPos = 0 Then
                Continue For
            End If

            Dim beforeEqSign As String
            Dim afterEqSign As String
            If eqPos < 0 Then
                beforeEqSign = line
                ' A bare name passes Nothing, which sets a Boolean property to True.
                afterEqSign = Nothing
            Else
                beforeEqSign = line.Substring(0, eqPos).Trim
                afterEqSign = line.Substring(eqPos + 1).Trim
            End If
            ' Add this key to the options. Add even null values
            If names IsNot Nothing Then names.Add(beforeEqSign)
            ' A comma after the first character splits the value only for list properties:
            ' "exts=a, b" appends "a" and "b". Otherwise the whole text, commas included, goes
            ' through SetSafeOptionValue.
            If afterEqSign IsNot Nothing AndAlso afterEqSign.IndexOf(","c) > 0 Then ' Detect Array
                Dim p = GetProperty(beforeEqSign)
                If p?.PropertyType Is GetType(IList(Of String)) Then
                    Dim list As IList(Of String) = CType(p.GetValue(Me), IList(Of String))
                    If list Is Nothing Then
                        list = New List(Of String)
                        p.SetValue(Me, list)
                    End If
                    For Each value In afterEqSign.Split(","c)
                        list.Add(value.Trim)
                    Next
                    Continue For
                End If
            End If
            SetSafeOptionValue(beforeEqSign, afterEqSign)
        Next
    End Sub


    Friend Sub SetJsonOptions(json As Object, names As IList(Of String))
        SetJsonOptions(Nothing, json, names)
    End Sub

    ''' <summary>
    ''' Nested dictionaries are flattened by recursion, and the outer key is discarded. For example,
    ''' {"a":{"b":1}} sets option b and never a.
    ''' </summary>
    Friend Sub SetJsonOptions(name As String, json As Object, names As IList(Of String))
        Dim hash = TryCast(json, IDictionary(Of String, Object))
        If hash IsNot Nothing Then
            For Each hk In hash
                SetJsonOptions(hk.Key, hk.Value, names)
            Next
            Exit Sub
        End If
        Dim list = TryCast(json, IList(Of Object))
        If list IsNot Nothing Then
            ' Lists are used only when they have a key, at least one element and a matching
            ' property. A list at the root is ignored.
            If name Is Nothing Then Exit Sub
            If list.Count = 0 Then Exit Sub
            Dim p = GetProperty(name)
            If p Is Nothing Then Exit Sub
            ' Add this key to the options. Add even null values
            If names IsNot Nothing Then names.Add(name)
            If p.PropertyType Is GetType(IList(Of String)) Then
                Dim localList As IList(Of String) = CType(p.GetValue(Me), IList(Of String))
                If localList Is Nothing Then
                    localList = New List(Of String)
                    p.SetValue(Me, localList)
                End If
                For Each value In list
                    ' Each element is stored as its ToString text. Nothing elements stay Nothing.
                    localList.Add(value?.ToString)
                Next
            Else
                ' A non-list property receives the last element's text through SetValue directly,
                ' without the typed conversion in SetOptionValue.
                p.SetValue(Me, list(list.Count - 1)?.ToString)
            End If
            Exit Sub
        End If
        If String.IsNullOrEmpty(name) Then Exit Sub
        ' Add even null values
        If names IsNot Nothing Then names.Add(name)
        ' Scalars are converted if they are strings and assigned directly otherwise. Keys with no
        ' matching property go to UserOptions.
        SetSafeOptionValue(name, json)
    End Sub

    ''' <summary>
    ''' Writes the positional parameters, then "name=value" for each public read/write, non-array
    ''' property. Getter exceptions are swallowed so one failing property does not stop the listing.
    ''' </summary>
    Friend Sub PrintParameters()
        For Each p In _Parameters
            Console.WriteLine(p)
        Next
        For Each g In Me.GetType.GetProperties
            If Not g.CanRead Then Continue For
            If g.PropertyType.IsArray Then Continue For
            If g.GetGetMethod Is Nothing OrElse g.GetSetMethod Is Nothing Then Continue For
            Try
                Dim val = g.GetValue(Me, Nothing)
                Console.WriteLine("{0}={1}", g.Name, val)
            Catch ex As Exception
            End Try

        Next
    End Sub

    Friend ReadOnly Property Count As Integer
        Get
            ' The count includes the leading token at index 0.
            Return _Parameters.Count
        End Get
    End Property

    Private Protected ReadOnly Property Parameters As IList(Of String)
        Get
            Return _Parameters
        End Get
    End Property

    Private Protected ReadOnly Property RawOptions As IList(Of String)
        Get
            Return _RawOptions
        End Get
    End Property

    ''' <summary>
    ''' Accepts "name" or "name=value" when name is a registered property. A text starting with "="
    ''' is never known, because the key would be empty.
    ''' </summary>
    Private Function IsKnownOption(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If KnownOptions.Contains(name) Then Return True
        If name.IndexOf("="c) <= 0 Then Return False
        Return KnownOptions.Contains(name.Substring(0, name.IndexOf("="c)))
    End Function

    Private Protected Function HasOption(name As Object) As Boolean
        If TypeOf name Is [Enum] Then
            ' An enum value is checked by its member name, so passing Mode member Foo tests for
            ' "/Foo".
            Return HasOption([Enum].GetName(name.GetType, name))
        Else
            Return HasOption(CStr(name))
        End If
    End Function

    Private Protected Function HasOption(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False

        For Each option1 In RawOptions
            If String.Equals(option1, name, StringComparison.OrdinalIgnoreCase) Then Return True
            ' Matching the key plus "=" keeps "out" from matching an option such as "output".
            If option1.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    Private Protected Function GetOptionValue(name As String, ByRef value As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        For Each option1 In RawOptions
            ' The first occurrence wins, unlike ParseCommandLine, where the last one does.
            ' "/name=" returns True with value Nothing. A bare "/name" returns False because it
            ' has no "=".
            If option1.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then
                If option1.Length = name.Length + 1 Then
                    value = Nothing
                Else
                    value = option1.Substring(name.Length + 1)
                End If
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Appends every "name=" occurrence in order. The result also counts items that were already in
    ''' the list.
    ''' </summary>
    Private Protected Function GetOptionValues(name As String, values As IList(Of String)) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        For Each option1 In RawOptions
            If option1.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then
                If option1.Length = name.Length + 1 Then
                    values.Add(Nothing)
                Else
                    values.Add(option1.Substring(name.Length + 1))
                End If
            End If
        Next
        Return values.Count > 0
    End Function

    ''' <summary>
    ''' A new list is built on each call, holding the raw options whose key is not a registered
    ''' property name.
    ''' </summary>
    Friend ReadOnly Property UnknownOptions As IList(Of String)
        Get
            Dim list As New List(Of String)
            For Each raw In RawOptions
                If Not IsKnownOption(raw) Then
                    list.Add(raw)
                End If
            Next
            Return list
        End Get
    End Property

    Private Function GetParamCountAttribute() As ParameterCountAttribute
        Dim modeProp = Me.GetType.GetProperty("Mode", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If modeProp IsNot Nothing AndAlso modeProp.PropertyType.IsEnum Then
            Try
                ' The attribute is read from the enum member named by Mode's current value. A
                ' value with no defined name turns into digits, finds no member and yields
                ' Nothing.
                Dim mems = modeProp.PropertyType.GetMember(modeProp.GetValue(Me).ToString)
                If mems IsNot Nothing AndAlso mems.Length > 0 Then
                    Return TryCast(Attribute.GetCustomAttribute(mems(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
                End If
            Catch ex As ArgumentException
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Does the same lookup as the instance overload, for any enum value passed in.
    ''' </summary>
    Private Shared Function GetParamCountAttribute(mode As Object) As ParameterCountAttribute
        If mode IsNot Nothing Then
            Dim mems = mode.GetType.GetMember(mode.ToString)
            If mems IsNot Nothing AndAlso mems.Length > 0 Then
                Return TryCast(Attribute.GetCustomAttribute(mems(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
            End If
        End If
        Return Nothing
    End Function

    Friend Function MinParameterCount() As Integer
        Dim a = Me.GetParamCountAttribute
        ' Without a ParameterCountAttribute on the current mode, both limits are 0.
        Return If(a Is Nothing, 0, a.MinCount)
    End Function

    Friend Function MaxParameterCount() As Integer
        Dim a = Me.GetParamCountAttribute
        Return If(a Is Nothing, 0, a.MaxCount)
    End Function
End Class
End Namespace
