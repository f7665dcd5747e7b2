' Authenticates with raw pieces the user supplies: query parameters appended to each URL, an
' Authorization header and a Cookie header. Each secret is held in both a plain and a protected
' form, and GetParams stores whichever form its argument selects. UpdateCookie watches cookies
' returned by the server. It replaces the stored cookie when the new one carries the same name,
' and can also write it to CookieFileName.
Imports System.Net

Namespace Data.WebAuth

	Friend Class AuthDataCustom
		Inherits AuthDataBase

		Public Overrides ReadOnly Property DisplayName As String
			Get
				Return If(String.IsNullOrEmpty(Name), AuthMethod.ToString(), AuthMethod.ToString() & " - " & Name)
			End Get
		End Property
		Public Overrides ReadOnly Property ReadyToTest As Boolean
			Get
				' Testing needs at least one of the three values; with all three empty it reports
				' False.
				Return If(String.IsNullOrEmpty(UrlParameters) AndAlso String.IsNullOrEmpty(AuthorizationHeader) AndAlso String.IsNullOrEmpty(Cookie), False, MyBase.ReadyToTest)
			End Get
		End Property

		Friend Property UrlParameters As String
			Get
				Return _UrlParameters
			End Get
			Set(value As String)
				' Takes either form: if unprotecting leaves the input unchanged, it is taken as
				' plain and a protected copy is made; otherwise the input itself is kept as the
				' protected form.
				_UrlParameters = AuthSecurity.GetUnprotectedValue.Invoke(value)
				_UrlParametersEncrypted = If(_UrlParameters = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
			End Set
		End Property
		Private _UrlParameters As String
		Private _UrlParametersEncrypted As String
		Friend Property AuthorizationHeader As String
			Get
				Return _AuthorizationHeader
			End Get
			Set(value As String)
				_AuthorizationHeader = AuthSecurity.GetUnprotectedValue.Invoke(value)
				_AuthorizationHeaderEncrypted = If(_AuthorizationHeader = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
			End Set
		End Property
		Private _AuthorizationHeader As String
		Private _AuthorizationHeaderEncrypted As String
		Friend Property Cookie As String
			Get
				Return _Cookie
			End Get
			Set(value As String)
				_Cookie = AuthSecurity.GetUnprotectedValue.Invoke(value)
				_CookieEncrypted = If(_Cookie = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
			End Set
		End Property
		Private _Cookie As String
		Private _CookieEncrypted As String
		Friend Property CookieFileName As String

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.Custom)
		End Sub

		Friend Sub New(urlParameters As String, authorizationHeader As String, cookie As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Custom)
			Me.UrlParameters = urlParameters
			Me.AuthorizationHeader = authorizationHeader
			Me.Cookie = cookie
		End Sub

		Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
			' Empty values lose their keys before the base copy, because SetParams may have placed
			' them in Parameters.
			If String.IsNullOrEmpty(UrlParameters) Then Parameters.Remove("url_parameters")
			If String.IsNullOrEmpty(AuthorizationHeader) Then Parameters.Remove("authorization_header")
			If String.IsNullOrEmpty(Cookie) Then Parameters.Remove("cookie")
			Dim values = MyBase.GetParams(encrypted)
			' Added only to the returned copy, never to Parameters.
			If Not String.IsNullOrEmpty(UrlParameters) Then values("url_parameters") = If(encrypted, _UrlParametersEncrypted, _UrlParameters)
			If Not String.IsNullOrEmpty(AuthorizationHeader) Then values("authorization_header") = If(encrypted, _AuthorizationHeaderEncrypted, _AuthorizationHeader)
			If Not String.IsNullOrEmpty(Cookie) Then values("cookie") = If(encrypted, _CookieEncrypted, _Cookie)
			Return values
		End Function

		Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
			MyBase.SetParams(values)
			Dim value As Object = Nothing
			' Read from values instead of Parameters; going through the setters rebuilds the plain
			' and protected forms.
			UrlParameters = If(values?.TryGetValue("url_parameters", value), CStr(value), Nothing)
			AuthorizationHeader = If(values?.TryGetValue("authorization_header", value), CStr(value), Nothing)
			Cookie = If(values?.TryGetValue("cookie", value), CStr(value), Nothing)
		End Sub

		Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
			If UrlParameters Is Nothing Then
				Return True
			ElseIf url.IndexOf("?"c) > 0 Then
				url &= "&" & UrlParameters
				Return True
			Else
				url &= "?" & UrlParameters
				Return True
			End If
		End Function

		Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
			If Not String.IsNullOrEmpty(AuthorizationHeader) Then request.Headers(HttpRequestHeader.Authorization) = AuthorizationHeader
			If Not String.IsNullOrEmpty(Cookie) Then request.Headers.Add("Cookie", Cookie)
			Return True
		End Function

		Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
			If String.IsNullOrEmpty(cookie) Then Return True
			' Keeps only the name=value part, e.g. "a=1; path=/" becomes "a=1".
			If cookie.IndexOf(";"c) > 0 Then cookie = cookie.Substring(0, cookie.IndexOf(";"c))
			' The stored cookie's name is the key to match, and .ASPXFORMSAUTH is used when none
			' is stored; the match below is a case-sensitive substring test.
			Dim key = If(Me.Cookie?.IndexOf("="c) > 0, Me.Cookie.Substring(0, Me.Cookie.IndexOf("="c)), ".ASPXFORMSAUTH")
			If cookie.IndexOf(key) >= 0 Then
				SetCookie(cookie)
			End If
			Return True
		End Function

		Private Sub SetCookie(cookie As String)
			Me.Cookie = cookie
			LastUpdate = DateTime.Now
			' Writes UTF-8 without a byte-order mark; write errors are ignored, and the in-memory
			' cookie stays updated.
			If Not String.IsNullOrEmpty(CookieFileName) AndAlso Not String.IsNullOrEmpty(cookie) Then
				Try
					IO.File.WriteAllText(CookieFileName, cookie, New Text.UTF8Encoding(False))
				Catch ex As Exception
				End Try
			End If
		End Sub

	End Class

End Namespace
