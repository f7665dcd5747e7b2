' OAuth 1 scheme; all behaviour comes from AuthDataOAuthBase, given the OAuth1 method and optional
' stored parameters.
Namespace Data.WebAuth

	Friend Class AuthDataOAuth1

		Inherits AuthDataOAuthBase

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.OAuth1)
		End Sub

		Public Sub New(parameters As IDictionary(Of String, Object))
			MyBase.New(Helpers.HttpAuthenticationMethod.OAuth1, parameters)
		End Sub

	End Class

End Namespace
