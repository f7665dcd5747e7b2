' Implements OAuth 1.0 HMAC-SHA1 signing and the token exchanges for a connection whose settings
' and tokens live in one string-keyed dictionary addressed through the Field names. SetRequestAuth
' signs each outgoing request from the stored consumer key, secret and access token. GetToken
' first fetches a request token and then exchanges it for an access token; RefreshToken renews the
' access token with the session handle when valid_to is near or a refresh is forced. All exchanges
' go through AcquireToken, and AddToken and UpdateValidTo write response fields, valid_to and the
' token_fields list back into the dictionary, which the JSON and connection-string helpers read.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Galtario.Helpers
Imports Galtario.Helpers.NetHelper
Imports System.Text

Namespace Data.WebAuth

  Friend Class CoreOAuth1

    ''' <summary>
    ''' Member names are the dictionary keys and match the parameter names in token responses
    ''' (AddToken checks the raw response for oauth_token), so renaming a member changes what is
    ''' stored and read.
    ''' </summary>
    Friend Enum Field As Integer
      consumer_key
      consumer_secret
      callback

      request_token_url
      authorization_url
      access_token_url

      oauth_token
      oauth_token_secret
      oauth_expires_in
      oauth_session_handle
      oauth_verifier

      valid_to
      token_fields    ' holds a list of token keys (others are app parameters)
    End Enum

    Friend Shared Function SetRequestAuth(request As Net.HttpWebRequest, values As IDictionary(Of String, Object)) As Boolean
      ' With no settings the request is sent unsigned and still reported as success.
      If values Is Nothing Then Return True

      ' create the header from the parameters
      Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
      Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
      Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
      Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
      Return SetRequestAuth(request, consumerKey, consumerSecret, token, tokenSecret)
    End Function

    Friend Shared Function SetRequestAuth(request As Net.HttpWebRequest, consumerKey As String, consumerSecret As String) As Boolean
      ' Consumer-only signing, with an empty token and no token secret.
      Return SetRequestAuth(request, consumerKey, consumerSecret, "", Nothing)
    End Function

    Friend Shared Function SetRequestAuth(request As Net.HttpWebRequest, consumerKey As String, consumerSecret As String, token As String, tokenSecret As String) As Boolean
      If request Is Nothing Then Return False

      ' create the header from the parameters
      Dim normalizedUrl As String = Nothing
      Dim normalizedRequestParameters As String = Nothing
      ' One OAuth1Parameters instance supplies the nonce and timestamp to both the signature and
      ' the header, so they match; the empty-string token makes the signed parameters include
      ' oauth_token, as the header always does.
      Dim oauth As New OAuth1Parameters With {
        .OAuthConsumerKey = consumerKey,
        .OAuthToken = If(token, "")  ' always provide a token even if empty
      }
      Dim signature As String = OAuthBase.GenerateSignature(request.RequestUri, request.Method, consumerSecret, tokenSecret, oauth.Parameters, normalizedUrl, normalizedRequestParameters)
      ' The realm goes into the header only, not into the signed parameters.
      Dim realm As String = GetRealm(request.RequestUri)

      Dim authorization = New StringBuilder
      authorization.AppendFormat(CultureInfo.InvariantCulture, "OAuth realm=""{0}""", realm)
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_consumer_key=""{0}""", consumerKey)
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_token=""{0}""", OAuthBase.UrlEncode(token))
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_signature_method=""{0}""", "HMAC-SHA1")
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_signature=""{0}""", Uri.EscapeDataString(signature))
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_timestamp=""{0}""", oauth.OAuthTimestamp)
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_nonce=""{0}""", oauth.OAuthNonce)
      authorization.AppendFormat(CultureInfo.InvariantCulture, ",oauth_version=""{0}""", "1.0")

      request.Headers.Add("Authorization", authorization.ToString)
      Return True
    End Function

    ''' <summary>
    ''' Runs the two steps in order; the access-token request is made only when the request-token
    ''' step returned True, since it signs with the token saved there.
    ''' </summary>
    Friend Shared Function GetToken(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      ' first obtain the request token
      If Not MakeAuthorizationRequest(values, message) Then Return False

      ' then try and obtain an access token (if not interactive)
      Return MakeGetAccessTokenRequest(values, message)
    End Function

    Friend Shared Function RefreshToken(values As IDictionary(Of String, Object), expiredOnly As Boolean, ByRef message As String) As Boolean
      ' return false if no refresh necessary
      If expiredOnly Then
        Dim validToValue As Object = Nothing
        If AuthParams.TryGetValue(Of Field)(values, Field.valid_to, validToValue) AndAlso validToValue IsNot Nothing Then
          Dim validTo As Date
          If TypeOf (validToValue) Is Date Then
            If Date.Compare(Date.Now.AddSeconds(10), CDate(validToValue)) < 0 Then Return False ' date.Now < valid_to
          ElseIf TypeOf (validToValue) Is String Then
            ' The string form is the one UpdateValidTo writes; AssumeUniversal reads the trailing
            ' Z time as UTC and converts it to local time for the comparison with Date.Now.
            If Date.TryParseExact(CStr(validToValue), "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, validTo) Then
              If Date.Compare(Date.Now.AddSeconds(10), validTo) < 0 Then Return False ' date.Now < valid_to
            End If
          End If
        End If
      End If

      ' try and obtain an access token (if not interactive)
      Return MakeRefreshTokenRequest(values, message)
    End Function

    ' get a request token and update authorization_url
    Friend Shared Function MakeAuthorizationRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      ' acquire an unauthorized request token
      Dim requestTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.request_token_url)
      Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
      Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
      Dim callback As String = AuthParams.GetStringValue(Of Field)(values, Field.callback)

      ' get an unauthorized request token
      Dim contents As String = Nothing
      ' A request token is requested with the callback but no token, secret or verifier; on
      ' failure the response body becomes the message.
      If Not AcquireToken(requestTokenUrl, consumerKey, consumerSecret, Nothing, Nothing, Nothing, callback, Nothing, contents) Then
        message = contents
        Return False
      End If
      Dim token As String = AuthParams.GetUrlEncodedValue(contents, "oauth_token=")
      Dim tokenSecret As String = AuthParams.GetUrlEncodedValue(contents, "oauth_token_secret=")
      ' An empty token fails without a message.
      If String.IsNullOrEmpty(token) Then Return False

      ' save the token here
      AuthParams.SetValue(Of Field)(values, Field.oauth_token, token)
      AuthParams.SetValue(Of Field)(values, Field.oauth_token_secret, tokenSecret)

      ' obtain the authorization api url
      Dim authorizationUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.authorization_url) & "?oauth_token=" & token
      Dim username As String = Nothing
      Dim password As String = Nothing
      message = "Interactive mode not supported"
      Return False
    End Function

    Friend Shared Function MakeGetAccessTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      Dim accessTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.access_token_url)
      Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
      Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
      Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
      Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
      Dim verifier As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_verifier)
      Dim callback As String = AuthParams.GetStringValue(Of Field)(values, Field.callback)

      ' get an authorized access token
      Dim contents As String = Nothing
      ' Signed with the request token and secret plus the verifier.
      If Not AcquireToken(accessTokenUrl, consumerKey, consumerSecret, token, tokenSecret, verifier, callback, Nothing, contents) Then
        message = contents
        Return False
      End If
      ' The request-token entries are removed before AddToken writes the access token, so they are
      ' gone even if AddToken returns False.
      AuthParams.RemoveValue(Of Field)(values, Field.oauth_token)
      AuthParams.RemoveValue(Of Field)(values, Field.oauth_token_secret)
      AuthParams.RemoveValue(Of Field)(values, Field.oauth_verifier)
      Return AddToken(values, contents)
    End Function

    Friend Shared Function MakeRefreshTokenRequest(values As IDictionary(Of String, Object), ByRef message As String) As Boolean
      Dim accessTokenUrl As String = AuthParams.GetStringValue(Of Field)(values, Field.access_token_url)
      Dim consumerKey As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_key)
      Dim consumerSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.consumer_secret)
      Dim token As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token)
      Dim tokenSecret As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_token_secret)
      Dim sessionHandle As String = AuthParams.GetStringValue(Of Field)(values, Field.oauth_session_handle)

      ' get an authorized access token
      Dim contents As String = Nothing
      ' Renewal sends the current access token, secret and session handle, without verifier or
      ' callback.
      If Not AcquireToken(accessTokenUrl, consumerKey, consumerSecret, token, tokenSecret, Nothing, Nothing, sessionHandle, contents) Then
        message = contents
        Return False
      End If
      ' Response values are merged into the dictionary directly, without the oauth_token check or
      ' token_fields update that AddToken does; valid_to is then recomputed from a new
      ' oauth_expires_in if present.
      AuthParams.AppendUrlEncodedValues(values, contents)
      UpdateValidTo(values)
      Return True
    End Function

    Private Shared Function AddToken(values As IDictionary(Of String, Object), contents As String) As Boolean
      If String.IsNullOrEmpty(contents) Then Return False

      ' update the values dictionary
      Dim tokenValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      Dim keyname As Object = Nothing
      AuthParams.AppendUrlEncodedValues(tokenValues, contents)

      ' keyname must be present to add token
      If Not AuthParams.ContainsKey(Of Field)(tokenValues, Field.oauth_token) Then Return False

      ' calculate the valid times based on the dates received
      Dim tokenFields As New List(Of String)
      ' valid_to is computed into the parsed values, so it is copied with them below.
      UpdateValidTo(tokenValues)

      ' update the current values list
      For Each pair In tokenValues
        tokenFields.Add(pair.Key)
        values(pair.Key) = pair.Value
      Next

      ' save all of the fields we are using as the token fields
      tokenFields.Add(Field.valid_to.ToString)
      ' Example: a prior list [oauth_token, oauth_session_handle] and a response with oauth_token
      ' and oauth_token_secret give a list holding oauth_token, oauth_token_secret, valid_to and
      ' oauth_session_handle.
      If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, keyname) AndAlso keyname IsNot Nothing AndAlso TypeOf (keyname) Is IList(Of String) Then
        For Each key In CType(keyname, IList(Of String))
          ' as we just added all of the fields in the token, we only need to add
          ' fields that were in the prior token but not added from the app
          If Not tokenValues.ContainsKey(key) Then
            tokenFields.Add(key)
          End If
        Next
      End If
      AuthParams.SetValue(Of Field)(values, Field.token_fields, tokenFields)

      Return True
    End Function

    Friend Shared Function AcquireToken(url As String, consumerKey As String, consumerSecret As String, token As String, tokenSecret As String, verifier As String, callback As String, oauthSessionHandle As String, ByRef contents As String) As Boolean
      ' exit return false on missing url or consumer key
      If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(consumerKey) Then Return False

      ' create the header from the parameters
      Dim parameters As New OAuth1Parameters() With {
        .OAuthConsumerKey = consumerKey,
        .OAuthToken = token,
        .OAuthCallback = callback,
        .OAuthVerifier = verifier,
        .OAuthSessionHandle = oauthSessionHandle
      }

      ' create the signature
      Dim normalizedUrl As String = Nothing
      Dim normalizedRequestParameters As String = Nothing
      ' The signature covers POST, the URL and the oauth parameters; the same normalized parameter
      ' string, with the escaped signature appended, becomes the POST body.
      Dim signature As String = OAuthBase.GenerateSignature(New Uri(url), "POST", consumerSecret, tokenSecret, parameters.Parameters, normalizedUrl, normalizedRequestParameters)
      normalizedRequestParameters &= "&oauth_signature=" & Uri.EscapeDataString(signature)

      ' make a post request and update contents
      Dim result As Integer = Download(HttpMethod.POST, url, normalizedRequestParameters, contents)
      ' Only 200 succeeds; on failure callers use contents as the error message.
      Return result = 200
    End Function

    Friend Shared Function PackConnectionString(values As IDictionary(Of String, Object)) As String
      If values Is Nothing Then Return Nothing

      ' don't include any token values in the connection string
      Dim temp As New Dictionary(Of String, Object)(values, StringComparer.OrdinalIgnoreCase)
      For Each tokenField In New Field() {Field.token_fields}
        AuthParams.RemoveValue(Of Field)(temp, tokenField)
      Next
      Return AuthParams.PackConnectionString(temp)
    End Function

    Friend Shared Function GetAuthJson(values As IDictionary(Of String, Object)) As String
      Dim result As String = AuthParams.SerializeToJson(Of Field)(values, New Field() {Field.oauth_token, Field.oauth_token_secret, Field.oauth_verifier})
      Return result
    End Function

    Friend Shared Function GetTokenJson(values As IDictionary(Of String, Object)) As String
      Dim result As String
      Dim tokenFields As Object = Nothing
      ' Uses the key list AddToken saved when present; otherwise falls back to the five standard
      ' token fields.
      If AuthParams.TryGetValue(Of Field)(values, Field.token_fields, tokenFields) AndAlso TypeOf (tokenFields) Is IList(Of String) Then
        result = AuthParams.SerializeToJson(Of String)(values, CType(tokenFields, IList(Of String)))
      Else
        result = AuthParams.SerializeToJson(Of Field)(values, New Field() {Field.oauth_token, Field.oauth_token_secret, Field.oauth_session_handle, Field.oauth_expires_in, Field.valid_to})
      End If
      Return result
    End Function

    Friend Shared Function GetRealm(uri As Uri) As String
      Dim result As String = String.Format(CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)
      ' A host ending in the domain literal checked here gets that literal alone as realm, with no
      ' scheme or port.
      If result.EndsWith("yahooapis.com", StringComparison.OrdinalIgnoreCase) Then
        Return "yahooapis.com"
      End If
      If Not (uri.Scheme = "http" And uri.Port = 80) And Not (uri.Scheme = "https" And uri.Port = 443) Then
        result &= ":" & uri.Port.ToString("G", CultureInfo.InvariantCulture)
      End If
      Return result
    End Function

    Private Shared Sub UpdateValidTo(values As IDictionary(Of String, Object))
      Dim expires As Object = Nothing
      ' Without oauth_expires_in, valid_to is left unchanged.
      If Not AuthParams.TryGetValue(Of Field)(values, Field.oauth_expires_in, expires) Then Return
      Dim expiresIn As Integer = 600
      ' TryParse zeroes expiresIn on failure, so it is reset; NumberStyles.None accepts digits
      ' only, so a sign or spaces also give 600 seconds.
      If Not Integer.TryParse(CStr(expires), NumberStyles.None, CultureInfo.InvariantCulture, expiresIn) Then expiresIn = 600
      ' Example: oauth_expires_in 3600 at 10:00:00.000 UTC stores ...T11:00:00.000Z, the format
      ' RefreshToken parses.
      AuthParams.SetValue(Of Field)(values, Field.valid_to, Date.UtcNow.AddSeconds(expiresIn).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", CultureInfo.InvariantCulture))
    End Sub

  End Class

End Namespace
