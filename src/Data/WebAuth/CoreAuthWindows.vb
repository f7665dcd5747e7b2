' Applies Windows or Basic authentication to requests and checks credentials entered at a prompt.
' GetAuthData prompts up to three times, testing each pair with a HEAD request authenticated by
' SetRequestAuth and retried once with GET on a 404 or 500.
Imports System.Convert
Imports Galtario.Helpers
Imports Galtario.Helpers.NetHelper
Imports System.Security.Principal
Imports System.Text

Namespace Data.WebAuth

  Friend Class CoreAuthWindows

    Friend Shared Function SetRequestAuth(request As Net.HttpWebRequest, username As String, password As String, useBasic As Boolean) As Boolean
      If useBasic Then
        ' if username or password specified then use it
        If Not String.IsNullOrEmpty(username) OrElse Not String.IsNullOrEmpty(password) Then
          ' Example: user a and password b give "a:b", sent as "Basic YTpi"; with both empty no
          ' header is added.
          request.Headers(Net.HttpRequestHeader.Authorization) = "Basic " & ToBase64String(Encoding.UTF8.GetBytes(username & ":" & password))
        End If
      Else
        If String.IsNullOrEmpty(username) AndAlso String.IsNullOrEmpty(password) Then
          ' No credentials means the current Windows identity is used; PreAuthenticate makes later
          ' requests to the same URI send credentials without waiting for a 401.
          request.UseDefaultCredentials = True
        Else
          request.Credentials = New Net.NetworkCredential(username, password, Nothing)
        End If
        request.PreAuthenticate = True
      End If
      Return True
    End Function

    Friend Shared Function GetAuthData(url As String, ByRef username As String, ByRef password As String, useBasic As Boolean) As Boolean
      username = String.Empty
      password = String.Empty

      Dim targetName As String = GetTargetName(url)
      ' Returns False on Cancel or after three rejected attempts.
      For ix As Integer = 3 To 1 Step -1
        If CredentialsUI.PromptForPassword(targetName, username, password) = MsgBoxResult.Cancel Then Return False
        If TestCredentials(url, username, password, useBasic) Then Return True
      Next
      Return False
    End Function

    Private Shared Function TestCredentials(url As String, username As String, password As String, useBasic As Boolean) As Boolean
      Return TestCredentials(url, username, password, useBasic, HttpMethod.HEAD)
    End Function

    Private Shared Function TestCredentials(url As String, username As String, password As String, useBasic As Boolean, method As HttpMethod) As Boolean
      Dim params As New DownloadParameters(url, DownloadResult.Contents)
      params.Method = method
      params.AllowAutoRedirect = True
      params.SetRequestAuth = Function(request As Net.HttpWebRequest, ByRef message As String) SetRequestAuth(request, username, password, useBasic)
      Dim result As Integer = Download(params)
      Select Case result
        ' 405 and 501 reject the method rather than the credentials, so they count as accepted
        ' like 200 and 302; only 401 is a clear rejection.
        Case 200, 302, 405, 501
          Return True
        Case 401
          Return False
        Case 404, 500
          ' The GET retry is final, since only a HEAD call retries.
          If method = HttpMethod.HEAD Then Return TestCredentials(url, username, password, useBasic, HttpMethod.GET)
          Return False
        Case Else
          Return False
      End Select
    End Function

    Friend Shared Function GetDomainUserName() As String
      Dim user As String = Nothing

      Try
        If OperatingSystem.IsWindows() Then
          user = WindowsIdentity.GetCurrent.Name.ToString
        End If
      Catch ex As Exception
      End Try

      ' Errors from the Windows identity lookup are ignored; the environment's domain and user
      ' name, joined by a backslash, serve as fallback, and Nothing is returned if both fail.
      If String.IsNullOrEmpty(user) Then
        Try
          user = Environment.UserDomainName & "\" & Environment.UserName
        Catch ex As Exception
        End Try
      End If

      Return user
    End Function

  End Class

End Namespace
