Namespace Helpers
Friend Enum HttpAuthenticationMethod
	Auto = 0
	None = 1
	Basic = 2
	Windows = 3
	Forms = 4
	OAuth1 = 5
	OAuth2 = 6
	Custom = 7
End Enum

Friend Enum HttpMethod
	AUTO = 0
	''' <summary>
	''' Bracketed because Get is a keyword; values count up from AUTO, so GET is 1.
	''' </summary>
	[GET]
	POST
	PUT
	PATCH
	MERGE
	DELETE
	HEAD
End Enum

Friend Enum DownloadResult
	''' <summary>
	''' An unset DownloadResult reads as Default, which is 0.
	''' </summary>
	[Default]
	Contents
	File
	Cookie
	Data
End Enum

End Namespace
