' Forms authentication built on a session cookie that can come from three places. It can be
' supplied directly, fetched from an application service with the stored user name and password,
' or renewed after a login redirect. Each new cookie goes through SetCookie, which updates
' LastUpdate and can save the cookie to a file. RenewAuth uses that time to refuse another renewal
' within 60 seconds. The cookie is kept in plain and protected forms, as in the custom scheme.
Imports System.Net

Namespace Data.WebAuth

	Friend Class AuthDataForms
		Inherits AuthDataBaseUserPassword

		Public Overrides ReadOnly Property DisplayName As String
			Get
				Return If(Not String.IsNullOrEmpty(UserName), MyBase.DisplayName & " - " & UserName,
					If(Not String.IsNullOrEmpty(Cookie), MyBase.DisplayName & " - Cookie " & CookieName,
					MyBase.DisplayName))
			End Get
		End Property

		Friend Property AppServiceUrl As String
		Private CookieName As String ' to display, generate automatically
		Friend Property Cookie As String
			Get
				Return _Cookie
			End Get
			Set(value As String)
				_Cookie = AuthSecurity.GetUnprotectedValue.Invoke(value)
				_CookieEncrypted = If(_Cookie = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
				' Two hex digits of the XOR of the cookie's ASCII bytes, e.g. "AB" gives 0x41 Xor
				' 0x42 = "03"; a null cookie gives "00".
				CookieName = CRC8(_Cookie).ToString("X2", Globalization.CultureInfo.InvariantCulture)
			End Set
		End Property
		Private _Cookie As String
		Private _CookieEncrypted As String

		Private Shared Function CRC8(s As String) As Byte
			Dim code As Byte = 0
			If s Is Nothing Then Return code
			Dim buffer() As Byte = Text.Encoding.ASCII.GetBytes(s)
			For i = 0 To buffer.Length - 1
				code = code Xor buffer(i)
			Next
			Return code
		End Function
		Friend Property CookieFileName As String

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.Forms)
		End Sub

		Friend Sub New(username As String, password As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Forms, username, password)
		End Sub

		Friend Sub New(username As String, password As String, cookie As String, appServiceUrl As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Forms, username, password)
			Me.Cookie = cookie
			Me.AppServiceUrl = appServiceUrl
		End Sub

		Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
			If String.IsNullOrEmpty(AppServiceUrl) Then Parameters.Remove("app_service_url") Else Parameters("app_service_url") = AppServiceUrl
			' The plain cookie goes into Parameters, then the returned copy gets the form that
			' encrypted selects.
			If String.IsNullOrEmpty(Cookie) Then Parameters.Remove("cookie") Else Parameters("cookie") = Cookie
			Dim values = MyBase.GetParams(encrypted)
			If Not String.IsNullOrEmpty(Cookie) Then values("cookie") = If(encrypted, _CookieEncrypted, _Cookie)
			Return values
		End Function

		Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
			MyBase.SetParams(values)
			Dim value As Object = Nothing
			AppServiceUrl = If(values?.TryGetValue("app_service_url", value), CStr(value), Nothing)
			Cookie = If(values?.TryGetValue("cookie", value), CStr(value), Nothing)
		End Sub

		Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
			' Fetches from the service only when no cookie is held and both a service URL and a
			' password exist; failure is silent and the URL itself is never changed.
			If String.IsNullOrEmpty(Cookie) AndAlso Not String.IsNullOrEmpty(AppServiceUrl) AndAlso Not String.IsNullOrEmpty(Password) Then
				Dim newCookie As String = Nothing
				If CoreAuthForms.GetAuthCookieByService(AppServiceUrl, UserName, Password, newCookie) AndAlso Not String.IsNullOrEmpty(newCookie) Then
					SetCookie(newCookie)
				End If
			End If
			Return True
		End Function

		Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
			Return CoreAuthForms.SetRequestAuth(request, Cookie)
		End Function

		Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
			If String.IsNullOrEmpty(cookie) Then Return True
			If cookie.IndexOf(";"c) > 0 Then cookie = cookie.Substring(0, cookie.IndexOf(";"c))
			' Only a cookie containing the current cookie's name, or .ASPXFORMSAUTH when none is
			' held, replaces the stored one.
			Dim key = If(Me.Cookie?.IndexOf("="c) > 0, Me.Cookie.Substring(0, Me.Cookie.IndexOf("="c)), ".ASPXFORMSAUTH")
			If cookie.IndexOf(key) >= 0 Then
				SetCookie(cookie)
			End If
			Return True
		End Function

		Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer, interactive As Boolean, ByRef message As String) As Boolean
			If LastUpdate.AddSeconds(60) > DateTime.Now Then Return False ' Skip requests within 60s of the last authentication request.
			' The current cookie is passed in and may be replaced by the call.
			Dim newCookie = Me.Cookie
			Dim res = CoreAuthForms.GetAuthCookie(url, location, interactive, AppServiceUrl, UserName, Password, newCookie)
			If Not res Then Return False
			SetCookie(newCookie)
			Return True
		End Function

		Private Sub SetCookie(cookie As String)
			Me.Cookie = cookie
			LastUpdate = DateTime.Now
			' Empty cookies are never written to the file; write errors are ignored.
			If Not String.IsNullOrEmpty(CookieFileName) AndAlso Not String.IsNullOrEmpty(cookie) Then
				Try
					IO.File.WriteAllText(CookieFileName, cookie, New Text.UTF8Encoding(False))
				Catch ex As Exception
				End Try
			End If
		End Sub

	End Class

End Namespace
