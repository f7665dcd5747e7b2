' Key names shared by the authentication parameter dictionaries, so code that reads, writes, packs
' or serializes those dictionaries uses the same spelling for each field.
Option Strict On
Option Explicit On

Namespace Data.WebAuth
Friend Class AuthFields
  Public Const ServiceUrl As String = "service_url"
  Public Const TestedUrl As String = "tested_url"
  Public Const Name As String = "name"
  Public Const Cached As String = "cached"
  Public Const AuthMethod As String = "auth_method"
  Public Const UserName As String = "username"
  Public Const Password As String = "password"
  Public Const Cookie As String = "cookie"
  Public Const AppServiceUrl As String = "app_service_url"
  Public Const UrlParameters As String = "url_parameters"
  Public Const AuthorizationHeader As String = "authorization_header"
  Public Const LastUpdate As String = "last_update"

End Class
End Namespace
