' Obtains a forms-authentication cookie by posting credentials as JSON to a login service located
' under the site, and replays it as a Cookie header. GetAuthCookie derives the service URL from
' the request URL and a login location, tries stored credentials, and prompts through
' GetAuthCookieByServiceInteractive only when interactive is set. Each attempt returns the cookie
' ByRef, and success is judged by that cookie being non-empty.
Imports Galtario.Helpers
Imports Galtario.Helpers.NetHelper

Namespace Data.WebAuth

  Friend Class CoreAuthForms

    ''' <summary>
    ''' Always True; with no cookie the request simply goes out without one.
    ''' </summary>
    Friend Shared Function SetRequestAuth(request As Net.HttpWebRequest, cookie As String) As Boolean
      If Not String.IsNullOrEmpty(cookie) Then
        request.Headers.Add("Cookie", cookie)
      End If
      Return True
    End Function

    ' get authentication cookie given a page location
    Friend Shared Function GetAuthCookie(url As String, location As String, interactive As Boolean, ByRef appServiceUrl As String, ByRef username As String, ByRef password As String, ByRef cookie As String) As Boolean
      If String.IsNullOrEmpty(location) Then Return False

      appServiceUrl = GetAppServiceUrl(url, location)
      cookie = Nothing
      If Not String.IsNullOrEmpty(appServiceUrl) AndAlso Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(password) Then
        ' On failure the ByRef URL and credentials are cleared so the caller stops reusing them;
        ' the empty URL then also makes the interactive path return False.
        If Not GetAuthCookieByService(appServiceUrl, username, password, cookie) Then
          appServiceUrl = Nothing
          username = Nothing
          password = Nothing
        End If
        If Not String.IsNullOrEmpty(cookie) Then Return True
      End If

      If Not interactive Then Return False
      If Not GetAuthCookieByServiceInteractive(appServiceUrl, username, password, cookie) Then Return False
      If String.IsNullOrEmpty(cookie) Then Return False
      Return True
    End Function

    ' get authentication cookie given a base application service url
    Friend Shared Function GetAuthCookieByServiceInteractive(appServiceUrl As String, ByRef username As String, ByRef password As String, ByRef cookie As String) As Boolean
      cookie = Nothing
      ' Placeholders stop an empty name or password from being rejected outright; a False here
      ' (missing URL or a 404) ends before any prompt is shown.
      Dim testUser As String = If(username, "user")
      Dim testPass As String = If(password, "pass")
      If Not GetAuthCookieByService(appServiceUrl, testUser, testPass, cookie) Then Return False
      If Not String.IsNullOrEmpty(cookie) Then Return True

      ' ask the user for username and password
      Dim targetName As String = NetHelper.GetTargetName(appServiceUrl)

      ' try and get the password three times
      For ix As Integer = 3 To 1 Step -1
        ' Cancel, like three attempts without a cookie, returns True with an empty cookie, which
        ' GetAuthCookie treats as failure.
        If CredentialsUI.PromptForPassword(targetName, username, password) = MsgBoxResult.Cancel Then Return True
        If Not GetAuthCookieByService(appServiceUrl, username, password, cookie) Then Return False
        If Not String.IsNullOrEmpty(cookie) Then Exit For
      Next
      Return True
    End Function

    ' get an authentication cookie from the app service
    Friend Shared Function GetAuthCookieByService(appServiceUrl As String, username As String, password As String, ByRef cookie As String) As Boolean
      If String.IsNullOrEmpty(appServiceUrl) OrElse String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then Return False

      ' construct the url
      Dim loginUrl As String = appServiceUrl & If(appServiceUrl(appServiceUrl.Length - 1) = "/", "", "/") & "Authentication_JSON_AppService.axd/Login"

      ' create the params
      Dim params As New DownloadParameters(loginUrl, DownloadResult.Cookie)
      params.Method = HttpMethod.POST
      params.ContentType = "application/json"
      params.AllowAutoRedirect = False
      ' Backslashes are escaped before quotes so the backslashes added for quotes are not doubled:
      ' a"b becomes a\"b.
      params.PostData = String.Format(Globalization.CultureInfo.InvariantCulture, "{{""userName"":""{0}"",""password"":""{1}"",""createPersistentCookie"":false}}", username.Replace("\", "\\").Replace("""", "\"""), password.Replace("\", "\\").Replace("""", "\"""))

      ' make the request (bail if the service doesn't resolve)
      Dim status As Integer = Download(params)
      Select Case status
        ' Only 404 fails; any status other than 200 returns True and leaves the cookie as the
        ' caller set it.
        Case 404
          Return False

        Case 200
          ' process the result
          cookie = params.Cookie
          If Not String.IsNullOrEmpty(cookie) Then
            ' remove path
            For Each flag In New String() {"path="}
              ' Cuts from the path attribute onward, together with a preceding space and
              ' semicolon: in "name=value; path=/" path= is at 12, steps back to 10 and leaves
              ' "name=value".
              Dim ix = cookie.IndexOf(flag)
              If ix > 0 Then
                If cookie(ix - 1) = " "c Then
                  ix -= 1
                End If
                If ix > 0 AndAlso cookie(ix - 1) = ";"c Then
                  ix -= 1
                End If
                cookie = cookie.Substring(0, ix)
              End If
            Next
          End If
      End Select

      Return True
    End Function

    Private Shared Function GetAppServiceUrl(url As String, location As String) As String
      If String.IsNullOrEmpty(location) Then Return Nothing

      Dim uri As New Uri(url)
      Dim locUrl As Uri
      If IsUrl(location) Then
        locUrl = New Uri(location)
        ' An absolute location on another host yields the request URL unchanged; on the same host
        ' only its path is compared.
        If locUrl.Host <> uri.Host Then Return url
        location = locUrl.LocalPath
      End If

      ' search through each path element
      Dim urlDir As String() = uri.LocalPath.ToString.Substring(1).Split("/"c)
      Dim locDir As String() = location.Substring(1).Split("/"c)
      For ix As Integer = 0 To Math.Min(urlDir.Length, locDir.Length) - 1
        If Not String.Equals(urlDir(ix), locDir(ix), StringComparison.OrdinalIgnoreCase) Then
          ' found a mismatch
          If ix = 0 Then Exit For  ' segments don't match

          ' truncate at this element and reappend service name
          Dim seg As String = String.Join("/", urlDir, 0, ix) & "/"
          Dim urlStr As String = uri.ToString
          Return urlStr.Substring(0, urlStr.IndexOf(seg, StringComparison.Ordinal) + seg.Length)
        End If
      Next

      ' otherwise return the original path
      Dim urlAbs As String = uri.AbsoluteUri.ToString
      Return urlAbs.Substring(0, uri.GetLeftPart(UriPartial.Authority).Length)
    End Function

  End Class

End Namespace
