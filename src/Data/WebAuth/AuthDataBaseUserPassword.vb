Namespace Data.WebAuth

	''' <summary>
	''' Holds a username and password credential for an HTTP authentication method, keeping the
	''' password in both plain and protected form, and moves both through the base class parameter
	''' dictionary.
	''' </summary>
	Friend MustInherit Class AuthDataBaseUserPassword
		Inherits AuthDataBase

		Friend Property UserName As String
		Friend Property Password As String
			Get
				Return _Password
			End Get
			Set(value As String)
				' Unprotecting first lets either form be assigned: if the value comes back
				' unchanged it is treated as plain and protected here; otherwise the input is kept
				' as the protected form.
				_Password = AuthSecurity.GetUnprotectedValue.Invoke(value)
				_PasswordEncrypted = If(_Password = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
			End Set
		End Property
		Private _Password As String
		Private _PasswordEncrypted As String

		Private Protected Sub New(authMethod As Helpers.HttpAuthenticationMethod)
			MyBase.New(authMethod)
		End Sub

		Friend Sub New(authMethod As Helpers.HttpAuthenticationMethod, username As String, password As String)
			MyBase.New(authMethod)
			Me.UserName = username
			Me.Password = password
		End Sub

		Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
			' Written into Parameters before the base call so that the returned copy carries both
			' keys.
			Parameters("username") = UserName
			Parameters("password") = Password
			Dim values = MyBase.GetParams(encrypted)
			' The base copy holds the plain password; this swaps in the protected form when
			' encrypted output is asked for.
			values("password") = If(encrypted, _PasswordEncrypted, _Password)
			Return values
		End Function

		Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
			MyBase.SetParams(values)
			Dim value As Object = Nothing
			' A null dictionary or a missing key sets the property to Nothing instead of keeping
			' its old value.
			UserName = If(values?.TryGetValue("username", value), CStr(value), Nothing)
			Password = If(values?.TryGetValue("password", value), CStr(value), Nothing)
		End Sub

	End Class

End Namespace
