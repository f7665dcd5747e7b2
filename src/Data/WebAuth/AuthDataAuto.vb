' Picks an authentication scheme from the server's first challenge and then passes every call on
' to it. Until ActualAuthData is set, the URL, request and cookie hooks succeed without changing
' anything, so the first request goes out without authentication. RenewAuth reads the failed
' response's status code, redirect location and authenticate header. It then builds a Windows,
' Forms or Basic object with the same user name and password, and lets that object handle the
' renewal.
Imports System.Net

Namespace Data.WebAuth

	Friend Class AuthDataAuto
		Inherits AuthDataBaseUserPassword

		''' <summary>
		''' Stays Nothing until RenewAuth picks a scheme; once set, this class never replaces it,
		''' and every later call goes straight to it.
		''' </summary>
		Friend Property ActualAuthData As IAuthData

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.Auto)
		End Sub

		Friend Sub New(username As String, password As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Auto, username, password)
		End Sub

		Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
			Return If(ActualAuthData Is Nothing, True, ActualAuthData.SetUrlAuth(url, message))
		End Function

		Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
			Return If(ActualAuthData Is Nothing, True, ActualAuthData.SetRequestAuth(request, message))
		End Function

		Friend Overrides Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean
			Return If(ActualAuthData Is Nothing, True, ActualAuthData.UpdateCookie(url, cookie, message))
		End Function

		Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer, interactive As Boolean, ByRef message As String) As Boolean
			If ActualAuthData IsNot Nothing Then
				Return ActualAuthData.RenewAuth(url, location, authenticate, statusCode, interactive, message)
			End If
			Select Case statusCode
				Case 302 ' Found (redirect to login page)
					' A redirect whose location starts with the error page path is taken as
					' Windows authentication; any other 302 is taken as a redirect to a Forms
					' login page.
					If Not String.IsNullOrEmpty(location) AndAlso location.IndexOf("/Error.htm?aspxerrorpath=") = 0 Then
						ActualAuthData = New AuthDataWindows(UserName, Password)
					Else
						ActualAuthData = New AuthDataForms(UserName, Password)
					End If
				Case 400, 401, 405 ' Bad Request / Unauthorized / Method Not Allowed
					If Not String.IsNullOrEmpty(authenticate) Then
						If authenticate.IndexOf("NTLM") >= 0 Then
							ActualAuthData = New AuthDataWindows(UserName, Password)
						ElseIf authenticate.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
							ActualAuthData = New AuthDataBasic(UserName, Password)
						End If
					End If
			End Select
			' Other status codes, or a challenge naming neither NTLM nor Basic, leave no scheme
			' chosen, so renewal fails.
			If ActualAuthData Is Nothing Then
				Return False
			End If
			Return ActualAuthData.RenewAuth(url, location, authenticate, statusCode, interactive, message)
		End Function

	End Class

End Namespace
