' OAuth 2 scheme; all behaviour comes from AuthDataOAuthBase, given the OAuth2 method and optional
' stored parameters.
Namespace Data.WebAuth

	Friend Class AuthDataOAuth2

		Inherits AuthDataOAuthBase

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.OAuth2)
		End Sub

		Public Sub New(parameters As IDictionary(Of String, Object))
			MyBase.New(Helpers.HttpAuthenticationMethod.OAuth2, parameters)
		End Sub

	End Class

End Namespace
