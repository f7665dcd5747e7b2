Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading.Tasks

''' <summary>
''' Web jobs: download, convert from a URL, the OAuth token modes and edit-connections. Pages come
''' from a listener on 127.0.0.1 that each test starts; tokens from the OAuth stand-in
''' (stubs/OAuthServer); the connection manager is the stand-in of stubs/ConnectionManager.
''' </summary>
Public Class WebJobsTests

    ''' <summary>
    ''' Served at /data.csv and expected back byte for byte. Its LF line ends match Text, which
    ''' strips CR from files it reads.
    ''' </summary>
    Private Const Csv As String = "id,name" & vbLf & "1,apple" & vbLf & "2,pear" & vbLf

    ''' <summary>
    ''' Binding port 0 lets the system pick an unused loopback port, which is read and released. The
    ''' port is only likely free, since another process can take it before the caller binds it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>Serves the test pages; any other path is 404.</summary>
    Private NotInheritable Class WebServer
        Implements IDisposable
        ''' <summary>
        ''' Replaced on each failed bind attempt; Serve and Dispose use the last one.
        ''' </summary>
        Private Listener As HttpListener
        ''' <summary>
        ''' Ends with "/", so tests append page paths such as "data.csv" directly.
        ''' </summary>
        Friend ReadOnly Url As String

        ''' <summary>Another process may take the free port before the listener binds it: then try another.</summary>
        Friend Sub New()
            For attempt = 1 To 5
                Url = $"http://127.0.0.1:{FreePort()}/"
                Listener = New HttpListener
                Listener.Prefixes.Add(Url)
                Try
                    Listener.Start()
                    Exit For
                Catch ex As HttpListenerException When attempt < 5
                    Listener.Close()
                End Try
            Next
            ' The listener is already started here, so requests made right after construction are
            ' queued, not refused.
            Task.Run(AddressOf Serve)
        End Sub

        ''' <summary>
        ''' Handles one request at a time until GetContext throws, which happens once Dispose closes
        ''' the listener; that is the loop's only exit.
        ''' </summary>
        Private Sub Serve()
            Do
                Dim c As HttpListenerContext
                Try
                    c = Listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                Dim status = 200, body As String
                Select Case c.Request.Url.AbsolutePath
                    Case "/data.csv" : body = Csv
                    ' The same two rows as Csv, as JSON, so every page converts to one expected
                    ' result.
                    Case "/data.json" : body = "[{""id"":1,""name"":""apple""},{""id"":2,""name"":""pear""}]"
                    Case "/table.htm"
                        ' An HTML table with a th header row and the same two rows.
                        body = "<!DOCTYPE html>" & vbLf & "<html><head><title>t</title></head><body><table><tr><th>id</th><th>name</th></tr>" &
                               "<tr><td>1</td><td>apple</td></tr><tr><td>2</td><td>pear</td></tr></table></body></html>"
                    ' The access token is written with the "\/" escape, and a nested object comes
                    ' before refresh_token, so the program's JSON reading is tested on both.
                    Case "/nested/token" : body = "{""access_token"":""a\/1"",""user"":{""id"":""u1""},""refresh_token"":""r1"",""expires_in"":3600}"
                    ' An error body that is still sent with status 200.
                    Case "/error/token" : body = "{""error"":""invalid_grant""}"
                    ' The p query value fills both columns, so each saved page shows which request
                    ' it answered: /page?p=2 gives "id,page" then "2,2".
                    Case "/page" : body = $"id,page{vbLf}{c.Request.QueryString("p")},{c.Request.QueryString("p")}{vbLf}"
                    Case "/echo"
                        ' The answer is the method and the request body, so a test can see whether
                        ' data was posted.
                        Using reader As New StreamReader(c.Request.InputStream)
                            body = c.Request.HttpMethod & " " & reader.ReadToEnd()
                        End Using
                    Case Else : status = 404 : body = "missing"
                End Select
                Dim bytes = Encoding.UTF8.GetBytes(body)
                c.Response.StatusCode = status
                ' The length is set before writing, so the response is sent with a fixed
                ' Content-Length.
                c.Response.ContentLength64 = bytes.Length
                c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                c.Response.Close()
            Loop
        End Sub

        ''' <summary>
        ''' Closing the listener makes the waiting GetContext throw and ends Serve.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class

    ''' <summary>The OAuth stand-in for client "cid" with secret "csecret".</summary>
    Private NotInheritable Class OAuthServer
        Implements IDisposable
        ''' <summary>
        ''' The helper server process; only the one from the successful attempt is kept.
        ''' </summary>
        Private Proc As Process
        Friend ReadOnly Url As String

        ''' <summary>
        ''' The helper server gets the port, client id and secret as arguments, and its first output
        ''' line must be "listening". Any other line means the port was taken, and a fresh port is
        ''' tried, at most five times.
        ''' </summary>
        Friend Sub New()
            For attempt = 1 To 5
                Dim port = FreePort()
                Url = $"http://127.0.0.1:{port}/"
                Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .UseShellExecute = False}
                For Each a In {Path.Combine(AppContext.BaseDirectory, "OAuthServer.dll"), port.ToString(), "cid", "csecret"}
                    info.ArgumentList.Add(a)
                Next
                Proc = Process.Start(info)
                ' ReadLine blocks until the child writes a line or closes its output; Nothing at
                ' end of output also counts as a failed attempt.
                Dim line = Proc.StandardOutput.ReadLine()
                ' On the fifth attempt the assertion fails the test with the line received. On
                ' success the loop ends with Proc and Url from this attempt.
                If line = "listening" OrElse attempt = 5 Then Assert.Equal("listening", line) : Exit For
                ' The failed child is waited for so that none is left running before the next try.
                Proc.WaitForExit()
            Next
        End Sub

        ''' <summary>
        ''' The server runs until killed; waiting for its exit makes sure it has ended before the
        ''' handle is released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Proc.Kill()
            Proc.WaitForExit()
            Proc.Dispose()
        End Sub
    End Class

    ''' <summary>A scratch folder with oauth.txt, key=value OAuth 2 settings for a server at url.</summary>
    Private Shared Function SettingsFolder(url As String, ParamArray extra As String()) As String
        ' The token and revoke URLs are url with "token" and "revoke" appended, so url must end
        ' with "/". The extra lines follow the standard settings.
        Dim dir = Gsql.NewFolder()
        File.WriteAllLines(Path.Combine(dir, "oauth.txt"),
            {"client_id=cid", "client_secret=csecret", $"get_token_url={url}token", $"refresh_token_url={url}token",
             $"revoke_token_url_format={url}revoke", "redirect_uri=http://localhost/cb", "code=abc"}.Concat(extra))
        Return dir
    End Function

    ''' <summary>
    ''' Drops CR so comparisons use LF line ends on every platform.
    ''' </summary>
    Private Shared Function Text(dir As String, name As String) As String
        Return File.ReadAllText(Path.Combine(dir, name)).Replace(vbCr, "")
    End Function

    <Fact>
    Public Sub DownloadGetsToFileAndPostsToConsole()
        Using web As New WebServer
            Dim dir = Gsql.NewFolder()
            Dim r = Gsql.Run(dir, "download", web.Url & "data.csv", "data.csv")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal(Csv, Text(dir, "data.csv"))

            ' /PostData makes the request a POST with that body. With no file name, the answer
            ' goes to the console.
            r = Gsql.Run(dir, "download", web.Url & "echo", "/PostData=a=1&b=2")
            Assert.Equal("POST a=1&b=2", r.Output.Trim())
        End Using
    End Sub

    <Fact>
    Public Sub DownloadNumberedPages()
        Using web As New WebServer
            Dim dir = Gsql.NewFolder()
            ' {$page} becomes each page number from 1 to 3, and each page is saved with a
            ' two-digit suffix before the extension: page.csv gives page-01.csv to page-03.csv.
            Dim r = Gsql.Run(dir, "download", web.Url & "page?p={$page}", "page.csv", "/Pages=3")
            Assert.Equal(0, r.ExitCode)
            For n = 1 To 3
                Assert.Equal($"id,page{vbLf}{n},{n}{vbLf}", Text(dir, $"page-0{n}.csv"))
            Next
            ' /Pages=3 stops after the third page.
            Assert.False(File.Exists(Path.Combine(dir, "page-04.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadTaskList()
        Using web As New WebServer
            Dim dir = Gsql.NewFolder()
            ' A plain task file holds one task per line: the URL, a space, then the file name.
            File.WriteAllText(Path.Combine(dir, "tasks.txt"), $"{web.Url}data.csv a.csv{vbLf}{web.Url}page?p=7 b.csv{vbLf}")
            ' "@" marks the argument as a task file, read from the working folder.
            Dim r = Gsql.Run(dir, "download", "@tasks.txt")
            Assert.Equal(0, r.ExitCode)
            Assert.Equal(Csv, Text(dir, "a.csv"))
            Assert.Equal($"id,page{vbLf}7,7{vbLf}", Text(dir, "b.csv"))

            ' A headed task file; the task after a paged one is saved too.
            File.WriteAllText(Path.Combine(dir, "head.txt"), $"URL;FileName;PostData;Pages{vbLf}{web.Url}page?p={{$page}};p.csv;;2{vbLf}{web.Url}data.csv;c.csv;;{vbLf}")
            ' The headed file separates fields with ";" and leaves PostData empty. The first task
            ' has 2 pages, so p.csv yields p-01.csv and p-02.csv.
            Gsql.Run(dir, "download", "@head.txt")
            Assert.Equal($"id,page{vbLf}2,2{vbLf}", Text(dir, "p-02.csv"))
            Assert.Equal(Csv, Text(dir, "c.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsCsvJsonAndHtmlPagesToCsvAndJson()
        Using web As New WebServer
            For Each page In {"data.csv", "data.json", "table.htm"}
                Dim dir = Gsql.NewFolder()
                Dim r = Gsql.Run(dir, "convert", web.Url & page, "out.csv")
                Assert.Equal(0, r.ExitCode)
                ' The CSV written uses ";" as separator and quotes the text column but not the
                ' numeric id.
                Assert.Equal("id;""name""" & vbLf & "1;""apple""" & vbLf & "2;""pear""", Text(dir, "out.csv").Trim())

                r = Gsql.Run(dir, "convert", web.Url & page, "out.json")
                Assert.Equal(0, r.ExitCode)
                ' The JSON keeps id as a number and name as a string; line breaks are removed to
                ' compare one string.
                Assert.Equal("[{""id"":1,""name"":""apple""},{""id"":2,""name"":""pear""}]", Text(dir, "out.json").Replace(vbLf, ""))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MissingPageStatusBecomesConvertExitCodeAndIsEchoedByDownload()
        Using web As New WebServer
            Dim dir = Gsql.NewFolder()
            Dim r = Gsql.Run(dir, "convert", web.Url & "missing.csv", "out.csv")
            ' The process exit status keeps the low byte of 404 outside Windows.
            Assert.Equal(If(OperatingSystem.IsWindows(), 404, 404 And &HFF), r.ExitCode)
            ' The status code and its reason phrase are printed, and no output file is created.
            Assert.Contains("404 Not Found", r.Output)
            Assert.False(File.Exists(Path.Combine(dir, "out.csv")))

            r = Gsql.Run(dir, "download", web.Url & "missing.csv", "out.csv")
            ' download reports the failed URL followed by its status.
            Assert.Contains(web.Url & "missing.csv 404 Not Found", r.Output)
        End Using
    End Sub

    <Fact>
    Public Sub GetTokenWritesTokenJson()
        Using auth As New OAuthServer
            Dim dir = SettingsFolder(auth.Url)
            ' /TokenJson names the file, in the working folder, that receives the token.
            Dim r = Gsql.Run(dir, "get-token", "oauth.txt", "/TokenJson=token.json")
            Assert.Equal(0, r.ExitCode)
            Dim json = Text(dir, "token.json")
            ' Each key once: valid_to was listed a second time.
            Assert.Equal(2, json.Split("""valid_to""").Length)
            Using doc = JsonDocument.Parse(json)
                Assert.StartsWith("access-", doc.RootElement.GetProperty("access_token").GetString())
                Assert.StartsWith("refresh-", doc.RootElement.GetProperty("refresh_token").GetString())
                Assert.Equal("Bearer", doc.RootElement.GetProperty("token_type").GetString())
                ' expires_in is read back as a JSON string.
                Assert.Equal("3600", doc.RootElement.GetProperty("expires_in").GetString())
            End Using
        End Using
        ' Keys after a nested object are kept; an escaped "\/" is read as "/".
        Using web As New WebServer
            ' Without /TokenJson the token JSON goes to the console. These settings point at the
            ' fixed /nested/token body.
            Dim r = Gsql.Run(SettingsFolder(web.Url & "nested/"), "get-token", "oauth.txt")
            Assert.Equal(0, r.ExitCode)
            Dim token = JsonDocument.Parse(r.Output).RootElement
            Assert.Equal("r1", token.GetProperty("refresh_token").GetString())
            Assert.Equal("a/1", token.GetProperty("access_token").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub RefreshAndRevokeTokenFromJsonSettings()
        Using auth As New OAuthServer
            Dim dir = Gsql.NewFolder()
            ' The same keys as oauth.txt, as JSON; doubled braces in the interpolated string give
            ' the object's literal braces.
            File.WriteAllText(Path.Combine(dir, "oauth.json"),
                $"{{""client_id"":""cid"",""client_secret"":""csecret"",""code"":""abc"",""redirect_uri"":""http://localhost/cb""," &
                $"""get_token_url"":""{auth.Url}token"",""refresh_token_url"":""{auth.Url}token"",""revoke_token_url_format"":""{auth.Url}revoke""}}")
            Dim first = JsonDocument.Parse(Gsql.Run(dir, "get-token", "oauth.json").Output).RootElement.GetProperty("refresh_token").GetString()

            ' /RefreshToken supplies the token from get-token, and the answer is written to
            ' token.json.
            Dim r = Gsql.Run(dir, "refresh-token", "oauth.json", "/RefreshToken=" & first, "/TokenJson=token.json")
            Assert.Equal(0, r.ExitCode)
            Dim second = JsonDocument.Parse(Text(dir, "token.json")).RootElement.GetProperty("refresh_token").GetString()
            ' A refresh returns a new refresh token, so the two differ.
            Assert.NotEqual(first, second)

            ' Revoking succeeds silently, with exit code 0 and no output.
            r = Gsql.Run(dir, "revoke-token", "oauth.json", "/RefreshToken=" & second)
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("", r.Output)
            ' The revoked token is refused by the server, and its answer is reported.
            r = Gsql.Run(dir, "refresh-token", "oauth.json", "/RefreshToken=" & second)
            ' A refused refresh exits with 3 and prints the server's error.
            Assert.Equal(3, r.ExitCode)
            Assert.Contains("invalid_grant", r.Output)
        End Using
        ' An error answered with status 200 is an error too.
        Using web As New WebServer
            ' /error/token answers with the error body and status 200.
            Dim r = Gsql.Run(SettingsFolder(web.Url & "error/"), "refresh-token", "oauth.txt", "/RefreshToken=r1")
            Assert.Equal(3, r.ExitCode)
            Assert.Contains("invalid_grant", r.Output)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshWithoutRefreshTokenGetsNewToken()
        Using auth As New OAuthServer
            ' With no refresh token given, refresh-token still returns an access token.
            Dim r = Gsql.Run(SettingsFolder(auth.Url), "refresh-token", "oauth.txt")
            Assert.Equal(0, r.ExitCode)
            Assert.StartsWith("access-", JsonDocument.Parse(r.Output).RootElement.GetProperty("access_token").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub AuthCodeAndUnknownOAuthVersionEndWithExitCode3()
        ' Neither sends a request.
        Dim dir = SettingsFolder("http://127.0.0.1:9/", "authorization_url=http://localhost/authorize", "scope=read")
        Dim r = Gsql.Run(dir, "get-auth-code", "oauth.txt")
        Assert.Equal(3, r.ExitCode)
        ' get-auth-code ends with exit code 3, and the message is its whole output.
        Assert.Equal("Interactive mode not supported", r.Output.Trim())

        ' auth_method=Basic is neither OAuth version, so get-token stops with exit code 3.
        File.WriteAllLines(Path.Combine(dir, "basic.txt"), {"auth_method=Basic", "client_id=cid"})
        r = Gsql.Run(dir, "get-token", "basic.txt")
        Assert.Equal(3, r.ExitCode)
        Assert.Contains("neither OAuth 1.0 nor OAuth 2.0", r.Output)
    End Sub

    <Fact>
    Public Sub EditConnectionsStartsManagerWithTheLocationFile()
        Dim dir = Gsql.NewFolder()
        ' The connection manager prints the configuration path it is given. By default that path
        ' is a config file in the working folder.
        Dim r = Gsql.Run(dir, "edit-connections")
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("Connection manager: " & Path.Combine(dir, "gsqlcmd.config"), r.Output.Trim())

        ' A new account, whose data folder does not exist yet.
        Dim data = Path.Combine(dir, "data")
        ' XDG_DATA_HOME is set for this run only, so the user location falls under a folder the
        ' test owns, which the program must handle not existing yet.
        r = Gsql.RunWith(New Dictionary(Of String, String) From {{"XDG_DATA_HOME", data}}, dir, "edit-connections", "/Location=User")
        ' The user file lies two subfolders below the data folder.
        Assert.Equal("Connection manager: " & Path.Combine(data, "Galtario", "gsqlcmd", "gsqlcmd.config"), r.Output.Trim())

        r = Gsql.Run(dir, "edit-connections", "/Location=App")
        ' The App location is the .exe.config file beside the built program, not the working
        ' folder.
        Assert.Equal("Connection manager: " & Path.Combine(AppContext.BaseDirectory, "gsqlcmd.exe.config"), r.Output.Trim())
    End Sub

End Class
