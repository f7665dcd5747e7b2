' A stand-in for the real OAuth sign-in service, which is not rebuilt here. It serves a plain OAuth 2
' token endpoint on 127.0.0.1 so that the program's own token requests, parsing and token files run.
'
' Usage: dotnet OAuthServer.dll <port> <client_id> <client_secret>
'   POST /token   grant_type=authorization_code (with code) | client_credentials | refresh_token
'                 with client_id and client_secret: 200 {"access_token","refresh_token","expires_in","token_type"}
'   POST /revoke  token=<refresh or access token>: 200 {} and the token is forgotten
' Anything else answers 400 or 401 with {"error":"..."}. It prints "listening" once ready.
Imports System.Net
Imports System.Text
Imports System.Web

Friend Module Program

    Private ClientId As String
    Private ClientSecret As String
    Private ReadOnly Tokens As New HashSet(Of String)
    Private Counter As Integer

    Friend Sub Main(args As String())
        ClientId = args(1)
        ClientSecret = args(2)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening")
        Console.Out.Flush()
        Do
            Dim context = listener.GetContext()
            Dim status As Integer
            Dim body = Answer(context.Request, status)
            Dim bytes = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest, ByRef status As Integer) As String
        Dim form As Specialized.NameValueCollection
        Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
            form = HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        status = 400
        If request.HttpMethod <> "POST" Then Return "{""error"":""invalid_request""}"

        Select Case request.Url.AbsolutePath
            Case "/token"
                If form("client_id") <> ClientId OrElse form("client_secret") <> ClientSecret Then
                    status = 401
                    Return "{""error"":""invalid_client""}"
                End If
                Select Case form("grant_type")
                    Case "authorization_code"
                        If String.IsNullOrEmpty(form("code")) Then Return "{""error"":""invalid_grant""}"
                    Case "client_credentials"
                    Case "refresh_token"
                        If Not Tokens.Remove("refresh:" & form("refresh_token")) Then Return "{""error"":""invalid_grant""}"
                    Case Else
                        Return "{""error"":""unsupported_grant_type""}"
                End Select
                Counter += 1
                Dim access = "access-" & Counter
                Dim refresh = "refresh-" & Counter
                Tokens.Add("access:" & access)
                Tokens.Add("refresh:" & refresh)
                status = 200
                Return "{""access_token"":""" & access & """,""refresh_token"":""" & refresh &
                       """,""expires_in"":3600,""token_type"":""Bearer""}"
            Case "/revoke"
                Dim token = form("token")
                If Not Tokens.Remove("refresh:" & token) AndAlso Not Tokens.Remove("access:" & token) Then
                    Return "{""error"":""invalid_token""}"
                End If
                status = 200
                Return "{}"
        End Select
        status = 404
        Return "{""error"":""not_found""}"
    End Function

End Module
