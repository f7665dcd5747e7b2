Imports System.Runtime.InteropServices
Imports System.Text
Imports Galtario.Data.SqlHelper.Core

Namespace Data.SqlHelper
    ''' <summary>
    ''' Stateless helpers for web request commands; every member is Shared and the private
    ''' constructor stops instances being made.
    ''' </summary>
    Friend NotInheritable Class HttpParser

#Region "Url Tests"
        ''' <summary>
        ''' Verifies if the <paramref name="value" /> is a valid http command (url or message).
        ''' </summary>
        ''' <param name="value">Value to check</param>
        Friend Shared Function IsHttpCommand(value As String) As Boolean
            Return HttpCommand.IsHttpCommand(value)
        End Function

        ''' <summary>
        ''' Verifies if the <paramref name="value" /> is a valid http message (url, parameters, headers and a body).
        ''' </summary>
        ''' <param name="value">Value to check</param>
        Friend Shared Function IsHttpMessage(value As String) As Boolean
            Return HttpCommand.IsHttpMessage(value)
        End Function

        ''' <summary>
        ''' Verifies if the <paramref name="value" /> is a valid http command url.
        ''' </summary>
        ''' <param name="value">Value to check</param>
        Friend Shared Function IsValidUrl(value As String) As Boolean
            ' Only text starting with lowercase "http:/" or "https:/" is handed to Uri, so
            ' relative paths and other schemes are rejected before parsing.
            If Not StartsAsUrl(value) Then Return False
            Try
                ' A Uri constructor never returns Nothing, so the result rests on the two caught
                ' exceptions; any other exception propagates to the caller.
                If New Uri(value) Is Nothing Then Return False
            Catch e As ArgumentNullException
                Return False
            Catch e As UriFormatException
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Verifies if the <paramref name="value" /> starts with a web protocol.
        ''' </summary>
        ''' <param name="value">Value to check</param>
        Friend Shared Function StartsAsUrl(value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length < 7 Then Return False
            If value(6) <> "/"c OrElse value(0) <> "h"c OrElse value(1) <> "t"c OrElse value(2) <> "t"c _
                    OrElse value(3) <> "p"c Then Return False
            If value(4) = "s"c AndAlso value.Length > 7 Then
                Return value(5) = ":"c AndAlso value(7) = "/"c
            Else
                Return value(4) = ":"c AndAlso value(5) = "/"c
            End If
        End Function

        ''' <summary>
        ''' Verifies if the <paramref name="value" /> starts with "mailto:".
        ''' </summary>
        ''' <param name="value">Value to check</param>
        Friend Shared Function StartsAsMailTo(value As String) As Boolean
            ' The comparison is ordinal, so "MAILTO:" does not match.
            Return Not String.IsNullOrEmpty(value) AndAlso
                value.StartsWith("mailto:", StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Extracts the url without the query string and command parameters.
        ''' </summary>
        ''' <param name="url">Full url, select statement, message or mailto object.</param>
        Friend Shared Function ExtractUrl(url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            Dim index As Int32 = CoreParser.GetUrlStartIndex(url)
            If index < 0 Then Return Nothing

            ' A URL that does not start at position 0 is looked for inside a SELECT statement's
            ' query object. Any other leading text keeps the index found in the full string.
            If index > 0 Then
                Dim word As String = CoreParser.GetFirstWord(url, 0)
                If String.Equals(word, "SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Dim parser As New SelectParser(url, False)
                    index = CoreParser.GetUrlStartIndex(parser.QueryObject)
                    If index < 0 Then Return Nothing
                    url = parser.QueryObject
                End If
            End If

            Dim i As Int32 = url.IndexOfAny(New Char() {"?"c, ";"c, "#"c, " "c, Chr(34), "]"c, ControlChars.Cr,
                ControlChars.Lf}, index)
            ' With no terminator, the rest of the text from the start index is taken.
            If i > 0 Then
                Return url.Substring(index, i - index)
            ElseIf index > 0 Then
                Return url.Substring(index)
            Else
                Return url
            End If
        End Function
#End Region

#Region "Constructors"
        Private Sub New()
            ' Private constructor forbids creation of objects of this class
        End Sub
#End Region

#Region "Named Parameters"
        ''' <summary>
        ''' This only checks that a '{' is followed later by a '}'. The text between them is not
        ''' validated.
        ''' </summary>
        Private Shared Function HasNamedParameters(url As String) As Boolean
            If String.IsNullOrEmpty(url) Then Return False
            Dim openBracket As Int32 = url.IndexOf("{"c)
            If openBracket < 0 Then Return False
            Dim closeBracket As Int32 = url.IndexOf("}"c, openBracket + 1)
            Return closeBracket > 0
        End Function

        ''' <summary>
        ''' Gets the list of urls, appropriate to insert into a master url and a parameters name/value collection.
        ''' </summary>
        ''' <param name="url">Data url format or connecting string.</param>
        ''' <param name="parameterNames">The list of parameter names collected from the data url format and the connections string.</param>
        ''' <param name="defaultValues">Will receive parameter value collected from the connections string.</param>
        Friend Shared Sub ExtractParameterNames(url As String, parameterNames As IList(Of String),
                defaultValues As IDictionary(Of String, String))
            ' url may be empty or unparsable; in that case the list is left untouched. Names are
            ' appended in a fixed order: select fields, URL, parameters, headers, body, WHERE
            ' clause. Repeated names are not removed.
            If parameterNames Is Nothing Then Throw New ArgumentNullException(NameOf(parameterNames))
            Dim command As New HttpCommand(url)
            If command.Parsed = False Then Return

            ' Adding select fields.
            If command.SelectParser IsNot Nothing AndAlso command.SelectParser.Columns IsNot Nothing Then
                For Each field As String In command.SelectParser.Columns
                    ' A bare "@" column is skipped; "@id" adds "id".
                    If Not String.IsNullOrEmpty(field) AndAlso field.Length > 1 AndAlso
                            field(0) = "@" Then
                        parameterNames.Add(field.Substring(1))
                    End If
                Next
            End If

            ' Adding query parameters.
            If HasNamedParameters(command.Url) Then
                CoreParser.ExtractCurlyParameterNames(command.Url, parameterNames, defaultValues)
                ' "$page" is dropped only when the names come from curly placeholders in the URL,
                ' not from a raw query string.
                RemoveSpecialParameters(parameterNames)
            Else
                ' Without placeholders, each "name=value" pair of the query string is collected.
                ' Values are unescaped, split on '&' and '='.
                CoreParser.ExtractRawParameters(command.Query, parameterNames, defaultValues, New Char() {"&"c}, "="c,
                    AddressOf CoreParser.GetUnescapeDataString)
            End If

            If HasNamedParameters(command.Parameters) Then
                CoreParser.ExtractCurlyParameterNames(command.Parameters, parameterNames, defaultValues)
            End If

            If String.IsNullOrEmpty(command.Headers) Then
                ' Do nothing
            ElseIf HasNamedParameters(command.Headers) Then
                CoreParser.ExtractCurlyParameterNames(command.Headers, parameterNames, defaultValues)
            End If

            ' Body is optional. A Nothing body makes the condition Nothing, which If treats as
            ' False. An '@' only at the first character does not trigger extraction.
            If command.Body?.IndexOf("@"c) > 0 Then
                CoreParser.ExtractAtParameterNames(command.Body, parameterNames, defaultValues)
            End If

            If command.SelectParser IsNot Nothing Then CoreParser.ExtractAtParameterNames(command.SelectParser.Where,
                parameterNames, defaultValues)
        End Sub

        Private Shared Sub RemoveSpecialParameters(parameterNames As IList(Of String))
            ' The loop bound is evaluated once, so the loop must stop right after RemoveAt to
            ' avoid indexing past the shortened list. Only the first "$page" is removed.
            For i As Int32 = 0 To parameterNames.Count - 1
                If String.Equals(parameterNames(i), "$page",
                        StringComparison.OrdinalIgnoreCase) Then
                    parameterNames.RemoveAt(i)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Extracts actual parameter values from the actual url and adds them into the values collection.
        ''' </summary>
        ''' <param name="urlFormat">Url format.</param>
        ''' <param name="url">Actual url.</param>
        ''' <param name="values">Dictionary receiving values collected by parameter names.</param>
        Friend Shared Sub ExtractActualParameterValues(urlFormat As String, url As String,
                values As IDictionary(Of String, String))
            ' Both texts must parse, or values is left unchanged. The format decides which
            ' sections are read; the values are taken from the same section of the actual command.
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            Dim format As New HttpCommand(urlFormat)
            If format.Parsed = False Then Return
            Dim actual As New HttpCommand(url)
            If actual.Parsed = False Then Return

            ' Processing select fields.
            If format.SelectParser IsNot Nothing AndAlso actual.SelectParser IsNot Nothing Then
                CoreParser.ExpandActualSelectFieldParameters(format.SelectParser.Columns, actual.SelectParser.Columns,
                    values, AddressOf CoreParser.GetValue)
            End If

            If HasNamedParameters(format.Url) Then
                CoreParser.ExtractActualCurlyParameterValues(format.Url, actual.Url, values,
                    AddressOf CoreParser.GetUnescapeDataString)
                ' Removes the "$page" value that the select field step may have added.
                values.Remove("$page") ' Removing page value arrived from select parser
            Else
                ' The collected names are thrown away; only the values dictionary matters here.
                Dim parameterNames As New List(Of String)
                CoreParser.ExtractRawParameters(actual.Query, parameterNames, values, New Char() {"&"c}, "="c,
                    AddressOf CoreParser.GetUnescapeDataString)
            End If

            If HasNamedParameters(format.Parameters) Then
                CoreParser.ExtractActualCurlyParameterValues(format.Parameters, actual.Parameters, values,
                    AddressOf CoreParser.GetValue)
            End If

            If HasNamedParameters(format.Headers) Then
                CoreParser.ExtractActualCurlyParameterValues(format.Headers, actual.Headers, values,
                    AddressOf CoreParser.GetValue)
            End If

            If format.Body?.IndexOf("@"c) > 0 Then
                CoreParser.ExtractActualParameterValues(format.Body, actual.Body, values, AddressOf CoreParser.GetValue,
                    CoreParser.AtParameterRegex)
            End If

            If format.SelectParser IsNot Nothing AndAlso actual.SelectParser IsNot Nothing Then
                CoreParser.ExtractActualParameterValues(format.SelectParser.Where, actual.SelectParser.Where,
                    values, AddressOf CoreParser.GetValue, CoreParser.AtParameterRegex)
            End If
        End Sub

        ''' <summary>
        ''' Expands named parameters in the url the function applies one of format: JSON, URL or HTML encoding
        ''' depending on the type of the value.
        ''' </summary>
        ''' <param name="url">Url to process.</param>
        ''' <param name="values">Values dictionary.</param>
        ''' <returns>Expanded url.</returns>
        Friend Shared Function ExpandHttpQuery(url As String, values As IDictionary(Of String, Object)) As String
            Return ExpandHttpQuery(url, values, False)
        End Function

        ''' <summary>
        ''' Expands named parameters in the url the function applies one of format: JSON, URL or HTML encoding
        ''' depending on the type of the value.
        ''' </summary>
        ''' <param name="url">Url to process.</param>
        ''' <param name="values">Values dictionary.</param>
        ''' <param name="skipAbsentValues">Indicates that missing values should be skipped.</param>
        ''' <returns>Expanded url.</returns>
        Friend Shared Function ExpandHttpQuery(url As String, values As IDictionary(Of String, Object),
                skipAbsentValues As Boolean) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            ' Text before the first ';' is the URL and goes through GetEscapeDataString. The ';'
            ' and everything after it are command parameters and take raw values.
            Dim index As Int32 = url.IndexOf(";"c)
            If index < 0 OrElse values Is Nothing Then
                Return CoreParser.ExpandUrlCurlyParameters(url, values, AddressOf CoreParser.GetEscapeDataString,
                    skipAbsentValues)
            Else
                Return CoreParser.ExpandUrlCurlyParameters(url.Substring(0, index), values,
                    AddressOf CoreParser.GetEscapeDataString, skipAbsentValues) &
                    CoreParser.ExpandUrlCurlyParameters(url.Substring(index), values, AddressOf CoreParser.GetRawValue,
                    skipAbsentValues)
            End If
        End Function

        ''' <summary>
        ''' Builds a query applying values into parameters.
        ''' </summary>
        ''' <param name="url">URL command.</param>
        ''' <param name="values">Values dictionary.</param>
        Friend Shared Function BuildQuery(url As String, values As IDictionary(Of String, Object)) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            ' A missing values dictionary or an unparsable command returns the input unchanged.
            If values Is Nothing Then Return url

            Dim command As New HttpCommand(url)
            If Not command.Parsed Then Return url

            Dim fields As String = Nothing
            Dim fieldsObj As Object = Nothing
            If values IsNot Nothing AndAlso values.TryGetValue("$select_fields_quoted", fieldsObj) AndAlso
                    fieldsObj IsNot Nothing Then fields = fieldsObj.ToString

            ' Each section is substituted by text search on the whole command. Every occurrence of
            ' the section text is replaced, not only the one at the section's position.
            Dim builder As New StringBuilder(url)

            ' Processing url
            Dim s As String
            ' Curly placeholders in the URL take precedence. A raw query string is expanded only
            ' when the URL has none.
            If HasNamedParameters(command.Url) Then
                s = CoreParser.ExpandUrlCurlyParameters(command.Url, values, AddressOf CoreParser.GetEscapeDataString,
                    False)
                builder.Replace(command.Url, s)
            ElseIf Not String.IsNullOrEmpty(command.Query) Then
                s = CoreParser.ExpandRawParameters(command.Query, values, AddressOf CoreParser.GetEscapeDataString,
                    New Char() {"&"c}, "="c)
                builder.Replace(command.Query, s)
            End If

            ' Expanding parameters.
            If HasNamedParameters(command.Parameters) Then
                s = CoreParser.ExpandUrlCurlyParameters(command.Parameters, values, AddressOf CoreParser.GetRawValue,
                    False)
                builder.Replace(command.Parameters, s)
            End If

            ' Expanding headers.
            If HasNamedParameters(command.Headers) Then
                s = CoreParser.ExpandUrlCurlyParameters(command.Headers, values, AddressOf CoreParser.GetRawValue,
                    False)
                builder.Replace(command.Headers, s)
            End If

            If Not String.IsNullOrEmpty(command.Body) Then
                ' A body starting with '{' or '[' is treated as JSON, so values go in as JSON
                ' literals. Any other body takes raw values.
                Dim isJson As Boolean = command.Body(0) = "{"c OrElse command.Body(0) = "["c
                Dim convertBody As Func(Of Object, String)
                If isJson Then
                    convertBody = AddressOf CoreParser.GetJsonValue
                Else
                    convertBody = AddressOf CoreParser.GetRawValue
                End If
                builder.Replace(command.Body, CoreParser.ExpandAtParameters(command.Body, values, convertBody))
                ' This runs on the whole command, not only the body, so any "[null]" elsewhere
                ' also becomes "[]".
                If isJson Then builder.Replace("[null]", "[]")
            End If

            ' Processing select fields.
            If command.SelectParser IsNot Nothing Then
                ' The prefix before the message holds the select list. A '*' or '@' found here may
                ' belong to other text, so the flags are recomputed from the parsed columns.
                Dim allFieldsOrFieldsParam As String = url.Substring(0, command.MessageStart)
                Dim allFields As Boolean = allFieldsOrFieldsParam.IndexOf("*"c) > 0
                Dim fieldsParam As Boolean = allFieldsOrFieldsParam.IndexOf("@"c) > 0
                If allFields OrElse fieldsParam Then
                    allFields = False
                    fieldsParam = False
                    For Each item As String In command.SelectParser.Columns
                        If String.Equals(item, "*", StringComparison.Ordinal) Then
                            allFields = True
                            ' Stop early only once both a '*' column and an '@' column have been
                            ' seen.
                            If fieldsParam Then Exit For
                        ElseIf item(0) = "@"c Then
                            fieldsParam = True
                        End If
                    Next
                End If

                If allFields OrElse fieldsParam Then
                    ' The quoted field list replaces '*' only when there is a '*' column and
                    ' "$select_fields_quoted" is non-empty. Replace swaps every '*' in the prefix.
                    If Not allFields OrElse String.IsNullOrEmpty(fields) Then
                        s = allFieldsOrFieldsParam
                    Else
                        s = allFieldsOrFieldsParam.Replace("*", fields)
                    End If
                    s = CoreParser.ExpandAtParameters(s, values, AddressOf CoreParser.GetSqlValue)
                    builder.Replace(allFieldsOrFieldsParam, s)
                End If
            End If

            If command.SelectParser IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.SelectParser.Where) Then
                s = CoreParser.ExpandAtParameters(command.SelectParser.Where, values, AddressOf CoreParser.GetSqlValue)
                builder.Replace(command.SelectParser.Where, s)
            End If

            ' Query object does not contain spaces and should be delimited by square brackets.
            s = builder.ToString
            If command.SelectParser Is Nothing AndAlso Not String.IsNullOrEmpty(fields) Then _
                s = "SELECT " & fields & " FROM [" &
                    If(s.IndexOf("]") < 0, s, s.Replace("]", "]]")) & "]"

            Return s
        End Function
#End Region

#Region "Raw Parameters"
        ''' <summary>
        ''' Gets URL query parameters or empty set.
        ''' </summary>
        ''' <param name="url">URL to parse.</param>
        Friend Shared Function GetUrlRawObjectParameters(url As String) As IDictionary(Of String, Object)
            ' Keys are case-insensitive, so "A=1&a=2" leaves one entry holding "2".
            Dim result As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ExtractUrlRawParameters(url, result)
            Return result
        End Function

        ''' <summary>
        ''' Gets URL query parameters or empty set.
        ''' </summary>
        ''' <param name="url">URL to parse.</param>
        Friend Shared Function GetUrlRawParameters(url As String) As IDictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ExtractUrlRawParameters(url, result)
            Return result
        End Function

        ''' <summary>
        ''' Extracts query parameters from the url.
        ''' </summary>
        ''' <param name="url">URL to parse.</param>
        ''' <param name="values">Generic dictionary receiving values.</param>
        Private Shared Sub ExtractUrlRawParameters(Of T As Class)(url As String, values As IDictionary(Of String, T))
            ' Only the text between the first '?' and the next '#' is read. A URL without '?' adds
            ' nothing.
            If String.IsNullOrEmpty(url) Then Return
            Dim i As Int32 = url.IndexOf("?"c)
            If i < 0 Then Return
            i += 1
            Dim j As Int32 = url.IndexOf("#"c, i)

            Dim s As String
            If j < 0 Then
                s = url.Substring(i)
            Else
                s = url.Substring(i, j - i)
            End If

            ' Empty pairs from "&&" are dropped. A pair is kept only if '=' is neither its first
            ' nor its last character.
            Dim items As String() = s.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each item As String In items
                i = item.IndexOf("=")
                ' For example, "?a=1&b=&=x&c=%20" adds a="1" and c=" ". Later duplicates overwrite
                ' earlier ones. For String and Object targets the TryCast always succeeds.
                If i > 0 AndAlso i < item.Length - 1 Then _
                    values(item.Substring(0, i)) = TryCast(CObj(Uri.UnescapeDataString(item.Substring(i + 1))), T)
            Next
        End Sub
#End Region

#Region "Set Parameter"
        ''' <summary>
        ''' Set command specific parameter into the url. Valid parameter names are in the list of <see
        ''' cref="SqlParser.PropertyNames"/>. If <paramref name="overwrite" /> is <b>True</b> the parameter will be
        ''' added if it's not in the url or updated if it is. If <paramref name="overwrite" /> is <b>False</b> no
        ''' update will happen and the original url will be returned. <paramref name="value" /> cannot be
        ''' <b>Null</b> (<b>Nothing</b>) or empty. It cannot be empty but the pair name/value will be <b>removed</b>.
        ''' </summary>
        ''' <param name="url">Original sql command url.</param>
        ''' <param name="name">Parameter name.</param>
        ''' <param name="value">New parameter value.</param>
        ''' <param name="overwrite">If <b>True</b> existing parameter will be updated.</param>
        Friend Shared Function SetParserParameter(url As String, name As String, value As String,
                overwrite As Boolean) As String
            ' Valid url start with 'http:' or 'https:'.
            If String.IsNullOrEmpty(url) Then Return Nothing

            ' Command parameters follow the first ';'. Without one there is nothing to update or
            ' remove, so an empty value returns the URL unchanged.
            Dim semicolonIndex As Int32 = url.IndexOf(";"c)
            Dim paramIndex As Int32 = -1
            If semicolonIndex < 0 Then
                If String.IsNullOrEmpty(value) Then Return url
            Else
                ' Url has command parameters.
                paramIndex = url.IndexOf(name, semicolonIndex, StringComparison.OrdinalIgnoreCase)
                ' A match must sit right after a ';' and right before '='. This keeps "id" from
                ' matching inside "userid=".
                If paramIndex > 0 AndAlso url(paramIndex - 1) = ";" AndAlso url(paramIndex + name.Length) = "=" Then
                    ' Parameter was found.
                    If Not overwrite Then Return url

                    ' A parameter value ends at the next ';', at a space, or at the end of the
                    ' text.
                    Dim j As Int32 = url.IndexOfAny(New Char() {";"c, " "c}, paramIndex)
                    If j < 0 Then j = url.Length

                    Dim startIndex As Int32 = paramIndex + name.Length + 1
                    If String.Equals(url.Substring(startIndex, j - startIndex), value, StringComparison.Ordinal) Then _
                        Return url
                    If String.IsNullOrEmpty(value) Then Return url.Remove(paramIndex - 1, j - paramIndex + 1)

                    Return url.Remove(startIndex, j - startIndex).Insert(startIndex, value)
                End If

                If paramIndex < 0 AndAlso String.IsNullOrEmpty(value) Then Return url
            End If

            ' As parameter was not found we should insert it.
            ' Insert new param at the end ot the queryhttp.
            Dim marginIndex As Int32 = CoreParser.GetUrlStartIndex(url)
            If marginIndex < 0 Then Return url
            ' When the URL is embedded in a larger command, only its URL-and-parameters part is
            ' rewritten, and the result is substituted back into the command.
            If marginIndex > 0 Then
                ' Parsing select statement.
                Dim parser As New HttpCommand(url)
                If parser.Parsed = False Then Return url
                Dim urlAndParameters As String = SetParserParameter(parser.UrlAndParameters, name, value, overwrite)
                If Not String.Equals(parser.UrlAndParameters, urlAndParameters, StringComparison.Ordinal) _
                    Then Return url.Replace(parser.UrlAndParameters, urlAndParameters)
                Return url
            End If

            Dim lineEndIndex As Int32 = CoreParser.GetUrlLineEndIndex(url, 0)
            ' A new pair is placed at the end of the first line, so any following lines stay below
            ' it.
            If semicolonIndex < 0 OrElse semicolonIndex > lineEndIndex OrElse paramIndex < 0 OrElse
                    paramIndex > lineEndIndex Then
                If String.IsNullOrEmpty(value) Then Return url
                Dim newParam As String = If(String.IsNullOrEmpty(value), Nothing, ";" & name & "=" & value)
                If lineEndIndex = url.Length Then Return url & newParam
                Return url.Insert(lineEndIndex, newParam)
            End If

            ' Parameter was found and the url should be rewritten.
            Dim oldParams As String = url.Substring(semicolonIndex, lineEndIndex - semicolonIndex)
            Dim newParams As New StringBuilder(oldParams.Length)
            Dim found As Boolean = False
            ' The parameter list is rebuilt. The matched name takes the new or the old value, an
            ' empty value drops it, and other pairs without a value are dropped. Names and values
            ' are trimmed.
            For Each item As String In oldParams.Split(";"c)
                If String.IsNullOrEmpty(item) Then Continue For
                Dim ii As String() = item.Split("="c, 2)
                Dim parameter As String = ii(0).Trim
                If String.Equals(parameter, name, StringComparison.OrdinalIgnoreCase) Then
                    found = True
                    If String.IsNullOrEmpty(value) Then
                        ' The parameter has to be removed.
                        Continue For
                    End If
                    newParams.Append(";"c)
                    newParams.Append(name)
                    newParams.Append("="c)
                    If overwrite Then
                        newParams.Append(value)
                    Else
                        newParams.Append(ii(1).Trim)
                    End If
                ElseIf ii.Length > 1 AndAlso Not String.IsNullOrWhiteSpace(ii(1)) Then
                    newParams.Append(";"c)
                    newParams.Append(parameter)
                    newParams.Append("="c)
                    newParams.Append(ii(1).Trim)
                End If
            Next
            If Not found AndAlso Not String.IsNullOrEmpty(value) Then
                newParams.Append(";"c)
                newParams.Append(name)
                newParams.Append("="c)
                newParams.Append(value)
            End If
            ' Replace swaps every occurrence of the old parameter text in the URL.
            url = url.Replace(oldParams, newParams.ToString)

            Return url
        End Function
#End Region

    End Class
End Namespace
