' Recognizes named placeholders in command templates and moves values into and out of them, for
' SQL-like text, request lines with URLs and delimited key/value lists. Three compiled patterns
' cover the {$name} or {$name=default}, @name and :name forms. The Extract methods read
' placeholder names and defaults from a template, or recover actual values by lining up a
' template's literal fragments against a concrete command. The Expand methods write values back
' in. Every Extract and Expand method takes a converter delegate, and the Get*Value functions are
' ready-made converters that format a value as SQL, JSON, a quoted #date# syntax, raw text or a
' URI-escaped string. The remaining helpers find URL bounds, a trailing " HTTP/1.1" style suffix,
' a DECLARE keyword or the first word, and apart from the read-only regexes the class holds no
' state.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Data.SqlHelper.Core

    ''' <summary>
    ''' Holds only Shared members; the private constructor further down keeps it from being
    ''' instantiated.
    ''' </summary>
    Friend NotInheritable Class CoreParser

        'variable parameter, like {$name} or {$name=value}
        Friend Const CurlyParameterPattern As String = "(?<d>{(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*)(?: *= *(?<value>[^}\r\n]*))?})"
        'variable parameter with @ prefix
        Friend Const AtParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>@(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?:[^=\w]|$)"
        'variable parameter with : prefix
        Friend Const ColonParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>:(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?:[^=\w]|$)"

        ''' <summary>
        ''' In every pattern the named groups are the only capturing groups, so .NET numbers them in
        ''' order: group 1 is the whole placeholder (d), group 2 is the name and, in this curly form
        ''' only, group 3 is the default after "=". For "{$id = 5}" that gives "{$id = 5}", "$id"
        ''' and "5", and the name keeps its "$".
        ''' </summary>
        Friend Shared ReadOnly CurlyParameterRegex As New Regex(CurlyParameterPattern, RegexOptions.Compiled)
        Friend Shared ReadOnly AtParameterRegex As New Regex(AtParameterPattern, RegexOptions.Compiled)
        ''' <summary>
        ''' Same shape as the @ form but with ":" as prefix; ExtractParameters uses it only as a
        ''' fallback when a template has no @ placeholder.
        ''' </summary>
        Friend Shared ReadOnly ColonParameterRegex As New Regex(ColonParameterPattern, RegexOptions.Compiled)

        ''' <summary>
        ''' Reserved parameter names; the "$page" text is also compared literally by
        ''' ExpandRawParameters and ExpandUrlCurlyParameters, which leave such entries in place.
        ''' </summary>
        Friend Class SpecialNames
            Friend Const Page As String = "$page"
            Friend Const SelectFields As String = "$select_fields"
            Friend Const SelectFieldsQuoted As String = "$select_fields_quoted"

            Friend Const JsonRowValues As String = "@json_row_values"
            Friend Const FormRowValues As String = "@form_row_values"
        End Class

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passing 2 stores the bare name group, so "{$id=5}" adds "$id" and records "5" as its
        ''' default.
        ''' </summary>
        Friend Shared Sub ExtractCurlyParameterNames(commandFormat As String, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String))
            ExtractParameters(commandFormat, CurlyParameterRegex, parameterNames, defaultValues, 2)
        End Sub

        Friend Shared Sub ExtractAtParameterNames(commandFormat As String, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String))
            ExtractParameters(commandFormat, AtParameterRegex, parameterNames, defaultValues, 2)
        End Sub

        Friend Shared Sub ExtractParameters(commandFormat As String, parameterRegex As Regex, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String), regexIndex As Integer)
            If parameterNames Is Nothing Then
                Throw New ArgumentNullException("parameterNames")
            End If
            ' A Nothing template adds nothing, but parameterNames is checked first, so it must be
            ' supplied even then.
            If commandFormat Is Nothing Then
                Return
            End If
            Dim matches As MatchCollection
            If parameterRegex IsNot Nothing Then
                'specific regex
                matches = parameterRegex.Matches(commandFormat)
            Else
                'uses @ or : prefix regex
                matches = AtParameterRegex.Matches(commandFormat)
                If matches.Count = 0 Then
                    matches = ColonParameterRegex.Matches(commandFormat)
                End If
            End If
            If matches.Count = 0 Then
                Return
            End If
            ' declareNames tracks variables that the command declares itself, which are never
            ' reported; paramNames drives deduplication. Both ignore case, so "@Id" and "@id"
            ' count once.
            Dim declareNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim paramNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item As Match In matches
                Dim paramName As String = item.Groups(2).Value
                ' Once a name has been seen after DECLARE, every later occurrence of it is skipped
                ' as well.
                If declareNames.Contains(paramName) Then
                    Continue For
                End If
                ' The placeholder must start after index 7 so that "DECLARE" plus one separator
                ' fits before it. For "DECLARE @x INT" the @ sits at 8; EndsWithDeclare walks back
                ' from 7 over the space and finds DECLARE ending at 6, so @x is treated as a local
                ' variable. A name already collected before its DECLARE stays in the list.
                If item.Groups(1).Index > 7 AndAlso EndsWithDeclare(commandFormat, item.Groups(1).Index - 1) Then
                    declareNames.Add(paramName)
                    Continue For
                End If
                If paramNames.Contains(paramName) Then
                    Continue For
                End If
                paramNames.Add(paramName)
                parameterNames.Add(item.Groups(regexIndex).Value)
                ' Groups.Count is 4 for the curly pattern (the whole match plus three groups) and
                ' 3 for the prefix patterns, so only curly templates record defaults.
                If defaultValues IsNot Nothing AndAlso item.Groups.Count > 3 Then
                    defaultValues(paramName) = item.Groups(3).Value
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads names and defaults from a delimited list. For "a=1&amp;b=&amp;c" split on "&amp;"
        ''' with "=" as value separator, "c" is skipped because it has no separator, "b=" adds b
        ''' with no default, and "a=1" adds a with default valueConverter("1"). Only the first
        ''' separator splits a piece, so "a=b=c" yields name a and value "b=c". Empty pieces are
        ''' dropped by the split, and names are not deduplicated. valueConverter must be supplied
        ''' whenever defaultValues is given and a piece carries a value.
        ''' </summary>
        Friend Shared Sub ExtractRawParameters(contents As String, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String), parameterSeparators As Char(), valueSeparator As Char, valueConverter As Func(Of String, String))
            If String.IsNullOrEmpty(contents) Then
                Return
            End If
            Dim arr As String() = contents.Split(parameterSeparators, StringSplitOptions.RemoveEmptyEntries)
            Dim name As String
            For Each s As String In arr
                Dim pos As Integer = s.IndexOf(valueSeparator)
                If pos < 0 Then
                    Continue For
                End If
                If pos = s.Length - 1 Then
                    name = s.Substring(0, pos)
                Else
                    name = s.Substring(0, pos)
                    If defaultValues IsNot Nothing Then
                        defaultValues(name) = valueConverter.Invoke(s.Substring(pos + 1))
                    End If
                End If
                parameterNames.Add(name)
            Next
        End Sub

        ''' <summary>
        ''' Recovers the values that a concrete command filled into a {$name} template; the
        ''' alignment is done by ExtractActualParameterValues.
        ''' </summary>
        Friend Shared Sub ExtractActualCurlyParameterValues(commandFormat As String, commandText As String, values As IDictionary(Of String, String), valueConverter As Func(Of String, String))
            ExtractActualParameterValues(commandFormat, commandText, values, valueConverter, CurlyParameterRegex)
        End Sub

        ''' <summary>
        ''' Recovers placeholder values by alignment. The normalized template is cut into the
        ''' literal fragments around each placeholder, each fragment is searched in order in the
        ''' normalized command, and the raw text between two consecutive fragments becomes the value
        ''' of the placeholder between them. For "WHERE a = {$x} AND b = {$y}" against "WHERE a = 5
        ''' AND  b = 'q'", x gets "5" and y gets "'q'". Positions are tracked twice:
        ''' actualStartIndex in the normalized command and startIndex in the raw one, with
        ''' FindFragmentLength translating between them so values keep their original whitespace.
        ''' </summary>
        Friend Shared Sub ExtractActualParameterValues(commandFormat As String, commandText As String, values As IDictionary(Of String, String), valueConverter As Func(Of String, String), parameterRegex As Regex)
            If values Is Nothing Then
                Throw New ArgumentNullException("values")
            End If
            If String.IsNullOrEmpty(commandFormat) OrElse String.IsNullOrEmpty(commandText) Then
                Return
            End If
            ' Both texts are normalized the same way, so fragment comparison ignores differences
            ' in spacing and a trailing ";".
            Dim s1 As String = GetNormalizedText(commandFormat)
            Dim paramMatches As MatchCollection = parameterRegex.Matches(s1)
            If paramMatches.Count = 0 Then
                Return
            End If

            Dim s2 As String = GetNormalizedText(commandText)
            Dim names As New List(Of String)()
            Dim fragments As New List(Of String)()
            Dim lastIndex As Integer = 0
            For Each item As Match In paramMatches
                names.Add(item.Groups(2).Value)
                ' fragments(k) is the literal text in front of names(k); a leading placeholder
                ' produces an empty fragments(0), and adjacent placeholders produce empty
                ' fragments that the main loop skips.
                fragments.Add(s1.Substring(lastIndex, item.Groups(1).Index - lastIndex))
                lastIndex = item.Groups(1).Index + item.Groups(1).Value.Length
            Next
            ' A tail after the last placeholder is kept only if it is more than the single space
            ' that normalization appends.
            If lastIndex + 1 < s1.Length Then
                fragments.Add(s1.Substring(lastIndex))
            End If

            Dim index As Integer = 0
            Dim startIndex As Integer = 0
            Dim actualStartIndex As Integer = 0
            Dim lastNameIndex As Integer = 0
            ' When the command does not begin with the template's first fragment, this handles a
            ' comparison written "x = {$v}" in the template that appears as "x IS NULL" in the
            ' command. For fragment "WHERE x = " and command "WHERE x IS NULL", the stripped
            ' prefix "WHERE x " matches and is followed by "IS". Because " IS " is one character
            ' longer than " = ", the value starts at fragments(0).Length + 1 = 11, which is the
            ' position of "NULL".
            If fragments(0).Length > 0 AndAlso Not s2.StartsWith(fragments(0)) Then
                'try to remove " = {$name}" in the left side directly
                Dim s As String = fragments(0)
                If GetRemovedEqualSign(s) _
                    AndAlso s2.StartsWith(s) AndAlso s.Length + 2 < s2.Length _
                    AndAlso String.Equals(s2.Substring(s.Length, 2), "IS", StringComparison.OrdinalIgnoreCase) Then
                    'try to remove " IS = {$name}" form in the left side directly
                    index = 1
                    actualStartIndex = fragments(0).Length + 1
                    startIndex = FindFragmentLength(commandText, 0, actualStartIndex)
                End If
            End If
            Dim pos, last As Integer
            Dim fr As String
            If startIndex > 0 Then
                'this commandText starts with special fragment form
            ElseIf fragments(0).Length > 0 AndAlso Not s2.StartsWith(fragments(0)) Then
                'this fragment is completed yet
                pos = -1
                last = fragments.Count - 1
                ' Otherwise the command's opening text differs from the template's, so the first
                ' later fragment found in the command becomes the anchor and values start from the
                ' placeholder that follows it; if no fragment is found, nothing is extracted.
                For f As Integer = 1 To last 'start from the first name
                    fr = fragments(f)
                    pos = s2.IndexOf(fr, actualStartIndex, StringComparison.Ordinal)
                    If pos < 0 Then 'only need comma fragment as next
                        ' A fragment that is not found is retried with everything up to its
                        ' leading "," or "&" removed, so a list item that starts the command can
                        ' still match.
                        If GetRemovedCommaFragment(fr) Then
                            ' ", Delay = 5" vs ", "
                            pos = s2.IndexOf(fr, actualStartIndex, StringComparison.Ordinal)
                        End If
                    End If
                    If pos >= 0 Then
                        'fragments(f) is found
                        actualStartIndex = pos + fr.Length
                        ' Both cursors move past the anchor, and lastNameIndex becomes f because
                        ' fragments(f) precedes names(f).
                        startIndex = FindFragmentLength(commandText, 0, actualStartIndex)
                        index = f
                        lastNameIndex = f
                        Exit For
                    End If
                Next
                If pos < 0 Then
                    Return
                End If
            ElseIf fragments(0).Length > 0 Then
                ' The command starts with the same text as the template, so fragments(0) is
                ' consumed and the first value begins right after it.
                index = 1
                actualStartIndex = fragments(0).Length
                startIndex = FindFragmentLength(commandText, 0, actualStartIndex)
            End If
            Dim i As Integer
            ' Each pass finds the next fragment, assigns the raw text before it to the pending
            ' name, then steps both cursors past the fragment.
            For i = index To fragments.Count - 1
                fr = fragments(i)
                ' An empty fragment gives no boundary, so the pending name keeps running until the
                ' next non-empty fragment.
                If fr.Length = 0 Then
                    Continue For
                End If
                ' The ordinal search starts at actualStartIndex, so fragments are only found in
                ' template order.
                pos = s2.IndexOf(fr, actualStartIndex, StringComparison.Ordinal)
                If pos < 0 Then
                    'this string is not found, try to remove " = {$name}" in the left side
                    Dim s As String = fr
                    ' A missing fragment that ends in "=" may appear in the command as "IS", as in
                    ' "Title IS NULL". In that case its "=" is replaced by the two characters
                    ' found there and the rewritten fragment is used from pos. If that also fails,
                    ' the fragment is skipped and the pending value extends over it.
                    If GetRemovedEqualSign(s) Then
                        ' ", Title = {$name}" vs " = "
                        If s.Length = 0 Then
                            ' "=" vs " = "
                            pos = actualStartIndex
                        Else
                            pos = s2.IndexOf(s, actualStartIndex, StringComparison.Ordinal)
                        End If

                        If pos >= 0 AndAlso StartsWithIs(s2, pos + s.Length) Then
                            'special form " IS {$name}"
                            fr = fr.Remove(s.Length, 1).Insert(s.Length, s2.Substring(pos + s.Length, 2))
                        Else
                            'not found
                            Continue For
                        End If
                    Else
                        'not remove, not found
                        Continue For
                    End If
                End If

                ' Guards against a fragment found inside a quoted value. For "a = {$x} AND b =
                ' {$y}" against "a = 'p AND b = q' AND b = 2", the first " AND b = " lies inside
                ' the literal, so the search restarts after the closing quote and x becomes "'p
                ' AND b = q'". If the quote never closes, the first position is kept.
                Dim tempIndex As Integer = pos
                If IsOpenedQuote(s2, actualStartIndex, tempIndex) Then
                    ' "'string"
                    If tempIndex < 0 Then
                        ' quote is not closed
                    Else
                        ' found tempIndex
                        pos = s2.IndexOf(fr, tempIndex, StringComparison.Ordinal)
                        If pos < 0 Then
                            Continue For
                        End If
                    End If
                End If

                ' The value's length in normalized text is converted to its raw length starting at
                ' startIndex.
                Dim fragmentLength As Integer = pos - actualStartIndex
                Dim realLength As Integer = FindFragmentLength(commandText, startIndex, fragmentLength)
                ' The value belongs to lastNameIndex, the name that precedes this fragment; this
                ' fragment's own name becomes the pending one.
                If i > 0 Then
                    ' add {$name} value
                    values(names(lastNameIndex)) = valueConverter.Invoke(commandText.Substring(startIndex, realLength))
                    lastNameIndex = i
                End If
                ' startIndex is advanced over the value and then over the fragment's raw span,
                ' each converted separately because a whitespace run can be longer in the raw
                ' text.
                startIndex += realLength
                realLength = FindFragmentLength(commandText, startIndex, fr.Length)
                startIndex += realLength
                actualStartIndex = pos + fr.Length
            Next
            ' The raw text after the last matched fragment is the value of the last pending name,
            ' which is how a placeholder at the end of the template is filled; a remainder shorter
            ' than two characters is ignored.
            If startIndex + 1 < commandText.Length Then
                ' add {$name} value
                values(names(lastNameIndex)) = valueConverter.Invoke(commandText.Substring(startIndex))
            End If
        End Sub

        ''' <summary>
        ''' Trailing whitespace and ";" characters are stripped and one space is appended; then
        ''' every whitespace character becomes a space and each run collapses to one. "SELECT
        ''' *\tFROM t;" becomes "SELECT * FROM t ".
        ''' </summary>
        Private Shared Function GetNormalizedText(commandText As String) As String
            Dim sb As New StringBuilder(commandText)
            Dim pos As Integer
            Dim i As Integer
            For i = sb.Length - 1 To 0 Step -1
                'trim the last white spaces
                If Char.IsWhiteSpace(sb(i)) OrElse sb(i) = ";" Then
                    sb.Remove(i, 1)
                Else
                    Exit For
                End If
            Next
            ' ExtractActualParameterValues relies on this final space when it decides whether a
            ' template has a trailing fragment.
            If Not Char.IsWhiteSpace(sb(sb.Length - 1)) Then
                sb.Append(" "c)
            End If
            i = sb.Length - 1
            ' Walking backwards lets Remove delete the extra whitespace behind the current run
            ' without shifting positions that are still to be visited.
            While i >= 0
                'collapse repeated white spaces into one space
                If Char.IsWhiteSpace(sb(i)) Then
                    sb(i) = " "c
                    i -= 1
                    pos = 0
                    While i >= 0
                        If Char.IsWhiteSpace(sb(i)) Then
                            pos += 1
                        Else
                            Exit While
                        End If
                        i -= 1
                    End While
                    If pos > 0 Then
                        sb.Remove(i + 1, pos)
                    End If
                End If
                i -= 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Converts a length measured in normalized text into the matching length in the raw text
        ''' from startIndex. It steps length characters, and on reaching a whitespace character it
        ''' also swallows the whitespace that follows, so each run counts once. For "a  b" from 0, a
        ''' normalized length of 2 ("a ") becomes 3. Counting stops early at the end of the text.
        ''' </summary>
        Private Shared Function FindFragmentLength(commandText As String, startIndex As Integer, length As Integer) As Integer
            If length = 0 Then
                Return length
            End If
            Dim realLength As Integer = startIndex
            For i As Integer = 1 To length
                realLength += 1
                If realLength >= commandText.Length Then
                    Exit For
                End If
                If Char.IsWhiteSpace(commandText(realLength)) Then
                    'realLength + 1 <> commandText.Length: in this way, we can put {$name} at the end
                    While realLength + 1 < commandText.Length AndAlso Char.IsWhiteSpace(commandText(realLength + 1))
                        realLength += 1
                    End While
                End If
            Next
            Return realLength - startIndex
        End Function

        ''' <summary>
        ''' Reports whether the text from startIndex to endIndex (inclusive) starts a quoted literal
        ''' that is still open at endIndex. Spaces are ignored, the first ' or " sets the quote
        ''' character, and each further occurrence of it toggles the state. An N before ' is allowed
        ''' as a prefix, and any other unquoted character means the value is not a literal. When it
        ''' is open, endIndex is moved past the closing quote; if none closes it, endIndex becomes
        ''' -1 and the result is still True.
        ''' </summary>
        Private Shared Function IsOpenedQuote(commandText As String, startIndex As Integer, ByRef endIndex As Integer) As Boolean
            Dim opened As Boolean = False
            Dim quote As Char = ChrW(0)
            For i As Integer = startIndex To endIndex
                Select Case commandText(i)
                    Case " "c
                        Continue For
                    Case """"c, "'"c
                        If commandText(i) = quote Then
                            opened = Not opened
                        ElseIf quote = ChrW(0) Then
                            quote = commandText(i)
                            opened = True
                        End If
                        Continue For
                    Case Else
                        If opened Then
                            Continue For
                        End If
                        If commandText(i) = "N"c AndAlso i + 1 < commandText.Length AndAlso commandText(i + 1) = "'"c Then
                            'N''
                            Continue For
                        Else
                            Return False
                        End If
                End Select
            Next
            If Not opened Then
                Return False
            End If
            For i As Integer = endIndex + 1 To commandText.Length - 1
                Dim c As Char = commandText(i)
                If c = quote Then
                    ' A doubled quote, as in 'it''s', is an escaped quote inside the literal, so
                    ' its partner is skipped and scanning continues.
                    If i + 1 < commandText.Length AndAlso commandText(i + 1) = c Then
                        ''
                        i += 1
                    Else
                        ''
                        endIndex = i + 1
                        Return True
                    End If
                End If
            Next
            endIndex = -1
            Return True
        End Function

        ''' <summary>
        ''' True when the two characters at index spell "IS" in any case; this lets "x IS NULL"
        ''' stand in for the template's "x = {$v}".
        ''' </summary>
        Private Shared Function StartsWithIs(commandText As String, index As Integer) As Boolean
            If index + 1 < commandText.Length Then
                Dim c1 As Char = commandText(index)
                Dim c2 As Char = commandText(index + 1)
                If c1 = "I"c OrElse c1 = "i" Then
                    If c2 = "S" OrElse c2 = "s"c Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Strips leading spaces plus a leading "," or "&amp;" and returns True, so ", Delay = "
        ''' becomes " Delay = "; any other first non-space character leaves the fragment unchanged
        ''' and returns False.
        ''' </summary>
        Private Shared Function GetRemovedCommaFragment(ByRef fragment As String) As Boolean
            For i As Integer = 0 To fragment.Length
                Select Case fragment(i)
                    Case " "c
                        Continue For
                    Case ","c, "&"c
                        fragment = fragment.Substring(i + 1)
                        Return True
                    Case Else
                        Return False
                End Select
            Next
            Return False
        End Function

        ''' <summary>
        ''' Strips a trailing "=" and the spaces after it but keeps everything before the "=", so "x
        ''' = " becomes "x " and True is returned. A fragment whose last non-space character is not
        ''' "=" stays unchanged and False is returned.
        ''' </summary>
        Private Shared Function GetRemovedEqualSign(ByRef fragment As String) As Boolean
            For i As Integer = fragment.Length - 1 To 0 Step -1
                Select Case fragment(i)
                    Case " "c
                        Continue For
                    Case "="c
                        fragment = fragment.Substring(0, i)
                        Return True
                    Case Else
                        Return False
                End Select
            Next
            Return False
        End Function

        Friend Shared Sub ExpandActualSelectFieldParameters(formatFields As IList(Of String), actualFields As IList(Of String), values As IDictionary(Of String, String), valueConverter As Func(Of String, String))
            If formatFields Is Nothing OrElse formatFields.Count = 0 OrElse actualFields Is Nothing OrElse actualFields.Count = 0 Then
                Return
            End If
            ' Only positions that exist in both lists can be aligned from the front.
            Dim formatiCount As Integer = If(formatFields.Count < actualFields.Count, formatFields.Count, actualFields.Count)
            Dim asteriskIndex As Integer = -1, lastAt, i As Integer
            Dim strField As String
            For i = 0 To formatiCount - 1
                strField = formatFields(i)
                If String.IsNullOrEmpty(strField) Then
                    Continue For
                End If
                If strField = "*" Then
                    'A column will contains @name field
                    asteriskIndex = i
                    Exit For
                End If
                If strField.Length > 1 AndAlso strField(0) = "@" Then
                    values(strField.Substring(1)) = valueConverter.Invoke(actualFields(i))
                End If
            Next
            If asteriskIndex < 0 Then
                Return
            End If
            ' lastAt shifts a format index to the actual index counted from the end; the backward
            ' walk stops at another "*" or when the shifted index falls before the start of the
            ' actual list.
            lastAt = actualFields.Count - formatFields.Count
            For i = formatFields.Count - 1 To asteriskIndex + 1 Step -1
                strField = formatFields(i)
                If String.IsNullOrEmpty(strField) Then
                ElseIf strField = "*" Then
                    Exit For
                ElseIf strField.Length > 1 AndAlso strField(0) = "@" Then
                    If i + lastAt >= 0 Then
                        values(strField.Substring(1)) = valueConverter.Invoke(actualFields(i + lastAt))
                    Else
                        Exit For
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Overload that uses the standard {$name} pattern.
        ''' </summary>
        Friend Shared Function ExpandCurlyParameters(contents As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), skipAbsentValues As Boolean) As String
            Return ExpandCurlyParameters(contents, values, valueConverter, skipAbsentValues, CurlyParameterRegex)
        End Function

        ''' <summary>
        ''' Replaces each {$name} token with valueConverter(value) when values has the name. Absent
        ''' names are left as written when skipAbsentValues is set; otherwise the inline default
        ''' text, empty when there is none, is converted instead, so with GetSqlValue "{$n=abc}"
        ''' becomes "'abc'". The lookup uses the dictionary's own comparer and includes the "$".
        ''' Empty input returns Nothing rather than the input.
        ''' </summary>
        Friend Shared Function ExpandCurlyParameters(contents As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), skipAbsentValues As Boolean, parameterRegex As Regex) As String
            If String.IsNullOrEmpty(contents) Then
                Return Nothing
            End If
            If contents.IndexOf("{"c) < 0 Then
                Return contents
            End If
            Dim matches As MatchCollection = parameterRegex.Matches(contents)
            If matches.Count = 0 Then
                ' With no recognizable token, only literal "{}" pairs are removed.
                Return contents.Replace("{}", "")
            End If

            Dim value As Object = Nothing
            Dim strValue As String
            Dim sb As New StringBuilder(contents)

            For Each item As Match In matches
                Dim paramName As String = item.Groups(2).Value
                If values Is Nothing OrElse Not values.TryGetValue(paramName, value) Then
                    If skipAbsentValues Then
                        Continue For
                    Else
                        If item.Groups.Count > 2 Then
                            strValue = valueConverter.Invoke(item.Groups(3).Value)
                        Else
                            strValue = valueConverter.Invoke(Nothing)
                        End If
                    End If
                Else
                    strValue = valueConverter.Invoke(value)
                End If
                ' Replace changes every occurrence of the same token text, so a repeated
                ' placeholder is filled at its first match and later matches find nothing left to
                ' change.
                sb.Replace(item.Groups(1).Value, strValue)
            Next
            ' Literal "{}" pairs are always removed from the result.
            sb.Replace("{}", "")
            Return sb.ToString()
        End Function

        Friend Shared Function ExpandAtParameters(contents As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String)) As String
            ' Overload that uses the standard @name pattern.
            Return ExpandAtParameters(contents, values, valueConverter, AtParameterRegex)
        End Function

        Friend Shared Function ExpandAtParameters(contents As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), parameterRegex As Regex) As String
            If String.IsNullOrEmpty(contents) Then
                Return contents
            End If
            Dim names As New List(Of String)()
            Dim fullNames As New List(Of String)()
            ' Tokens are deduplicated case-sensitively here, unlike in ExtractParameters.
            Dim hs As New HashSet(Of String)(StringComparer.Ordinal)
            For Each item As Match In parameterRegex.Matches(contents)
                Dim v As String = item.Groups(1).Value
                If hs.Contains(v) Then
                    Continue For
                End If
                fullNames.Add(v)
                hs.Add(v)
            Next
            If fullNames.Count = 0 Then
                Return contents
            End If

            Dim sb As New StringBuilder(contents)
            Dim value As Object = Nothing

            ' After sorting, tokens are replaced from last to first, so a longer name is handled
            ' before any shorter name that is its prefix: "@id2" sorts after "@id" and is replaced
            ' first, so replacing "@id" cannot cut it apart.
            fullNames.Sort()
            For i As Integer = fullNames.Count - 1 To 0 Step -1
                Dim s As String = fullNames(i)
                If values Is Nothing OrElse Not values.TryGetValue(s.Replace("@", ""), value) Then
                    value = Nothing
                End If
                ' Replace changes every occurrence of the token text in the builder.
                sb = sb.Replace(s, valueConverter.Invoke(value))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Rewrites a delimited list from values. An entry whose name is in values with a non-null
        ''' value becomes name, separator and converted value; an entry whose value is Nothing is
        ''' dropped; entries that are absent from values or have no value are kept as written, as is
        ''' any entry ending in "$page". With values {a: "x", b: Nothing} and a converter that
        ''' returns its input, "a=1&amp;b=2&amp;c" becomes "a=x&amp;c". values must not be Nothing
        ''' once an entry with a value is reached.
        ''' </summary>
        Friend Shared Function ExpandRawParameters(contents As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), parameterSeparators As Char(), valueSeparator As Char) As String
            If String.IsNullOrEmpty(contents) Then
                Return contents
            End If
            Dim arr As String() = contents.Split(parameterSeparators, StringSplitOptions.RemoveEmptyEntries)
            Dim name As String
            Dim value As Object = Nothing
            ' The output is joined with the first separator only, so a list split on {"&", ";"}
            ' comes back joined entirely by "&".
            Dim separator As Char = parameterSeparators(0)
            Dim sb As New StringBuilder()
            For Each s As String In arr
                Dim pos As Integer = s.IndexOf(valueSeparator)
                If pos < 0 Then
                    'no value setting
                    sb.Append(s)
                    sb.Append(separator)
                ElseIf pos = s.Length - 1 Then
                    'no value at right
                    sb.Append(s)
                    sb.Append(separator)
                ElseIf s.EndsWith("$page", StringComparison.Ordinal) Then
                    'special form "name:page=..."
                    sb.Append(s)
                    sb.Append(separator)
                Else
                    name = s.Substring(0, pos)
                    If values.TryGetValue(name, value) Then
                        If value IsNot Nothing Then
                            sb.Append(name)
                            sb.Append(valueSeparator)
                            sb.Append(valueConverter.Invoke(value.ToString()))
                            sb.Append(separator)
                        End If
                    Else
                        sb.Append(s)
                        sb.Append(separator)
                    End If
                End If
            Next
            ' Drops the separator appended after the last entry.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
            End If
            Return sb.ToString()
        End Function

        Friend Shared Function ExpandUrlCurlyParameters(command As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), skipAbsentValues As Boolean) As String
            Dim contents As String = command 'allows assign command to contents
            If String.IsNullOrEmpty(contents) Then
                Return Nothing
            End If
            Dim endLineIndex As Integer = contents.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            If endLineIndex < 0 Then
                endLineIndex = contents.Length
            End If
            ' A trailing " HTTP/1.1" style suffix of 9 characters is kept out of the scanned
            ' range.
            If EndsWithHttpVersion(contents, endLineIndex) Then
                endLineIndex -= 9
            End If
            Dim startBrace As Integer = contents.LastIndexOf("{"c, endLineIndex - 1)
            ' A "{" that is the last character of the range cannot open a token and is passed
            ' over.
            If startBrace = endLineIndex - 1 Then
                startBrace = contents.LastIndexOf("{"c, startBrace - 1)
            End If
            If startBrace < 0 Then
                Return command
            End If

            Dim newContents As New StringBuilder(contents)
            Dim lastStartIndex As Integer = endLineIndex
            While startBrace >= 0
                Dim c As Char = contents(startBrace + 1)
                ' Only a brace followed by a letter, "$" or "_" starts a token; other braces stay
                ' in the text.
                If Char.IsLetter(c) OrElse c = "$" OrElse c = "_" Then
                    '{ : May follow "=" like "id={id}" (normal cases) OR "{table}" (special cases like SQL SERVER)
                    Dim braceRight As Integer = contents.IndexOf("}"c, startBrace)
                    ' The closing brace must come before the previously handled token, so each
                    ' token ends before the one to its right begins.
                    If braceRight > 0 AndAlso braceRight < lastStartIndex Then
                        Dim strValue As String = Nothing
                        ' Text before an "=" inside the braces is the name and text after it is
                        ' the inline default; an "=" after the closing brace belongs to later text
                        ' and is ignored.
                        Dim equalSignIndex As Integer = contents.IndexOf("="c, startBrace) ' "="
                        Dim paramName As String
                        If equalSignIndex < 0 OrElse equalSignIndex > braceRight Then
                            paramName = contents.Substring(startBrace + 1, braceRight - startBrace - 1)
                        Else
                            paramName = contents.Substring(startBrace + 1, equalSignIndex - startBrace - 1)
                        End If

                        ' "{$page}" is never filled here and stays in the text.
                        Dim continueFor As Boolean = String.Equals(paramName, "$page", StringComparison.OrdinalIgnoreCase)
                        If continueFor Then
                            '{$page}
                        ElseIf values IsNot Nothing Then
                            Dim value As Object = Nothing
                            ' A present value is converted from its ToString() text; a present
                            ' Nothing leaves strValue empty, so the token is removed as an empty
                            ' value.
                            If values.TryGetValue(paramName, value) Then
                                If value Is Nothing Then
                                    '"=null"
                                Else
                                    strValue = valueConverter.Invoke(value.ToString())
                                End If
                            Else
                                ' An absent name stays as written when skipAbsentValues is set;
                                ' otherwise the inline default, if any, is inserted verbatim
                                ' without conversion.
                                If skipAbsentValues Then
                                    '{...}
                                    continueFor = True
                                ElseIf equalSignIndex > 0 AndAlso equalSignIndex < braceRight Then
                                    equalSignIndex += 1
                                    strValue = contents.Substring(equalSignIndex, braceRight - equalSignIndex)
                                End If
                            End If
                        Else
                            ' Without a values dictionary, every name counts as absent.
                            If skipAbsentValues Then
                                '{...}
                                continueFor = True
                            ElseIf equalSignIndex > 0 AndAlso equalSignIndex < braceRight Then
                                equalSignIndex += 1
                                strValue = contents.Substring(equalSignIndex, braceRight - equalSignIndex)
                            End If
                        End If

                        If continueFor Then
                            '{$page}
                        ElseIf String.IsNullOrEmpty(strValue) Then
                            '=&
                            c = contents(startBrace - 1)
                            ' An empty value in a "key={key}" pair is removed together with its
                            ' key by walking back to the delimiter in front of the key.
                            If c = "=" Then
                                '{...}= => ''=
                                For j As Integer = startBrace - 2 To 0 Step -1
                                    c = contents(j)
                                    If c = "&"c OrElse c = ";"c Then
                                        'key1='value1'&key2={key2}&key3='value3' => key1='value1'&'value3'
                                        If braceRight + 1 = endLineIndex OrElse contents(braceRight + 1) = c Then
                                            ' With "?a=1&b={b}&c=3" and b empty, the start moves
                                            ' to the "&" before b and "&b={b}" is removed, giving
                                            ' "?a=1&c=3"; this happens only when the token ends
                                            ' the line or is followed by the same delimiter.
                                            startBrace = j
                                        End If
                                        Exit For
                                    ElseIf c = "?"c Then
                                        'key1='value1'&key2={key2}&key3='value3' => key1='value1'&'value3'
                                        If braceRight + 1 = endLineIndex Then
                                            ' After "?", a token at the end of the line takes
                                            ' "?b={b}" with it.
                                            startBrace = j
                                        ElseIf contents(braceRight + 1) = "&" Then
                                            ' If "&" follows, the start moves just past "?" and
                                            ' the end takes the "&", so "?b={b}&c=3" becomes
                                            ' "?c=3".
                                            startBrace = j + 1
                                            braceRight += 1
                                        End If
                                        Exit For
                                    ElseIf c = " "c OrElse c = "("c OrElse c = ","c Then
                                        ' A space, "(" or "," before the key ends the walk, so
                                        ' only the token is removed and "key=" stays.
                                        Exit For
                                    End If
                                Next
                            End If
                            ' The removed span runs from the possibly adjusted start to the
                            ' closing brace, inclusive.
                            newContents.Remove(startBrace, braceRight - startBrace + 1) '{..}
                        Else
                            newContents.Remove(startBrace, braceRight - startBrace + 1) '{..}
                            newContents.Insert(startBrace, strValue)
                        End If
                    End If
                End If
                ' The next search starts left of the adjusted start, so braces inside a removed
                ' key are never visited.
                lastStartIndex = startBrace
                startBrace = If(startBrace > 0, contents.LastIndexOf("{"c, startBrace - 1), -1)
            End While
            Return newContents.ToString()
        End Function

        ''' <summary>
        ''' Formats a value as an SQL literal. Nothing gives NULL, strings are wrapped in single
        ''' quotes with inner quotes doubled ("it's" becomes 'it''s'), Booleans become 1 or 0,
        ''' DateTime uses an invariant yyyy-MM-dd HH:mm:ss pattern in quotes, and a Guid is quoted.
        ''' Other values fall back to ToString(), which for numbers follows the current culture.
        ''' </summary>
        Friend Shared Function GetSqlValue(value As Object) As String
            If value Is Nothing Then
                Return "NULL"
            End If
            If TypeOf value Is String Then
                Return "'" & CStr(value).Replace("'", "''") & "'"
            End If
            If TypeOf value Is Boolean Then
                Return If(CBool(value), "1", "0")
            End If
            If TypeOf value Is DateTime Then
                Return CDate(value).ToString("'\''yyyy'-'MM'-'dd HH':'mm':'ss'\''", CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Guid Then
                Return "'" & value.ToString() & "'"
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' Formats a value as a JSON literal. The backslash is escaped first so that backslashes
        ''' added by later replacements are not doubled; "/", quote, CR, LF, form feed and tab are
        ''' escaped too. Booleans are lowercase, DateTime is quoted in yyyy-MM-ddTHH:mm:ss form
        ''' without a time zone, a Guid is quoted, and other values use ToString().
        ''' </summary>
        Friend Shared Function GetJsonValue(value As Object) As String
            If value Is Nothing Then
                Return "null"
            End If
            If TypeOf value Is String Then
                Return """" & CStr(value).Replace("\", "\\").Replace("/", "\/").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbFormFeed, "\f").Replace(vbTab, "\t") & """"
            End If
            If TypeOf value Is Boolean Then
                Return If(CBool(value), "true", "false")
            End If
            If TypeOf value Is DateTime Then
                Return CDate(value).ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'", CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Guid Then
                Return """" & value.ToString() & """"
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' Formats a value in a syntax with double-quoted strings (inner quotes doubled), True or
        ''' False, and dates between "#" in M/d/yyyy form; Nothing yields Nothing.
        ''' </summary>
        Friend Shared Function GetMacroValue(value As Object) As String
            If value Is Nothing Then
                Return Nothing
            ElseIf TypeOf value Is String Then
                Dim str As String = CStr(value)
                If String.IsNullOrEmpty(str) Then
                    Return """"""
                Else
                    Return """" & str.Replace("""", """""") & """"
                End If
            ElseIf TypeOf value Is Boolean Then
                Return If(CBool(value), "True", "False")
            ElseIf TypeOf value Is DateTime Then
                Dim dt As DateTime = CDate(value)
                ' The time part is written only when the value is not exactly midnight.
                If dt = dt.Date Then
                    Return dt.ToString("'#'M/d/yyyy'#'", CultureInfo.InvariantCulture)
                End If
                Return dt.ToString("'#'M/d/yyyy' 'HH':'mm':'ss'#'", CultureInfo.InvariantCulture)
            ElseIf TypeOf value Is Guid Then
                Return """" & value.ToString() & """"
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' Escapes a value for insertion inside a literal whose quotes the template already
        ''' supplies. Strings get their single quotes doubled but no surrounding quotes, Booleans
        ''' become lowercase true or false, and a Guid or other value uses ToString(); Nothing
        ''' yields Nothing.
        ''' </summary>
        Friend Shared Function GetRawValue(value As Object) As String
            If value Is Nothing Then
                Return Nothing
            End If
            If TypeOf value Is String Then
                Return CStr(value).Replace("'", "''")
            End If
            If TypeOf value Is Boolean Then
                Return If(CBool(value), "true", "false")
            End If
            If TypeOf value Is DateTime Then
                Return CDate(value).ToString("''''yyyy'-'MM'-'dd HH':'mm':'ss''''", CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Guid Then
                Return value.ToString()
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' URI-escapes the ToString() text of a value; Nothing yields Nothing.
        ''' </summary>
        Friend Shared Function GetEscapeDataString(value As Object) As String
            If value Is Nothing Then
                Return Nothing
            End If
            Return Uri.EscapeDataString(value.ToString())
        End Function

        ''' <summary>
        ''' Identity converter for parameters that require a Func(Of String, String) when no
        ''' conversion is wanted.
        ''' </summary>
        Friend Shared Function GetValue(value As String) As String
            Return value
        End Function

        ''' <summary>
        ''' Reverse of GetEscapeDataString for extracted values; empty text and Nothing pass through
        ''' unchanged.
        ''' </summary>
        Friend Shared Function GetUnescapeDataString(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return value
            End If
            Return Uri.UnescapeDataString(value)
        End Function

        ''' <summary>
        ''' Returns the first whitespace-delimited word at or after index, so "  SELECT a" from 0
        ''' gives "SELECT"; Nothing when only whitespace remains.
        ''' </summary>
        Friend Shared Function GetFirstWord(s As String, index As Integer) As String
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If
            Dim len As Integer = s.Length
            Do While index < len
                If Not Char.IsWhiteSpace(s(index)) Then
                    Exit Do
                End If
                index += 1
            Loop
            If index = len Then
                Return Nothing
            Else
                Dim endIndex As Integer = index + 1
                Do While endIndex < len
                    If Char.IsWhiteSpace(s(endIndex)) Then
                        Exit Do
                    End If
                    endIndex += 1
                Loop
                Return s.Substring(index, endIndex - index)
            End If
        End Function

        ''' <summary>
        ''' Returns the index of the first "http" that StartsWithHttp accepts, or -1; a candidate
        ''' with fewer than 7 characters left ends the search.
        ''' </summary>
        Friend Shared Function GetUrlStartIndex(url As String) As Integer
            If String.IsNullOrEmpty(url) Then
                Return -1
            End If
            Dim index As Integer = url.IndexOf("http", StringComparison.Ordinal)
            While index >= 0
                If index + 7 > url.Length Then
                    Return -1
                End If
                If StartsWithHttp(url, index) Then
                    Return index
                End If
                ' Resumes the search just past the rejected candidate.
                index = url.IndexOf("http", index + 5, StringComparison.Ordinal)
            End While
            Return -1
        End Function

        Friend Shared Function GetUrlLineEndIndex(url As String, startIndex As Integer) As Integer
            If String.IsNullOrEmpty(url) Then
                Return -1
            End If
            Dim index As Integer = url.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, startIndex)
            If index < 0 Then
                index = url.Length
            End If
            While Char.IsWhiteSpace(url(index - 1))
                index -= 1
            End While
            If EndsWithHttpVersion(url, index) Then
                '"http..HTTP/1.1"
                index -= 9
                While Char.IsWhiteSpace(url(index - 1))
                    index -= 1
                End While
            End If
            Return index
        End Function

        Friend Shared Function StartsWithHttp(s As String, index As Integer) As Boolean
            'based on RFC Full URI = scheme:[//[userinfo@]host[:port]]path[?query][#fragment]
            If String.IsNullOrEmpty(s) Then
                Return False
            End If
            If index + 7 > s.Length Then 'http://_
                Return False
            End If
            Dim pos As Integer = index
            If s(pos + 4) = ":"c Then
                ')http(:)//
                If s(pos + 5) <> "/"c Then
                    Return False
                End If
            ElseIf s(pos + 4) = "s"c Then
                ')https(:)//
                If s(pos + 5) <> ":"c OrElse s(pos + 7) <> "/"c Then
                    Return False
                End If
            End If
            If s(pos + 6) <> "/"c OrElse s(pos) <> "h"c OrElse s(pos + 1) <> "t"c OrElse s(pos + 2) <> "t"c OrElse s(pos + 3) <> "p"c Then
                '(h)ttp(s):(/)/
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Compares the 9 characters before endIndex with the shape of " HTTP/1.1" by testing the
        ''' space, "H", "/", "." and the final "1".
        ''' </summary>
        Friend Shared Function EndsWithHttpVersion(s As String, endIndex As Integer) As Boolean
            If endIndex > 8 AndAlso s(endIndex - 9) = " "c AndAlso s(endIndex - 8) = "H"c AndAlso s(endIndex - 1) = "1" AndAlso s(endIndex - 2) = "." AndAlso s(endIndex - 4) = "/" Then
                '" HTTP/1.1"
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Walks back from endIndex over whitespace and reports whether "DECLARE", in any case,
        ''' ends at the first non-space character; the test on the last letter avoids building a
        ''' substring in the common case.
        ''' </summary>
        Friend Shared Function EndsWithDeclare(s As String, endIndex As Integer) As Boolean
            While endIndex > 0 And Char.IsWhiteSpace(s(endIndex))
                endIndex -= 1
            End While
            If endIndex < 6 Then
                Return False
            End If
            If s(endIndex) <> "E"c AndAlso s(endIndex) <> "e"c Then
                Return False
            End If
            'DECLARE
            Return String.Equals(s.Substring(endIndex - 6, 7), "DECLARE", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' True when the first word is SELECT in any case; empty or blank text gives False.
        ''' </summary>
        Friend Shared Function StartsWithSelect(s As String) As Boolean
            Dim s1 As String = GetFirstWord(s, 0)
            Return String.Equals(s1, "SELECT", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
