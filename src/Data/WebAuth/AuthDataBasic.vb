' Sends a user name and password with Basic authentication and may ask for new credentials on
' renewal. CredentialUsed records whether the current password has been sent. RenewAuth reports
' success without prompting when a password exists but hasn't been sent yet; otherwise it asks for
' fresh credentials only when interactive.
Imports System.Net

Namespace Data.WebAuth

	Friend Class AuthDataBasic
		Inherits AuthDataBaseUserPassword

		Private CredentialUsed As Boolean

		Public Overrides ReadOnly Property DisplayName As String
			Get
				Return If(String.IsNullOrEmpty(UserName), MyBase.DisplayName, MyBase.DisplayName & " - " & UserName)
			End Get
		End Property

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.Basic)
		End Sub

		Friend Sub New(username As String, password As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Basic, username, password)
		End Sub

		Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
			If String.IsNullOrEmpty(Password) Then Return True ' Application default User
			CredentialUsed = True
			Return CoreAuthWindows.SetRequestAuth(request, UserName, Password, True)
		End Function

		Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer, interactive As Boolean, ByRef message As String) As Boolean
			If Not CredentialUsed AndAlso Not String.IsNullOrEmpty(Password) Then
				Return True
			ElseIf interactive Then
				Dim newUserName = String.Empty
				Dim newPassword = String.Empty
				Dim res = CoreAuthWindows.GetAuthData(url, newUserName, newPassword, True)
				If Not res Then Return False
				UserName = newUserName
				Password = newPassword
				' Clearing the flag lets the next request try the new credentials before another
				' prompt.
				CredentialUsed = False
				LastUpdate = DateTime.Now
				Return True
			Else
				Return False
			End If
		End Function

	End Class

End Namespace
