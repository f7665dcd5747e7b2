' Drives an OAuth 2.0 token lifecycle over one string-keyed dictionary of settings and tokens, and
' wraps the Windows credential prompt. GetToken, RefreshToken and RevokeToken first check what the
' dictionary holds, then call the matching Make…Request method. That method fills a URL template
' and a form-body template from the dictionary and posts them through NetHelper.Download; the get
' and refresh paths then merge the JSON reply back into the same dictionary. Fields added only to
' fill a template are tracked in a removeFields list and stripped afterwards, so callers see only
' their settings and the returned values. SetRequestAuth, TokenExpired, PackConnectionString and
' the JSON getters later read that dictionary, and the valid_to written by UpdateValidTo is what
' TokenExpired checks.
Imports System.Net
Imports System.Runtime.InteropServices
Imports Galtario.Helpers

Namespace Data.WebAuth

    ''' <summary>
    ''' All members are Shared and work on the caller's dictionary, and the class has no fields, so
    ''' that dictionary is the only thing that carries tokens from one call to the next.
    ''' </summary>
    Friend Class CoreOAuth2
        ''' <summary>
        ''' Member names double as dictionary keys, as the Field.x.ToString lookups in UpdateValidTo
        ''' and MakeGetTokenRequest show, so renaming a member changes the key it reads and writes.
        ''' </summary>
        Friend Enum Field
            authorization_url_format
            get_token_url_format
            get_token_body_format
            refresh_token_url_format
            refresh_token_body_format
            revoke_token_url_format
            revoke_token_body_format
            authorization_url
            get_token_url
            refresh_token_url
            revoke_token_url

            response_type
            grant_type

            client_id
            client_secret
            redirect_uri
            redirect_uris

            scope
            [error]
            code
            access_token
            refresh_token

            token_type
            expires_in
            valid_to

            authorization_fields
            token_fields
        End Enum

        ''' <summary>
        ''' Adds an Authorization header of the form "&lt;token_type&gt; &lt;access_token&gt;" when
        ''' an access token is stored; for example, no token_type and access_token abc give "Bearer
        ''' abc". Every path returns True, so a missing token leaves the request untouched instead
        ''' of failing it.
        ''' </summary>
        Friend Shared Function SetRequestAuth(request As HttpWebRequest, values As IDictionary(Of String, Object)) As Boolean
            ' Returns False if result of Refresh Token request is negative
            If values Is Nothing Then Return True

            Dim oaccess_token As Object = Nothing
            Dim otoken_type As Object = Nothing
            ' The key must exist and its value must not be Nothing; a stored Nothing token adds no
            ' header.
            If AuthParams.TryGetValue(Of Field)(values, Field.access_token, oaccess_token) AndAlso Not oaccess_token Is Nothing Then
                ' The Bearer default applies only when the token_type key is missing entirely.
                If Not AuthParams.TryGetValue(Of Field)(values, Field.token_type, otoken_type) Then
                    otoken_type = "Bearer"
                End If
                request.Headers.Item(HttpRequestHeader.Authorization) = $"{otoken_type.ToString} {oaccess_token.ToString}"
            End If

            Return True
        End Function

        ''' <summary>
        ''' A stored non-empty code skips the authorization step. Otherwise that step runs only when
        ''' an authorization URL or its template is set. With neither, the token request is sent
        ''' with whatever the dictionary already holds.
        ''' </summary>
        Friend Shared Function GetToken(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result of Get Token request is positive
            If AuthParams.HasNonEmptyValue(Of Field)(values, Field.code) Then
                'already authorized
            ElseIf AuthParams.HasNonEmptyValue(Of Field)(values, Field.authorization_url) OrElse AuthParams.HasNonEmptyValue(Of Field)(values, Field.authorization_url_format) Then
                ' A failed authorization step passes its message back, and no token request is
                ' made.
                If Not MakeAuthorizationRequest(values, message) Then Return False
            End If
            Return MakeGetTokenRequest(values, message)
        End Function

        ''' <summary>
        ''' A missing refresh_token key means nothing could be refreshed, so the token is reported
        ''' as not expired. Otherwise the token counts as expired unless valid_to is a Date or a
        ''' string in UpdateValidTo's exact pattern that lies more than 10 seconds ahead. A missing,
        ''' Nothing, unparsable or otherwise typed valid_to reports expired.
        ''' </summary>
        Friend Shared Function TokenExpired(values As IDictionary(Of String, Object)) As Boolean
            ' Returns True if token expired
            Dim refresh_token As String = Nothing
            If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token, refresh_token) Then Return False ' there is no refresh_token

            Dim ovalid_to As Object = Nothing
            If AuthParams.TryGetValue(Of Field)(values, Field.valid_to, ovalid_to) AndAlso Not ovalid_to Is Nothing Then
                ' The 10-second margin expires tokens slightly early. With valid_to 12:00:05 and
                ' now 11:59:50, the shifted time 12:00:00 is earlier, so the token is still valid.
                ' At 11:59:56 the shifted time is 12:00:06, which is not earlier, so the token is
                ' expired.
                If TypeOf ovalid_to Is Date Then
                    ' Waiting for dates in https://github.com/dotnet/corefx/issues/8756
                    ' "2016-06-01T03:41:00.000Z"
                    If Date.Compare(Date.Now.AddSeconds(10), CDate(ovalid_to)) < 0 Then Return False
                ElseIf TypeOf ovalid_to Is String Then
                    Dim result As DateTime
                    ' The pattern is the one UpdateValidTo writes: four-digit year, T separator,
                    ' milliseconds and a trailing Z. AssumeUniversal reads the text as UTC. Any
                    ' other shape fails the parse and falls through to the expired result.
                    If Date.TryParseExact(CStr(ovalid_to), "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, result) Then
                        If Date.Compare(Date.Now.AddSeconds(10), result) < 0 Then Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' With expiredOnly, a request is made only when TokenExpired reports True, which also
        ''' requires a refresh_token key. Without expiredOnly, only a non-empty refresh_token is
        ''' needed, so a still-valid token is refreshed anyway. Returning False without a request
        ''' leaves message unchanged.
        ''' </summary>
        Friend Shared Function RefreshToken(values As IDictionary(Of String, Object), expiredOnly As Boolean, ByRef message As String) As Boolean
            ' Returns True if result of Refresh Token request is positive
            If expiredOnly Then
                If Not TokenExpired(values) Then Return False
            ElseIf Not AuthParams.HasNonEmptyValue(Of Field)(values, Field.refresh_token) Then
                Return False
            End If

            Return MakeRefreshTokenRequest(values, message)
        End Function

        ''' <summary>
        ''' Passes the revoke result straight through; after a True result the token fields are gone
        ''' from values.
        ''' </summary>
        Friend Shared Function RevokeToken(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result of Revoke Token request is positive
            If Not MakeRevokeTokenRequest(values, message) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Builds the authorization URL from a template. While building, response_type defaults to
        ''' code and redirect_uri to the first of redirect_uris. After a complete build any stale
        ''' code and error are removed and message reports that interactive mode is not supported.
        ''' If a placeholder is missing, only the temporary defaults are taken out again and the
        ''' message lists the missing names.
        ''' </summary>
        Friend Shared Function MakeAuthorizationRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result is positive

            Dim removeFields = New List(Of Field)({Field.code, Field.error})

            ' The template is filled from values, which is why GetRedirectUri stores the chosen
            ' URI in the dictionary rather than only returning it.
            Dim redirect_uri = GetRedirectUri(values, removeFields)

            Dim authorization_url_format As String = Nothing
            Dim tresponse_type As String = Nothing

            If Not AuthParams.TryGetValue(Of Field)(values, Field.authorization_url_format, authorization_url_format) OrElse String.IsNullOrEmpty(authorization_url_format) Then
                ' With the default template, authorization_url A, scope S, client_id C,
                ' response_type code and redirect_uri R give
                ' A?scope=S&client_id=C&response_type=code&redirect_uri=R, with the values
                ' substituted by BuildRequest.
                authorization_url_format = "{authorization_url}?scope={scope}&client_id={client_id}&response_type={response_type}&redirect_uri={redirect_uri}"
            End If
            ' A stored response_type is kept even when empty; only a missing key gets the code
            ' default, which is then queued for removal.
            If Not AuthParams.TryGetValue(Of Field)(values, Field.response_type, tresponse_type) Then
                tresponse_type = "code"
                removeFields.Add(Field.response_type)
                AuthParams.SetValue(Of Field)(values, Field.response_type, tresponse_type)
            End If

            Dim notSpecifiedVariables = New HashSet(Of String)()
            Dim authorization_url = AuthParams.BuildRequest(authorization_url_format, values, notSpecifiedVariables)

            ' On failure only the two temporary defaults are removed; code and error stay as they
            ' were, so a later attempt still sees them.
            If notSpecifiedVariables.Count > 0 Then
                For Each tf As Field In {Field.redirect_uri, Field.response_type}
                    If removeFields.Contains(tf) Then AuthParams.RemoveValue(Of Field)(values, tf)
                Next
                message = "Not specified variables: " + String.Join(", ", notSpecifiedVariables)
                Return False
            End If

            ' Removal runs only after every placeholder was filled, clearing any previous code and
            ' error together with the temporary defaults.
            For Each tf As Field In removeFields
                AuthParams.RemoveValue(Of Field)(values, tf)
            Next

            Dim method As String = Nothing
            Dim fields As String = Nothing

            message = "Interactive mode not supported"

            Return False
        End Function

        ''' <summary>
        ''' Posts the token request and, on success, stores the reply and records in token_fields
        ''' which names belong to the token, so GetTokenJson and ClearToken can find them later. The
        ''' old access_token, refresh_token, error, valid_to and expires_in are removed as soon as
        ''' both templates are complete, before the POST. A failed POST therefore leaves no old
        ''' token behind.
        ''' </summary>
        Friend Shared Function MakeGetTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result is positive
            Dim removeFields = New List(Of Field)({
                                                  Field.access_token,
                                                  Field.refresh_token,
                                                  Field.error,
                                                  Field.valid_to,
                                                  Field.expires_in
                                                  }
                                                  )

            Dim redirect_uri = GetRedirectUri(values, removeFields)

            Dim get_token_url_format As String = Nothing
            Dim get_token_body_format As String = Nothing
            Dim grant_type As String = Nothing
            Dim ovalue As Object = Nothing

            ' grant_type defaults to authorization_code only when a code key is present. With
            ' neither key, grant_type ends up among the names reported as not specified.
            If Not AuthParams.TryGetValue(Of Field)(values, Field.grant_type, grant_type) Then
                If AuthParams.TryGetValue(Of Field)(values, Field.code, ovalue) Then
                    grant_type = "authorization_code"
                    removeFields.Add(Field.grant_type)
                    AuthParams.SetValue(Of Field)(values, Field.grant_type, grant_type)
                End If
            End If
            If Not AuthParams.TryGetValue(Of Field)(values, Field.get_token_url_format, get_token_url_format) OrElse String.IsNullOrEmpty(get_token_url_format) Then
                get_token_url_format = "{get_token_url}"
            End If
            If Not AuthParams.TryGetValue(Of Field)(values, Field.get_token_body_format, get_token_body_format) Then
                ' A '?' in the URL template means the parameters travel in the query, so no
                ' default body is made and the body template stays Nothing. For example,
                ' "{get_token_url}?code={code}" gets no body. A stored body template, even an
                ' empty one, always wins.
                If get_token_url_format.IndexOf("?"c) < 0 Then
                    get_token_body_format = "grant_type={grant_type}&client_id={client_id}&client_secret={client_secret}&redirect_uri={redirect_uri}&code={code}"
                End If
            End If

            Dim notSpecifiedVariables = New HashSet(Of String)()
            ' Both builds share one notSpecifiedVariables set, so the missing names from the URL
            ' and the body are reported together.
            Dim get_token_url = AuthParams.BuildRequest(get_token_url_format, values, notSpecifiedVariables)
            Dim get_token_body = AuthParams.BuildRequest(get_token_body_format, values, notSpecifiedVariables)

            If notSpecifiedVariables.Count > 0 Then
                ' On failure only the temporary redirect_uri and grant_type are removed; the
                ' previous token fields stay in place.
                For Each tf As Field In {Field.redirect_uri, Field.grant_type}
                    If removeFields.Contains(tf) Then AuthParams.RemoveValue(Of Field)(values, tf)
                Next
                message = "Not specified variables: " + String.Join(", ", notSpecifiedVariables)
                Return False
            End If

            For Each tf As Field In removeFields
                AuthParams.RemoveValue(Of Field)(values, tf)
            Next

            Dim smessage As String = Nothing

            ' Any status other than 200 returns the response text from Download as the message.
            Dim statusCode As Integer = NetHelper.Download(HttpMethod.POST, get_token_url, get_token_body, smessage)

            If statusCode <> HttpStatusCode.OK Then
                message = smessage
                Return False
            End If

            ' Parse the response
            Dim response = New Dictionary(Of String, Object)()
            ' The reply is parsed into its own dictionary first, so error and access_token can be
            ' checked before anything in values is overwritten.
            AuthParams.AppendJsonValues(response, smessage)

            ' Check if the request is correct
            If AuthParams.TryGetValue(Of Field)(response, Field.error, ovalue) Then
                ' An error field inside a 200 reply still counts as failure, and its value becomes
                ' the message.
                message = ovalue.ToString()
                Return False
            End If

            ' Check if the token exists in response ("access_token" is required)
            If Not AuthParams.TryGetValue(Of Field)(response, Field.access_token, ovalue) Then
                ' Without access_token the whole raw reply is returned as the message.
                message = smessage
                Return False
            End If

            ' An authorization code is used only once, so it is dropped once a token has been
            ' issued for it.
            AuthParams.RemoveValue(Of Field)(values, Field.code)

            Dim returnedFields = New List(Of String)()

            ' returnedFields starts with the authorization-step names that the reply does not
            ' repeat, leaving out code, which was just removed.
            If AuthParams.TryGetValue(Of Field)(values, Field.authorization_fields, ovalue) AndAlso TypeOf ovalue Is IList(Of String) Then
                Dim fields = DirectCast(ovalue, IList(Of String))

                For Each fieldName As String In fields
                    If Not AuthParams.ContainsKey(Of String)(response, fieldName) AndAlso Not String.Equals(fieldName, "code", StringComparison.OrdinalIgnoreCase) Then
                        returnedFields.Add(fieldName)
                    End If
                Next fieldName
            End If

            ' Correct and set ValidTo
            UpdateValidTo(response)

            ' Save response values into storage
            If Not response.ContainsKey(Field.valid_to.ToString) Then returnedFields.Add(Field.valid_to.ToString)

            ' By now UpdateValidTo has turned expires_in into valid_to inside the reply; for
            ' example, expires_in 3600 at 10:00:00.000 UTC gives a valid_to ending T11:00:00.000Z.
            ' That value is copied with the rest. Each reply key is added to the list and
            ' overwrites the same key in values.
            For Each pair In response
                returnedFields.Add(pair.Key)
                values.Item(pair.Key) = pair.Value
            Next

            ' Fields could be existed in previous request, we do not need to remove them

            If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, ovalue) AndAlso Not ovalue Is Nothing AndAlso TypeOf ovalue Is IList(Of String) Then
                ' Names from the previous token_fields that this reply does not repeat stay in the
                ' list, so ClearToken will still remove their values later.
                Dim fields = DirectCast(ovalue, IList(Of String))
                For Each fieldName As String In fields
                    If Not AuthParams.ContainsKey(Of String)(response, fieldName) AndAlso Not String.Equals(fieldName, "code", StringComparison.OrdinalIgnoreCase) Then
                        returnedFields.Add(fieldName)
                    End If
                Next fieldName
            End If

            ' This list replaces token_fields, and GetTokenJson serializes it while ClearToken
            ' removes it.
            AuthParams.SetValue(Of Field)(values, Field.token_fields, returnedFields)

            Return True
        End Function

        ''' <summary>
        ''' Posts the refresh request and merges the whole JSON reply straight into values, then
        ''' recomputes valid_to. Unlike the get-token path, token_fields is not updated and no old
        ''' token fields are cleared first. Keys that the reply leaves out, such as a refresh_token
        ''' it does not reissue, keep their earlier values.
        ''' </summary>
        Friend Shared Function MakeRefreshTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result is positive
            Dim removeFields = New List(Of Field)()

            Dim refresh_token_url_format As String = Nothing
            Dim refresh_token_body_format As String = Nothing
            Dim grant_type As String = Nothing

            ' A stored authorization_code grant, as the get-token step may leave, is swapped for
            ' refresh_token for this request; any other stored grant type is sent as it is.
            If Not AuthParams.TryGetValue(Of Field)(values, Field.grant_type, grant_type) OrElse String.Equals(grant_type, "authorization_code", StringComparison.OrdinalIgnoreCase) Then
                grant_type = "refresh_token"
                removeFields.Add(Field.grant_type)
                AuthParams.SetValue(Of Field)(values, Field.grant_type, grant_type)
            End If
            If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token_url_format, refresh_token_url_format) OrElse String.IsNullOrEmpty(refresh_token_url_format) Then
                refresh_token_url_format = "{refresh_token_url}"
            End If
            If Not AuthParams.TryGetValue(Of Field)(values, Field.refresh_token_body_format, refresh_token_body_format) Then
                If refresh_token_url_format.IndexOf("?"c) < 0 Then
                    refresh_token_body_format = "refresh_token={refresh_token}&client_id={client_id}&client_secret={client_secret}&grant_type={grant_type}"
                End If
            End If

            Dim notSpecifiedVariables = New HashSet(Of String)()
            Dim refresh_token_url = AuthParams.BuildRequest(refresh_token_url_format, values, notSpecifiedVariables)
            Dim refresh_token_body = AuthParams.BuildRequest(refresh_token_body_format, values, notSpecifiedVariables)

            ' The temporary grant_type is removed before the check, on success and on failure
            ' alike. If it replaced a stored authorization_code value, the key stays absent
            ' afterwards.
            For Each tf As Field In removeFields
                AuthParams.RemoveValue(Of Field)(values, tf)
            Next

            If notSpecifiedVariables.Count > 0 Then
                message = "Not specified variables: " + String.Join(", ", notSpecifiedVariables)
                Return False
            End If

            Dim resmessage As String = Nothing

            Dim statusCode As Integer = NetHelper.Download(HttpMethod.POST, refresh_token_url, refresh_token_body, resmessage)

            If statusCode <> HttpStatusCode.OK Then
                message = resmessage
                Return False
            End If

            ' Parse the response
            Dim response = New Dictionary(Of String, Object)()
            AuthParams.AppendJsonValues(response, resmessage)

            Dim ovalue As Object = Nothing
            ' Unlike the get-token path, an error key fails the refresh only when its value is not
            ' Nothing.
            If AuthParams.TryGetValue(Of Field)(response, Field.error, ovalue) AndAlso ovalue IsNot Nothing Then
                message = ovalue.ToString()
                Return False
            End If

            If Not AuthParams.TryGetValue(Of Field)(response, Field.access_token, ovalue) Then
                message = resmessage
                Return False
            End If

            ' The reply text is parsed a second time, now into values, once it has passed both
            ' checks; UpdateValidTo then recomputes valid_to from the expires_in held in values.
            AuthParams.AppendJsonValues(values, resmessage)

            ' Correct and set ValidTo
            UpdateValidTo(values)

            Return True
        End Function

        ''' <summary>
        ''' Requires a non-empty revoke_token_url_format; without one nothing is sent, False is
        ''' returned and message is left unchanged. The token={refresh_token} body default applies
        ''' only when no body template is stored and the URL template has no '?'.
        ''' </summary>
        Friend Shared Function MakeRevokeTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
            ' Returns True if result is positive
            Dim revoke_token_url_format As String = Nothing

            Dim revoke_token_body_format As String = Nothing

            If Not AuthParams.TryGetValue(Of Field)(values, Field.revoke_token_url_format, revoke_token_url_format) OrElse String.IsNullOrEmpty(revoke_token_url_format) Then
                revoke_token_url_format = "{revoke_token_url}"
                Return False
            End If
            If Not AuthParams.TryGetValue(Of Field)(values, Field.revoke_token_body_format, revoke_token_body_format) AndAlso revoke_token_url_format.IndexOf("?"c) < 0 Then
                revoke_token_body_format = "token={refresh_token}"
            End If

            Dim notSpecifiedVariables = New HashSet(Of String)()
            Dim revoke_token_url = AuthParams.BuildRequest(revoke_token_url_format, values, notSpecifiedVariables)
            Dim revoke_token_body = AuthParams.BuildRequest(revoke_token_body_format, values, notSpecifiedVariables)

            If notSpecifiedVariables.Count > 0 Then
                message = "Not specified variables: " + String.Join(", ", notSpecifiedVariables)
                Return False
            End If

            Dim smessage As String = Nothing

            Dim statusCode As Integer = NetHelper.Download(HttpMethod.POST, revoke_token_url, revoke_token_body, smessage)

            If statusCode <> HttpStatusCode.OK Then
                message = smessage
                Return False
            End If

            ' The token is cleared only after a 200 reply, whose content is not inspected, so a
            ' failed call leaves the stored token in place.
            ClearToken(values)

            Return True
        End Function

        ''' <summary>
        ''' Packs a copy of the settings without the bookkeeping keys; Nothing in gives Nothing out.
        ''' </summary>
        Friend Shared Function PackConnectionString(values As IDictionary(Of String, Object)) As String
            ' Returns a string that contains Connection String
            If values Is Nothing Then Return Nothing

            ' The copy uses a case-insensitive comparer, so removals match keys stored in any
            ' case, and the caller's dictionary keeps its code, error and field lists.
            Dim nValues = New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)

            ' Remove debug values
            For Each debugField As Field In GetDebugFields()
                ' GetDebugFields returns an empty list, so this loop currently removes nothing.
                AuthParams.RemoveValue(Of Field)(nValues, debugField)
            Next

            ' Remove system fields
            For Each systemField As Field In {Field.code, Field.error, Field.authorization_fields, Field.token_fields}
                ' code, error and the two name lists are kept out of the packed string.
                AuthParams.RemoveValue(Of Field)(nValues, systemField)
            Next systemField

            Return AuthParams.PackConnectionString(nValues)
        End Function

        Friend Shared Function GetAuthJson(values As IDictionary(Of String, Object)) As String
            ' Returns a string that contains returned fields for authorization request
            Dim ovalue As Object = Nothing
            ' Serializes only the names recorded in authorization_fields. Returns Nothing when
            ' that list was never stored or is not an IList(Of String).
            If AuthParams.TryGetValue(Of Field)(values, Field.authorization_fields, ovalue) AndAlso TypeOf ovalue Is IList(Of String) Then
                Return AuthParams.SerializeToJson(Of String)(values, DirectCast(ovalue, IList(Of String)))
            End If

            Return Nothing
        End Function

        Friend Shared Function GetTokenJson(values As IDictionary(Of String, Object)) As String
            ' Returns a string that contains returned fields for token request
            Dim ovalue As Object = Nothing
            If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, ovalue) AndAlso TypeOf ovalue Is IList(Of String) Then
                Return AuthParams.SerializeToJson(Of String)(values, DirectCast(ovalue, IList(Of String)))
            End If

            ' Without a usable token_fields list, the JSON falls back to the six standard token
            ' names.
            Return AuthParams.SerializeToJson(Of Field)(values, New Field() {Field.access_token, Field.refresh_token, Field.scope, Field.token_type, Field.expires_in, Field.valid_to})
        End Function

        ''' <summary>
        ''' A stored redirect_uri wins. Otherwise the first entry of redirect_uris is stored as
        ''' redirect_uri and added to removeFields, so the caller deletes it after building. An
        ''' empty or missing list leaves redirect_uri unset and returns Nothing.
        ''' </summary>
        Private Shared Function GetRedirectUri(values As IDictionary(Of String, Object), removeFields As IList(Of Field)) As String
            Dim redirect_uri As String = Nothing

            If Not AuthParams.TryGetValue(Of Field)(values, Field.redirect_uri, redirect_uri) Then
                ' take first URI from list
                Dim ovalue As Object = Nothing
                If AuthParams.TryGetValue(Of Field)(values, Field.redirect_uris, ovalue) AndAlso TypeOf ovalue Is IList(Of String) Then
                    Dim redirect_uris = DirectCast(ovalue, IList(Of String))
                    If redirect_uris.Count > 0 Then
                        redirect_uri = redirect_uris(0)
                        removeFields.Add(Field.redirect_uri)
                        AuthParams.SetValue(Of Field)(values, Field.redirect_uri, redirect_uri)
                    End If
                End If
            End If

            Return redirect_uri
        End Function

        Private Shared Sub ParseAuthorizationUrl(url As String, title As String, values As IDictionary(Of String, Object))
            ' Without a '?', IndexOf returns -1 and Substring(0) treats the whole URL as the
            ' parameter list.
            Dim index = url.IndexOf("?")

            Dim parameters = url.Substring(index + 1).Split("&"c)

            Dim ocode As String = Nothing
            Dim authorizationFields = New List(Of String)()

            For Each parameter As String In parameters
                If String.IsNullOrEmpty(parameter) Then
                    Continue For
                End If

                ' Splitting into at most two parts keeps any '=' inside the value; for example,
                ' state=a=b gives the name state and the value a=b. A part with no '=' is skipped.
                Dim pair = parameter.Split({"="c}, 2)
                If pair.Length <> 2 Then
                    Continue For
                End If

                ' Values are stored unescaped, while ocode keeps the raw text; ocode only decides
                ' below whether a code was found.
                values.Item(pair(0)) = Uri.UnescapeDataString(pair(1))
                authorizationFields.Add(pair(0))

                If String.Equals(pair(0), "code", StringComparison.OrdinalIgnoreCase) Then
                    ocode = pair(1)
                End If
            Next parameter

            AuthParams.SetValue(Of Field)(values, Field.authorization_fields, authorizationFields)

            If String.IsNullOrEmpty(ocode) Then
                ' try to get code from title
                If Not String.IsNullOrEmpty(title) Then
                    ' When the query carries no code, the title is searched for a code= value
                    ' instead.
                    ocode = AuthParams.GetUrlEncodedValue(title, "code=")

                    If Not String.IsNullOrEmpty(ocode) Then
                        AuthParams.SetValue(Of Field)(values, Field.code, ocode)
                    End If
                End If
                ' valid_to is recomputed only in this no-code branch, from any expires_in the URL
                ' supplied.
                UpdateValidTo(values)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing without an expires_in key. NumberStyles.None accepts plain digits only, so
        ''' 3600 or "3600" works, while " 3600", "+60" or "-5" fall back to 600 seconds.
        ''' </summary>
        Private Shared Sub UpdateValidTo(values As IDictionary(Of String, Object))
            Dim oexpires_in As Object = Nothing

            If values.TryGetValue(Field.expires_in.ToString, oexpires_in) Then
                ' expires_in could be Integer or String
                ' Waiting for dates in https://github.com/dotnet/corefx/issues/8756
                Dim expires_in As Integer = 600

                If Not Integer.TryParse(CStr(oexpires_in), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, expires_in) Then
                    expires_in = 600
                End If
                ' valid_to is written as UTC text with millisecond precision, in the pattern
                ' TokenExpired parses; for example, UtcNow 10:00:00.000 plus 600 seconds gives a
                ' value ending T10:10:00.000Z.
                values(Field.valid_to.ToString) = Date.UtcNow.AddSeconds(expires_in).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", Globalization.CultureInfo.InvariantCulture)
            End If
        End Sub

        ''' <summary>
        ''' Removes exactly the names listed in token_fields; without that list it removes the four
        ''' standard token keys. token_fields itself is left in place.
        ''' </summary>
        Private Shared Sub ClearToken(values As IDictionary(Of String, Object))
            Dim ovalue As Object = Nothing
            If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, ovalue) AndAlso TypeOf ovalue Is IList(Of String) Then
                For Each fieldName As String In DirectCast(ovalue, IList(Of String))
                    AuthParams.RemoveValue(Of String)(values, fieldName)
                Next fieldName
            Else
                For Each tokenField As Field In {Field.access_token, Field.refresh_token, Field.expires_in, Field.valid_to}
                    AuthParams.RemoveValue(Of Field)(values, tokenField)
                Next tokenField
            End If
        End Sub

        ''' <summary>
        ''' Returns a new, empty list on each call.
        ''' </summary>
        Private Shared Function GetDebugFields() As IList(Of Field)
            ' Web Authorization Fields for Debug purposes
            Return New List(Of Field)()
        End Function
    End Class

    ' Required for using Windows CredentialsUI
    Friend NotInheritable Class CredentialsUI
        ''' <summary>
        ''' prompt for credentials
        ''' </summary>
        ''' <param name="targetName">
        ''' a string that will be used to look up the credentials in the Windows Credentials Manager (WCM). 
        ''' In between calls to PromptForCredentials the credentials persisted to the WCM can be managed via the UI or Win32 APIs.
        ''' </param>
        ''' <param name="user">
        ''' the credentials entered by the user
        ''' </param>
        ''' <param name="password">
        ''' the credentials entered by the user
        ''' </param>
        Public Shared Function PromptForPassword(targetName As String, ByRef user As String, ByRef password As String) As MsgBoxResult
            ' The builders start with the passed-in user and password so the dialog can show them.
            ' Setting Length to 200 pads with null characters or truncates, so each buffer matches
            ' the 200 passed as its maximum to the native call.
            Dim lUser = New System.Text.StringBuilder(user)
            Dim lPassword = New System.Text.StringBuilder(password)
            lUser.Length = 200
            lPassword.Length = 200

            Dim credUiInfo As CREDUI_INFO = Nothing
            ' The native call reads cbSize to learn the structure's size; message, caption and
            ' banner are left unset.
            credUiInfo.cbSize = Marshal.SizeOf(credUiInfo)
            ' FindParentFormHandle returns Nothing, which is IntPtr.Zero, so the dialog opens
            ' without an owner window.
            credUiInfo.hwndParent = FindParentFormHandle()

            Dim pfSave = False

            ' These values equal CREDUI_FLAGS.ALWAYS_SHOW_UI and GENERIC_CREDENTIALS: the dialog
            ' is shown even when saved credentials exist, and the entry is treated as a generic
            ' credential.
            Const CREDUI_ALWAYS_SHOW_UI = &H80
            Const CREDUI_GENERIC_CREDENTIALS = &H40000
            ' targetName is the key under which the credentials are looked up; the reserved
            ' pointer and the error code are passed as zero.
            Dim result = NativeMethods.CredUIPromptForCredentials(credUiInfo, targetName, Nothing, 0, lUser, 200, lPassword, 200, pfSave, CREDUI_ALWAYS_SHOW_UI Or CREDUI_GENERIC_CREDENTIALS)

            ' Cancel maps to Cancel, and success maps to Yes with the buffers copied back into
            ' user and password. Any other return code maps to No and leaves both ByRef arguments
            ' as they were.
            Select Case result
                Case CredUIReturnCodes.ERROR_CANCELLED
                    Return MsgBoxResult.Cancel
                Case CredUIReturnCodes.NO_ERROR
                    user = lUser.ToString
                    password = lPassword.ToString
                    Return MsgBoxResult.Yes
                Case Else
                    Return MsgBoxResult.No
            End Select
        End Function

        ''' <summary>
        ''' Find Parent Form Handle
        ''' </summary>
        ''' <returns></returns>
        Private Shared Function FindParentFormHandle() As IntPtr
            Return Nothing
        End Function

        ''' <summary>
        ''' Holds the P/Invoke declaration; CharSet.Unicode makes the marshaller pass the strings
        ''' and StringBuilder buffers as wide characters.
        ''' </summary>
        Private NotInheritable Class NativeMethods
            <DllImport("credui", SetLastError:=False, CharSet:=CharSet.Unicode)>
            Friend Shared Function CredUIPromptForCredentials(ByRef credUiInfo As CREDUI_INFO, targetName As String, reserved1 As IntPtr, iError As Integer,
                userName As System.Text.StringBuilder,
                maxUserName As Integer,
                password As System.Text.StringBuilder, maxPassword As Integer, <MarshalAs(UnmanagedType.Bool)> ByRef pfSave As Boolean, flags As CREDUI_FLAGS) As CredUIReturnCodes
            End Function

            ''' <summary>
            ''' The private constructor blocks instances of a class that has only Shared members.
            ''' </summary>
            Private Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Field order mirrors the native CREDUI_INFO layout, which the marshaller keeps because
        ''' structures are laid out sequentially by default.
        ''' </summary>
        Private Structure CREDUI_INFO
            Friend cbSize As Integer
            Friend hwndParent As IntPtr
            Friend pszMessageText As String
            Friend pszCaptionText As String
            Friend hbmBanner As IntPtr
        End Structure

        ''' <summary>
        ''' Values mirror the native CREDUI flag constants and are combined with Or.
        ''' </summary>
        <Flags()>
        Private Enum CREDUI_FLAGS
            INCORRECT_PASSWORD = &H1
            DO_NOT_PERSIST = &H2
            REQUEST_ADMINISTRATOR = &H4
            EXCLUDE_CERTIFICATES = &H8
            REQUIRE_CERTIFICATE = &H10
            SHOW_SAVE_CHECK_BOX = &H40
            ALWAYS_SHOW_UI = &H80
            REQUIRE_SMARTCARD = &H100
            PASSWORD_ONLY_OK = &H200
            VALIDATE_USERNAME = &H400
            COMPLETE_USERNAME = &H800
            PERSIST = &H1000
            SERVER_CREDENTIAL = &H4000
            EXPECT_CONFIRMATION = &H20000
            GENERIC_CREDENTIALS = &H40000
            USERNAME_TARGET_CREDENTIALS = &H80000
            KEEP_USERNAME = &H100000
        End Enum

        ''' <summary>
        ''' Return codes the native prompt can report; only NO_ERROR and ERROR_CANCELLED get their
        ''' own branch.
        ''' </summary>
        Private Enum CredUIReturnCodes
            NO_ERROR = 0
            ERROR_CANCELLED = 1223
            ERROR_NO_SUCH_LOGON_SESSION = 1312
            ERROR_NOT_FOUND = 1168
            ERROR_INVALID_ACCOUNT_NAME = 1315
            ERROR_INSUFFICIENT_BUFFER = 122
            ERROR_INVALID_PARAMETER = 87
            ERROR_INVALID_FLAGS = 1004
        End Enum

        ''' <summary>
        ''' The private constructor blocks instances, since PromptForPassword is Shared.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
