' Stands for no authentication and keeps every inherited hook unchanged.
Namespace Data.WebAuth

	Friend Class AuthDataNone
		Inherits AuthDataBase

		Friend Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.None)
		End Sub

	End Class

End Namespace
