' Holds OAuth 1 or OAuth 2 credentials for a web connection, choosing the protocol once from the
' authentication method given to the constructor. SetParams keeps the incoming client secret as
' received and user-protected copies of tokens in private fields, while writing unprotected forms
' back into Parameters; GetParams swaps the protected forms back in when encrypted output is
' requested. SetUrlAuth and RenewAuth refresh or fetch tokens through CoreOAuth1 or CoreOAuth2,
' re-capture the protected tokens, stamp LastUpdate and write a token JSON file when
' JsonTokenFileName is set.
Option Strict On
Option Explicit On
Option Infer Off

Imports Galtario.Helpers
Imports System.Net
Imports System.Text

Namespace Data.WebAuth
Friend MustInherit Class AuthDataOAuthBase
  Inherits AuthDataBase

  ''' <summary>
  ''' Fixed at construction; every other member branches on it to pick CoreOAuth1 or CoreOAuth2
  ''' fields and calls, and any method other than OAuth1 is handled as OAuth 2.
  ''' </summary>
  Private ReadOnly IsOAuth1 As Boolean

  ''' <summary>
  ''' Secret as received by SetParams, before unprotection; GetParams app-protects this value rather
  ''' than the plain one held in Parameters.
  ''' </summary>
  Private ClientSecret As String
  ''' <summary>
  ''' User-protected access token (OAuth 2) or token secret (OAuth 1), recaptured after every
  ''' successful refresh.
  ''' </summary>
  Private AccessTokenEncrypted As String
  ''' <summary>
  ''' User-protected refresh token, used only on the OAuth 2 path.
  ''' </summary>
  Private RefreshTokenEncrypted As String

  Public Overrides ReadOnly Property DisplayName As String
    Get
      If String.IsNullOrEmpty(Name) Then Return MyBase.DisplayName
      Return MyBase.DisplayName & " - " & Name
    End Get
  End Property

  Public Overrides ReadOnly Property ReadyToTest As Boolean
    Get
      If IsOAuth1 = True Then
        If AuthParams.ContainsKey(Parameters, CoreOAuth1.Field.consumer_secret) = False _
        OrElse AuthParams.ContainsKey(Parameters, CoreOAuth1.Field.access_token_url) = False Then Return False

      Else
        ' OAuth 2 needs client id and secret plus either a literal token URL or a token URL
        ' format; lacking both URL forms fails.
        If AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.client_id) = False _
        OrElse AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.client_secret) = False _
        OrElse (AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.get_token_url) = False _
          AndAlso AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.get_token_url_format) = False) Then Return False
      End If
      ' Base checks run only after the protocol-specific keys are present.
      Return MyBase.ReadyToTest
    End Get
  End Property


  Private Protected Sub New(authMethod As HttpAuthenticationMethod)
    MyBase.New(authMethod)
    IsOAuth1 = (authMethod = HttpAuthenticationMethod.OAuth1)
  End Sub

  ''' <summary>
  ''' IsOAuth1 must be set by the other constructor before SetParams runs, because SetParams
  ''' branches on it.
  ''' </summary>
  Private Protected Sub New(authMethod As HttpAuthenticationMethod, parameters As IDictionary(Of String, Object))
    Me.New(authMethod)
    SetParams(parameters)
  End Sub


  Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
    Dim result As IDictionary(Of String, Object) = MyBase.GetParams(encrypted)

    If IsOAuth1 = True Then
      AuthParams.SetValue(result, CoreOAuth1.Field.consumer_secret, If(encrypted,
        AuthSecurity.GetAppProtectedValue(ClientSecret), ClientSecret))
      If encrypted Then
        ' The protected token replaces the plain one only where the base output already holds a
        ' non-null value, so absent tokens are not added.
        If AuthParams.HasNonEmptyValue(result, CoreOAuth1.Field.oauth_token_secret) Then _
          AuthParams.SetValue(result, CoreOAuth1.Field.oauth_token_secret, AccessTokenEncrypted)
      End If

    Else
      AuthParams.SetValue(result, CoreOAuth2.Field.client_secret, If(encrypted,
                           AuthSecurity.GetAppProtectedValue(ClientSecret), ClientSecret))
      If encrypted Then
        If AuthParams.HasNonEmptyValue(result, CoreOAuth2.Field.access_token) Then _
          AuthParams.SetValue(result, CoreOAuth2.Field.access_token, AccessTokenEncrypted)
        If AuthParams.HasNonEmptyValue(result, CoreOAuth2.Field.refresh_token) Then _
          AuthParams.SetValue(result, CoreOAuth2.Field.refresh_token, RefreshTokenEncrypted)
      End If
    End If

    Return result
  End Function

  Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
    ' The lookups below read Parameters as left by the base call, not the values argument.
    MyBase.SetParams(values)

    Dim oValue As Object = Nothing
    ' Cleared first so a key missing from the new values does not leave an earlier secret or token
    ' behind.
    ClientSecret = Nothing
    AccessTokenEncrypted = Nothing
    RefreshTokenEncrypted = Nothing

    If IsOAuth1 = True Then
      If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.consumer_secret, oValue) AndAlso oValue IsNot Nothing Then
        ' Keep the raw value in the field, then put its unprotected form into Parameters for the
        ' CoreOAuth1 calls.
        ClientSecret = CStr(oValue)
        AuthParams.SetValue(Parameters, CoreOAuth1.Field.consumer_secret,
                            AuthSecurity.GetUnprotectedValue(CStr(oValue)))
      End If
      If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.oauth_token_secret, oValue) AndAlso oValue IsNot Nothing Then
        AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(oValue))
        AuthParams.SetValue(Parameters, CoreOAuth1.Field.oauth_token_secret,
                            AuthSecurity.GetUnprotectedValue(CStr(oValue)))
      End If
    Else
      If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.client_secret, oValue) AndAlso oValue IsNot Nothing Then
        ClientSecret = CStr(oValue)
        AuthParams.SetValue(Parameters, CoreOAuth2.Field.client_secret,
                            AuthSecurity.GetUnprotectedValue(CStr(oValue)))
      End If
      If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.access_token, oValue) AndAlso oValue IsNot Nothing Then
        AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(oValue))
        AuthParams.SetValue(Parameters, CoreOAuth2.Field.access_token,
                            AuthSecurity.GetUnprotectedValue(CStr(oValue)))
      End If
      If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.refresh_token, oValue) AndAlso oValue IsNot Nothing Then
        RefreshTokenEncrypted = AuthSecurity.GetUserProtectedValue(oValue.ToString())
        AuthParams.SetValue(Parameters, CoreOAuth2.Field.refresh_token,
                            AuthSecurity.GetUnprotectedValue(CStr(oValue)))
      End If
    End If
  End Sub


  Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
    Dim oValue As Object = Nothing
    If IsOAuth1 = True Then
      ' RefreshToken works on the live Parameters, so the refreshed token is read back from there
      ' and re-protected into the field.
      If CoreOAuth1.RefreshToken(Parameters, True, message) = False Then Return True
      If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.oauth_token_secret, oValue) AndAlso oValue IsNot Nothing Then _
        AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(oValue))
    Else
      If CoreOAuth2.RefreshToken(Parameters, True, message) = False Then Return True
      If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.access_token, oValue) AndAlso oValue IsNot Nothing Then _
        AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(oValue))
      If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.refresh_token, oValue) AndAlso oValue IsNot Nothing Then _
        RefreshTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(oValue))
    End If

    ' Persist and timestamp only after the refresh step has passed.
    SaveJsonToken()
    LastUpdate = Date.Now
    Return True
  End Function

  Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
    If IsOAuth1 = True Then
      If CoreOAuth1.SetRequestAuth(request, Parameters) = False Then Return True
    Else
      If CoreOAuth2.SetRequestAuth(request, Parameters) = False Then Return True
    End If
    Return True
  End Function

  Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String,
                                      statusCode As Integer, interactive As Boolean,
                                      ByRef message As String) As Boolean
    ' Renewal is throttled to once per minute; for example LastUpdate 10:00:00 and now 10:00:45
    ' gives 10:01:00 > 10:00:45, so it returns False without contacting the server.
    If LastUpdate.AddSeconds(60) > Date.Now Then Return False
    ' Works on a case-insensitive copy so a failed refresh or token request leaves Parameters
    ' untouched.
    Dim values As New Dictionary(Of String, Object)(Parameters, StringComparer.OrdinalIgnoreCase)

    'Refresh or get an access token
    If IsOAuth1 = True Then
      ' Silent refresh first; only an interactive call may fall back to a full token request.
      If CoreOAuth1.RefreshToken(values, False, message) = False Then
        If Not interactive Then Return False
        If CoreOAuth1.GetToken(values, message) = False Then Return False
      End If
      'Make sure that the access token secret is not saved to file
      If String.IsNullOrEmpty(JsonTokenFileName) Then _
        AuthParams.RemoveValue(values, CoreOAuth1.Field.token_fields)

    Else

      If CoreOAuth2.RefreshToken(values, False, message) = False Then
        If Not interactive Then Return False
        If CoreOAuth2.GetToken(values, message) = False Then Return False
      End If
      'Make sure that neither consumer secret nor access token is saved to file
      If String.IsNullOrEmpty(JsonTokenFileName) Then
        AuthParams.RemoveValue(values, CoreOAuth2.Field.authorization_fields)
        AuthParams.RemoveValue(values, CoreOAuth2.Field.token_fields)
      End If
    End If

    ' Re-derives the protected fields and unprotected Parameters from the new values; it must
    ' precede SaveJsonToken, which reads Parameters.
    SetParams(values)
    LastUpdate = Date.Now

    'Make sure that the tokens are saved to file
    SaveJsonToken()
    Return True
  End Function


#Region "Json token"

  ''' <summary>
  ''' When empty, RenewAuth strips token fields from the stored values and SaveJsonToken does
  ''' nothing.
  ''' </summary>
  Friend Property JsonTokenFileName As String

  Private Sub SaveJsonToken()
    If String.IsNullOrEmpty(JsonTokenFileName) Then Return
    Dim json As String = If(IsOAuth1 = True, CoreOAuth1.GetTokenJson(Parameters), CoreOAuth2.GetTokenJson(Parameters))
    Try
      ' Written as UTF-8 without a byte order mark, so the file starts directly with the JSON
      ' text.
      IO.File.WriteAllText(JsonTokenFileName, json, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
    Catch ex As Exception
      'Noop Don't break the application for token file write error
    End Try
  End Sub

#End Region

End Class
End Namespace
