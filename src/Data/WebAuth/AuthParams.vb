Option Strict On
Option Explicit On
Option Infer On

Imports Galtario.Helpers
Imports System.Globalization
Imports System.Text

Namespace Data.WebAuth
''' <summary>
''' Helpers for string-keyed parameter dictionaries. Keys come from key.ToString(), so an enum field
''' can be passed. Reads try the exact key first and then the same key with underscores removed.
''' Writes always use the exact key.
''' </summary>
Friend Class AuthParams

#Region "Parameter dictionary read and write"

  '''---------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Reads value from a parameter dictionary. Returns Nothing if the parameter
  '''   is missing.
  ''' </summary>
  '''
  ''' <param name="values">
  '''   The dictionary with parameters.
  ''' </param>
  ''' <param name="key">
  '''   The parameter key.
  ''' </param>
  ''' 
  ''' <returns>
  '''   The parameter value, or Nothing if not found.
  ''' </returns>
  '''---------------------------------------------------------------------------------------------
  Friend Shared Function GetStringValue(Of T)(values As IDictionary(Of String, Object), key As T) As String
    Dim value As Object = Nothing
    If TryGetValue(values, key, value) = False Then Return Nothing
    Return If(value IsNot Nothing, value.ToString(), Nothing)
  End Function

  Friend Shared Function TryGetValue(Of T)(values As IDictionary(Of String, Object), key As T,
                                           ByRef value As String) As Boolean
    Dim oValue As Object = Nothing
    If TryGetValue(values, key, oValue) = False Then Return False
    value = If(oValue IsNot Nothing, oValue.ToString(), Nothing)
    Return True
  End Function

  Friend Shared Function TryGetValue(Of T)(values As IDictionary(Of String, Object), key As T,
                                           ByRef value As Object) As Boolean

    If values Is Nothing OrElse key Is Nothing Then Return False
    Dim skey As String = key.ToString()

    ' For example, "client_id" is tried first and then "clientid". Case matching depends on the
    ' comparer of the dictionary.
    If values.TryGetValue(skey, value) = True Then Return True
    If skey.IndexOf("_"c) < 0 Then Return False
    Return values.TryGetValue(skey.Replace("_", ""), value)
  End Function

  Friend Shared Function ContainsKey(Of T)(values As IDictionary(Of String, Object), key As T) As Boolean

    If values Is Nothing OrElse key Is Nothing Then Return False
    Dim skey As String = key.ToString()

    If values.ContainsKey(skey) = True Then Return True
    If skey.IndexOf("_"c) < 0 Then Return False
    Return values.ContainsKey(skey.Replace("_", ""))
  End Function

  Friend Shared Function HasNonEmptyValue(Of T)(values As IDictionary(Of String, Object), key As T) As Boolean
    If values Is Nothing OrElse key Is Nothing Then Return False
    Dim skey As String = key.ToString()
    Dim oValue As Object = Nothing

    ' Only a missing key or Nothing counts as empty. An empty string counts as a value.
    If values.TryGetValue(skey, oValue) = True AndAlso oValue IsNot Nothing Then Return True
    If skey.IndexOf("_"c) < 0 Then Return False
    Return values.TryGetValue(skey.Replace("_", ""), oValue) = True AndAlso oValue IsNot Nothing
  End Function

  Friend Shared Sub SetValue(Of T)(values As IDictionary(Of String, Object), key As T, value As Object)

    If values Is Nothing OrElse key Is Nothing Then Return
    ' Nothing is stored as well. SetNonEmptyValue skips it.
    values(key.ToString()) = value
  End Sub

  ''' <summary>
  '''  Set the value of the given name
  ''' </summary>
  ''' <typeparam name="T">The type of the name</typeparam>
  ''' <param name="values">The list of values</param>
  ''' <param name="key">The key</param>
  ''' <param name="value">The value</param>
  ''' <remarks>List not changed if the value is <c>Nothing</c></remarks>
  Friend Shared Sub SetNonEmptyValue(Of T)(values As IDictionary(Of String, Object), key As T, value As Object)

    If values Is Nothing OrElse key Is Nothing OrElse value Is Nothing Then Return
    values(key.ToString()) = value

  End Sub

  ''' <summary>
  '''   Remove parameter with th given key.
  ''' </summary>
  ''' <typeparam name="T">The type of the name</typeparam>
  ''' <param name="values">The list of values</param>
  ''' <param name="key">The key</param>
  Friend Shared Sub RemoveValue(Of T)(values As IDictionary(Of String, Object), key As T)
    If values Is Nothing OrElse key Is Nothing Then Return
    Dim skey As String = key.ToString()
    ' The underscore-free alias is removed only when the exact key is absent.
    If values.Remove(skey) = False Then
      If skey.IndexOf("_") > 0 Then values.Remove(skey.Replace("_", ""))
    End If
  End Sub

  ''' <summary>
  ''' Unpack connection string to values
  ''' </summary>
  ''' <param name="connectionString">The connection string</param>
  ''' <param name="values">The values where unpacked data are placed</param>
  ''' <remarks></remarks>
  Friend Shared Sub UnpackConnectionString(connectionString As String, values As IDictionary(Of String, Object))
    If String.IsNullOrEmpty(connectionString) Then Return
    ' Line breaks are dropped so that a string can be wrapped. Empty segments from ";;" are
    ' skipped. For example, "a=1;b=[x,y]" gives a="1" and b = {"x","y"}.
    Dim parameters As String() = connectionString.Replace(vbCr, "").Replace(vbLf, "") _
        .Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
    For Each Keyvalue As String In parameters
      ' The split happens at the first '=' only, so a value may contain '='.
      Dim kvs As String() = Keyvalue.Split(New Char() {"="c}, 2)
      If kvs.Length < 2 Then Continue For
      Dim name As String = kvs(0).Trim()
      Dim Value As String = kvs(1).Trim()
      ' List items are neither trimmed nor unquoted. A value cannot contain ';'.
      If Value.Length > 0 AndAlso Value(0) = "["c AndAlso Value(Value.Length - 1) = "]"c Then
        values(name) = New List(Of String)(Value.Substring(1, Value.Length - 2).Split(","c))
      Else
        values(name) = Value
      End If
    Next
  End Sub

  ''' <summary>
  ''' Pack connection string from list of values
  ''' </summary>
  ''' <typeparam name="T">The type of parameter name</typeparam>
  ''' <param name="values">The values to pack</param>
  ''' <param name="fields">The acceptable parameters</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Shared Function PackConnectionString(Of T)(values As IDictionary(Of String, Object),
                                                    fields As IList(Of T)) As String
    Dim result As New StringBuilder()
    Dim Value As Object = Nothing
    ' Only the listed fields are written, in their order and under the field name, even when the
    ' value was found by its alias. If none is found, the result is Nothing.
    For Each Key As T In fields
      If TryGetValue(values, Key, Value) = True Then
        If result.Length > 0 Then result.Append(";"c)
        result.Append(Key.ToString())
        result.Append("="c)
        If TypeOf Value Is IList(Of String) Then
          result.AppendFormat(CultureInfo.InvariantCulture, "[{0}]", String.Join(","c, CType(Value, IList(Of String))))
        Else
          ' A value of Nothing writes "key=" with no text after it.
          result.Append(Value)
        End If
      End If
    Next
    If result.Length = 0 Then Return Nothing
    Return result.ToString()
  End Function

  ''' <summary>
  ''' Every entry is written, in the order the dictionary enumerates them.
  ''' </summary>
  Friend Shared Function PackConnectionString(values As IDictionary(Of String, Object)) As String
    Dim result As New StringBuilder()
    For Each Entry As KeyValuePair(Of String, Object) In values
      If result.Length > 0 Then result.Append(";"c)
      result.Append(Entry.Key)
      result.Append("="c)
      If TypeOf Entry.Value Is IList(Of String) Then
        result.AppendFormat(CultureInfo.InvariantCulture, "[{0}]", String.Join(","c, CType(Entry.Value, IList(Of String))))
      Else
        result.Append(Entry.Value)
      End If
    Next
    If result.Length = 0 Then Return Nothing
    Return result.ToString()
  End Function

  ''' <summary>
  ''' Values are written between quotes exactly as their text, so numbers come out as strings. For
  ''' example, a="1" and b={"x","y"} give {"a":"1","b":["x","y"]}. An empty list gives [].
  ''' </summary>
  Friend Shared Function SerializeToJson(Of T)(values As IDictionary(Of String, Object), fields As IList(Of T)) As String
    Dim result As New StringBuilder()
    Dim open As Char = "{"c
    Dim Value As Object = Nothing
    For Each field As T In fields
      If TryGetValue(values, field, Value) Then
        result.Append(open)
        result.Append(""""c)
        result.Append(field.ToString())
        result.Append(""":")
        If Value Is Nothing Then
          result.Append("null")
        ElseIf TypeOf Value Is IList(Of String) Then
          result.Append("["c)
          For Each v As String In CType(Value, IList(Of String))
            result.Append(""""c)
            result.Append(EscapeJson(v))
            result.Append(""",")
          Next
          'Remove the unneded comma
          If result(result.Length - 1) = ","c Then result.Remove(result.Length - 1, 1)
          result.Append("]"c)
        Else
          result.Append(""""c)
          result.Append(EscapeJson(Value.ToString()))
          result.Append(""""c)
        End If
        open = ","c
      End If
    Next
    If result.Length = 0 Then
      ' When no field is found, the result is an empty object.
      Return "{}"
    Else
      result.Append("}"c)
      Return result.ToString()
    End If
  End Function

  Private Shared Function EscapeJson(s As String) As String
    If s Is Nothing Then Return Nothing
    Return s.Replace("\", "\\").Replace("""", "\""")
  End Function

  ''' <summary>
  ''' Append values from a JSON string.
  ''' </summary>
  ''' <param name="values">The dictionary where values are added</param>
  ''' <param name="contents">The file contents</param>
  ''' <remarks>Template only</remarks>
  Friend Shared Sub AppendJsonValues(values As IDictionary(Of String, Object), contents As String)

    ' This is a flat scan, not a full JSON parser. Nested objects are merged into the same
    ' dictionary, and keys seen later overwrite earlier ones. For example,
    ' {"a":"x","b":[1,2],"c":{"d":true}} gives a="x", b={"1","2"}, d="true", and no entry for c.
    If String.IsNullOrEmpty(contents) Then Return
    'It should be an JSON object starting and ending with curly brackets
    contents = contents.Trim()
    ' Input that is not an object, such as a top-level array, adds nothing.
    If contents.Length = 0 OrElse contents(0) <> "{"c OrElse contents(contents.Length - 1) <> "}"c Then Return

    'Find the first object start
    Dim s1 As Integer = contents.IndexOf("{"c)
    Dim s2 As Integer
    Dim s3 As Integer
    Dim key As String
    Dim list As List(Of Object)
    While s1 >= 0

      'Find the colon after the object start
      s2 = contents.IndexOf(":", s1)
      If s2 < 0 Then Return

      'Get the varible name and find the value start delimiter
      key = GetJsonValue(contents.Substring(s1 + 1, s2 - s1 - 1)).ToString()
      ' The first of these characters after the colon decides the kind of value. An unquoted
      ' literal ends at the next ',' or '}'.
      s3 = contents.IndexOfAny(New Char() {"{"c, "["c, """"c, "}"c, ","c}, s2 + 1)
      If s3 < 0 Then Return

      Select Case contents(s3)
        Case "{"c
          s1 = s3
        Case "["c
          'Find the end of array and parse the content
          s2 = contents.IndexOf("]"c, s3 + 1)
          If s2 < 0 Then Return
          list = New List(Of Object)
          ' Array items are split on every comma, so a quoted item that contains a comma is broken
          ' apart.
          For Each item As String In contents.Substring(s3 + 1, s2 - s3 - 1).Split(","c)
            list.Add(GetJsonValue(item))
          Next
          values(key) = list
          'Find the start seperator or end of the array
          s1 = contents.IndexOfAny(New Char() {","c, "}"c}, s2)
          'Start of the next object
          If s1 < 0 Then Return
          'At end of the object find next object start
          If contents(s1) = "}"c Then s1 = contents.IndexOfAny(New Char() {","c, "{"c}, s1 + 1)
        Case """"c
          'Find the end of the string
          s2 = contents.IndexOf(""""c, s3 + 1)
          If s2 < 0 Then Return
          values(key) = GetJsonValue(JsonHelper.UnquoteValue(contents.Substring(s3 + 1, s2 - s3 - 1)))
          'Find the start seperator or end of the array
          s1 = contents.IndexOfAny(New Char() {","c, "}"c}, s2)
          'Start of the next object
          If s1 < 0 Then Return
          'At end of the object find next object start
          If contents(s1) = "}"c Then s1 = contents.IndexOfAny(New Char() {","c, "{"c}, s1 + 1)
        Case "}"c
          'An empty value
          values(key) = GetJsonValue(contents.Substring(s2 + 1, s3 - s2 - 1))
          s1 = contents.IndexOfAny(New Char() {","c, "{"c}, s3 + 1)
        Case ","c
          'An empty value
          values(key) = GetJsonValue(contents.Substring(s2 + 1, s3 - s2 - 1))
          s1 = s3
        Case Else
          Return 'We shouldn't reach here
      End Select
    End While

  End Sub

  ''' <summary>
  ''' Returns the text between the first two quotes, or the trimmed literal. It returns Nothing for
  ''' null, for empty input, or for a quote that is not closed.
  ''' </summary>
  Private Shared Function GetJsonValue(s As String) As Object
    If String.IsNullOrEmpty(s) Then Return Nothing
    s = s.Trim()
    Dim p As Integer = s.IndexOf("""")
    If p >= 0 Then
      Dim p2 As Integer = s.IndexOf("""", p + 1)
      If p2 < 0 Then Return Nothing
      Return JsonHelper.UnquoteValue(s.Substring(p + 1, p2 - p - 1))
    Else
      If String.Equals(s, "null", StringComparison.Ordinal) Then Return Nothing
      Return s
    End If
  End Function

  ''' <summary>
  '''   Append values from text file contents.
  ''' </summary>
  ''' <param name="values">
  '''   The dictionary where values are added.
  ''' </param>
  ''' <param name="contents">
  '''   The file contents.
  ''' </param>
  Friend Shared Sub AppendTextValues(values As IDictionary(Of String, Object), contents As String)
    If String.IsNullOrEmpty(contents) Then Return
    For Each line As String In contents.Split(
        New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
      If String.IsNullOrEmpty(line) Then Continue For
      Dim lt As String = line.Trim()
      If String.IsNullOrEmpty(lt) Then Continue For
      If lt(0) = "#" Then Continue For
      If lt(0) = "/" Then _
        lt = lt.Substring(1)
      Dim i As Integer = lt.IndexOf("="c)
      If i = 0 Then Continue For
      If i < 0 Then
        values(lt.Trim()) = Nothing
      Else
        values(lt.Substring(0, i).Trim()) = lt.Substring(i + 1).Trim()
      End If
    Next
  End Sub

  ''' <summary>
  ''' Append values from a file that is formatted in URL encoded format.
  ''' </summary>
  ''' <param name="values">The dictionary where values are added</param>
  ''' <param name="contents">The file contents</param>
  ''' <remarks>Template only</remarks>
  Friend Shared Sub AppendUrlEncodedValues(values As IDictionary(Of String, Object), contents As String)
    If String.IsNullOrEmpty(contents) Then Return
    For Each pc As String In contents.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
      If String.IsNullOrEmpty(pc) Then Continue For
      ' Keys and values are stored as they appear, without URL decoding.
      Dim kvp() As String = pc.Split(New Char() {"="c}, 2)
      values(kvp(0)) = If(kvp.Length > 1, kvp(1), Nothing)
    Next
  End Sub

  ''' <summary>
  ''' Parse URL encoded contents for a value with the given name in URL encoded text.
  ''' </summary>
  ''' <param name="contents">The contents, URL or encoded value, in which the value is defined</param>
  ''' <param name="name">The searched name</param>
  ''' <returns>The decoded value, or Nothing if name is not found</returns>
  ''' <remarks></remarks>
  Friend Shared Function GetUrlEncodedValue(contents As String, ByRef name As String) As String
    ' When contents is a URL, only the part after '?' is searched.
    If String.IsNullOrEmpty(contents) Then Return Nothing
    'Use url if a correct url if given
    If NetHelper.IsUrl(contents) Then
      If contents.IndexOf("?"c) < 0 Then Return Nothing
      contents = contents.Substring(contents.IndexOf("?"c) + 1)
    End If
    ' The name is matched anywhere and without regard to case. The value starts right after the
    ' name, so "code=" gives "xyz" from "a=1&code=xyz".
    Dim i As Integer = contents.IndexOf(name, StringComparison.OrdinalIgnoreCase)
    If i < 0 Then Return Nothing
    i += name.Length
    Dim j As Integer = contents.IndexOf("&"c, i)
    If j < 0 Then Return contents.Substring(i)
    Return contents.Substring(i, j - i)
  End Function

  Friend Shared Function BuildRequest(format As String, values As IDictionary(Of String, Object),
                                      absentNames As ISet(Of String)) As String
    Return BuildRequest(format, values, absentNames, 0)
  End Function

  Private Shared Function BuildRequest(format As String, values As IDictionary(Of String, Object),
                                       absentNames As ISet(Of String), level As Integer) As String
    If String.IsNullOrEmpty(format) Then Return Nothing
    Dim i As Integer = format.LastIndexOf("{"c)
    If i < 0 Then Return format
    ' Values are expanded up to two levels deep. Deeper text is returned unchanged, which also
    ' stops values that refer to themselves.
    If level > 2 Then Return format
    Dim result As New StringBuilder(format)
    ' Only a '?' in this format turns on escaping. A '?' that comes from an inserted value does
    ' not.
    Dim q As Integer = format.IndexOf("?"c)

    ' Working from right to left keeps the index i valid in result, because nothing before i has
    ' changed yet.
    While i >= 0
      Dim j As Integer = format.IndexOf("}"c, i)
      If j < 0 Then
        'No matching }, delete everything after {
        result = result.Remove(i, result.Length - i)
      Else
        'Remove {}
        result = result.Remove(i, j - i + 1)
        Dim varname As String = format.Substring(i + 1, j - i - 1)
        Dim value As Object = Nothing
        If values.TryGetValue(varname, value) OrElse
          (varname.IndexOf("_"c) > 0 AndAlso values.TryGetValue(varname.Replace("_", ""), value)) Then
          'Insert value before the candidate brace
          If value IsNot Nothing Then
            Dim text As String = BuildRequest(value.ToString(), values, absentNames, level + 1)
            'Escape values placed in the query string
            If q >= 0 AndAlso i > q AndAlso text IsNot Nothing Then text = Uri.EscapeDataString(text)
            result = result.Insert(i, text)
          End If
        Else
          absentNames.Add(varname)
        End If
      End If

      If i = 0 Then Exit While
      i = format.LastIndexOf("{"c, i - 1)

    End While

    Return result.ToString()
  End Function


  ''' <summary>
  ''' Collects the placeholder names, scanning from right to left. It stops at a '{' that has no
  ''' later '}', and it does not look inside values.
  ''' </summary>
  Friend Shared Sub GetFormatVariables(format As String, values As ISet(Of String))
    If String.IsNullOrEmpty(format) Then Return

    Dim i As Integer = format.LastIndexOf("{"c)
    While i >= 0

      Dim j As Integer = format.IndexOf("}"c, i)
      If j < 0 Then Return
      values.Add(format.Substring(i + 1, j - i - 1))

      If i = 0 Then Return
      i = format.LastIndexOf("{"c, i - 1)
    End While

  End Sub

#End Region

End Class
End Namespace
