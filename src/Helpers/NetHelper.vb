' Performs HTTP downloads with HttpWebRequest, driven by one mutable DownloadParameters object
' that carries both the request settings and every result. Download stamps the start time and
' hands off to DownloadInternal. DownloadInternal builds a request with CreateRequest, runs it
' with ProcessRequest, then reads the status code to retry once, follow a redirect or renew
' authentication, recursing with the same parameter object. Optional callbacks on that object can
' veto or decorate the request, store cookies and renew credentials. Smaller helpers turn status
' numbers into names, pick a file name from a URL, build a display name and recognise absolute
' http/https URLs.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Threading

#End Region

Namespace Helpers

    Friend NotInheritable Class NetHelper
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The number is looked up as an HttpStatusCode name first, then as a WebExceptionStatus
        ''' name, and otherwise returned as invariant digits, because StatusCode values set in this
        ''' class hold either kind. For example, 404 gives "NotFound".
        ''' </summary>
        Public Shared Function GetWebErrorMessage(statusCode As Integer) As String
            If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then
                Return CType(statusCode, HttpStatusCode).ToString()
            ElseIf [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then
                Return CType(statusCode, WebExceptionStatus).ToString()
            Else
                Return statusCode.ToString(CultureInfo.InvariantCulture)
            End If
        End Function

        ''' <summary>
        ''' A "symbols" value in the query wins over the path. For example,
        ''' "/q?symbols=%7BAB%7D&amp;x=1" yields "AB" after cutting at "&amp;" and removing the
        ''' encoded braces. Without it, "/a/b/" yields "b" and "/" yields "index.htm".
        ''' </summary>
        Friend Shared Function GetFileName(url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing

            url = (New Uri(url)).PathAndQuery

            Dim queryIndex As Integer = url.IndexOf("?"c)
            If queryIndex > 0 Then
                For Each keyword As String In {"?symbols="}
                    ' The search starts at the first question mark, so the keyword only matches
                    ' when "symbols" is the first query parameter.
                    Dim index As Integer = url.IndexOf(keyword, queryIndex, StringComparison.Ordinal)
                    If index > 0 Then
                        index += keyword.Length
                        Dim result As String = url.Substring(index)
                        index = result.IndexOf("&"c)
                        If index > 0 Then result = result.Substring(0, index)
                        result = result.Replace("%7B", "").Replace("%7D", "")
                        ' Within the extracted value, anything up to an "=" is dropped and
                        ' anything after a ";" is cut off.
                        If result.IndexOf("="c) > 0 Then result = result.Substring(result.IndexOf("="c) + 1)
                        If result.IndexOf(";"c) > 0 Then result = result.Substring(0, result.IndexOf(";"c))
                        Return result
                    End If
                Next
                url = url.Substring(0, url.IndexOf("?"c))
            End If

            If url.EndsWith("/", StringComparison.Ordinal) Then url = url.Substring(0, url.Length - 1)
            If url.IndexOf(";"c) > 0 Then url = url.Substring(0, url.IndexOf(";"c))
            Dim parts() As String = url.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Return "index.htm"

            Return parts(parts.Length - 1)
        End Function

        ''' <summary>
        ''' The string must parse as an absolute Uri, or the Uri constructor throws.
        ''' </summary>
        Friend Shared Function GetTargetName(url As String) As String
            Dim uri As New Uri(url)
            Return GetTargetName(uri)
        End Function

        Friend Shared Function GetTargetName(url As Uri) As String
            Dim scheme As String = url.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
            Dim path As String = url.GetComponents(UriComponents.Path, UriFormat.Unescaped)

            ' Scheme and host are joined to the unescaped path with a slash. A line break is
            ' inserted after that slash when the two parts together exceed 60 characters, so long
            ' targets display on two lines.
            Return scheme & "/" & If(scheme.Length + path.Length > 60, vbCrLf, Nothing) & path
        End Function

        Friend Shared Function IsUrl(value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length < 15 Then Return False
            If value(6) <> "/"c OrElse value(0) <> "h"c OrElse value(1) <> "t"c OrElse value(2) <> "t"c OrElse value(3) <> "p"c Then Return False
            If value(4) = "s"c Then
                Return value(5) = ":"c AndAlso value(7) = "/"c
            End If
            Return value(4) = ":"c AndAlso value(5) = "/"c
        End Function

        ''' <summary>
        ''' Each call resets the per-attempt state (start ticks, ActualUrl, Location), so a retry or
        ''' redirect that calls this again starts clean. It returns Nothing whenever a callback
        ''' refuses or the body cannot be sent, leaving StatusCode and Message set for
        ''' DownloadInternal to return.
        ''' </summary>
        Friend Shared Function CreateRequest(p As DownloadParameters) As HttpWebRequest
            If p?.Url Is Nothing Then Return Nothing

            p.WebRequestStartTicks = Now.Ticks
            p.ActualUrl = p.Url.ToString()
            p.Location = Nothing

            Dim authError As String = Nothing
            ' With no SetUrlAuth callback, the nullable comparison yields Nothing, the If treats
            ' that as false, and the request goes ahead. Only an explicit non-True result cancels
            ' it with 401.
            If p.SetUrlAuth?.Invoke(p.ActualUrl, authError) <> True Then
                p.Canceled = True
                p.StatusCode = 401
                p.Message = If(authError, HttpStatusCode.Unauthorized.ToString())
                Return Nothing
            End If

            Dim request As HttpWebRequest = CType(WebRequest.Create(p.ActualUrl), HttpWebRequest)
            request.AllowAutoRedirect = p.AllowAutoRedirect
            If Not String.IsNullOrEmpty(p.Accept) Then request.Accept = p.Accept
            If Not String.IsNullOrEmpty(p.UserAgent) Then request.UserAgent = p.UserAgent
            If Not String.IsNullOrEmpty(p.Referer) Then
                request.Referer = p.Referer
            ElseIf p.ActualUrl.IndexOf("finance-services.msn.com", StringComparison.Ordinal) > 0 Then
                request.Referer = "https://www.msn.com/en-us/money/"
            End If

            If p.Timeout > 0 Then request.Timeout = p.Timeout
            If Not String.IsNullOrEmpty(p.AcceptEncoding) Then request.Headers.Add("Accept-Encoding", p.AcceptEncoding)
            ' Automatic decompression is off because ProcessRequest decodes gzip and deflate
            ' itself from the Content-Encoding header.
            request.AutomaticDecompression = DecompressionMethods.None
            request.Headers.Add(p.Headers)

            ' The Cookie header is assigned after the bulk header add, so it replaces any cookie
            ' supplied in Headers.
            If p.Cookie IsNot Nothing Then request.Headers("Cookie") = p.Cookie

            If p.SetRequestAuth?.Invoke(request, authError) <> True Then
                p.Canceled = True
                p.StatusCode = 401
                p.Message = If(authError, HttpStatusCode.Unauthorized.ToString())
                Return Nothing
            End If

            If Not String.IsNullOrEmpty(p.PostData) Then
                request.Method = p.RequestMethod
                Dim encoder As New UTF8Encoding()
                Dim data() As Byte = encoder.GetBytes(p.PostData)
                ' An explicit ContentType wins. Otherwise a body that starts with "{" and ends
                ' with "}" is sent as JSON, and anything else as form data.
                request.ContentType = If(p.ContentType, If(p.PostData(0) = "{"c AndAlso p.PostData(p.PostData.Length - 1) = "}"c, "application/json;charset=utf-8", "application/x-www-form-urlencoded"))
                ' ContentLength is the UTF-8 byte count, not the character count; a body "é" has
                ' length 1 but sends 2 bytes.
                request.ContentLength = data.Length

                Try
                    Using writeStream As Stream = request.GetRequestStream()
                        writeStream.Write(data, 0, data.Length)
                    End Using
                Catch ex As WebException
                    Select Case ex.Status
                        Case WebExceptionStatus.SendFailure, WebExceptionStatus.SecureChannelFailure
                            ' A send or secure-channel failure rebuilds the whole request once.
                            ' Retry is cleared first so the recursion cannot repeat, and the auth
                            ' callbacks run again.
                            If p.Retry Then
                                p.Retry = False
                                Return CreateRequest(p)
                            End If
                    End Select
                    ' The WebExceptionStatus number is stored as the status code;
                    ' GetWebErrorMessage can map it back to a name.
                    p.StatusCode = CInt(ex.Status)
                    p.Message = ex.Message
                    Return Nothing
                End Try
            Else
                request.Method = p.RequestMethod

                Select Case p.Method
                    Case HttpMethod.Post, HttpMethod.Put, HttpMethod.Patch, HttpMethod.Delete
                        ' Body-bearing verbs with no data still send an explicit zero
                        ' Content-Length.
                        request.ContentLength = 0L
                        Exit Select
                    Case Else
                        Exit Select
                End Select
            End If

            Return request
        End Function

        Friend Shared Sub ProcessRequest(request As HttpWebRequest, p As DownloadParameters)
            ' NextRequestDelay is shared across all downloads and measured in milliseconds. It
            ' only applies when this parameter object has already issued a request, as on a retry
            ' or redirect. For example, with a 500 ms delay and 200 ms elapsed since the previous
            ' response started, the thread sleeps 300 ms.
            If p.StartGetResponseTicks > 0 AndAlso DownloadParameters.NextRequestDelay > 0 Then
                ' Ticks are 100 ns units, so dividing by 10000 gives milliseconds.
                Dim requestDelay As Integer = CInt((Now.Ticks - p.StartGetResponseTicks) \ 10000)
                Dim delay As Integer = DownloadParameters.NextRequestDelay - requestDelay

                If requestDelay > 0 AndAlso delay > 0 Then Thread.Sleep(delay)
            End If

            Try
                Dim response As HttpWebResponse = Nothing
                Dim memoryStream As MemoryStream = Nothing
                Try
                    p.StartGetResponseTicks = Now.Ticks

                    Try
                        response = CType(request.GetResponse(), HttpWebResponse)
                        p.FinishGetResponseTicks = Now.Ticks
                    Catch ex As WebException
                        p.FinishGetResponseTicks = Now.Ticks
                        If p.ThrowExceptions Then
                            ' With ThrowExceptions set, every WebException is rethrown, except a
                            ' send or secure-channel failure while a retry is still allowed. That
                            ' case falls through and records the status so DownloadInternal can
                            ' retry.
                            If p.Retry AndAlso (ex.Status = WebExceptionStatus.SendFailure OrElse ex.Status = WebExceptionStatus.SecureChannelFailure) Then
                            Else
                                Throw
                            End If
                        End If

                        ' A protocol error still carries the server's response (4xx or 5xx), so it
                        ' is processed like a success to capture status, headers and body.
                        If ex.Status = WebExceptionStatus.ProtocolError Then
                            response = CType(ex.Response, HttpWebResponse)
                            If response Is Nothing Then
                                p.StatusCode = CInt(ex.Status)
                                p.Message = ex.Message
                                Return
                            End If
                        Else
                            p.StatusCode = CInt(ex.Status)
                            p.Message = ex.Message
                            Return
                        End If
                    End Try

                    p.StatusCode = CInt(response.StatusCode)
                    p.Message = If(response.StatusDescription, response.StatusCode.ToString())
                    p.LastModified = response.LastModified

                    If Not String.IsNullOrEmpty(response.Headers("Set-Cookie")) Then
                        p.Cookie = response.Headers("Set-Cookie")

                        Dim updateCookieError As String = Nothing
                        ' An UpdateCookie failure only replaces Message when the callback returns
                        ' non-True and also supplies error text; a missing callback changes
                        ' nothing.
                        If p.UpdateCookie?.Invoke(request.RequestUri.ToString(), p.Cookie, updateCookieError) <> True AndAlso Not String.IsNullOrEmpty(updateCookieError) Then
                            p.Message = updateCookieError
                        End If
                    End If

                    p.Authenticate = response.Headers("WWW-Authenticate")

                    p.ResponseODataVersion = response.Headers("OData-Version")
                    p.ResponseDataServiceVersion = response.Headers("DataServiceVersion")
                    p.ResponseDBGateVersion = response.Headers("DBGate-Version")

                    ' Redirect statuses stop here with Location recorded and no body read;
                    ' DownloadInternal decides whether to follow.
                    Select Case p.StatusCode
                        Case 301, 302, 307
                            p.Location = response.GetResponseHeader("Location")
                            Return
                    End Select

                    p.ResponseContentLength = response.ContentLength
                    ' Only an explicit zero length ends early; an unknown length (-1) still reads
                    ' the body.
                    If p.ResponseContentLength = 0 Then Return
                    p.ResponseCharacterSet = response.CharacterSet

                    If Not String.IsNullOrEmpty(p.ResponseCharacterSet) Then
                        ' An unrecognised charset is ignored, leaving ResponseEncoding unset so
                        ' the StreamReader falls back to its default detection.
                        Try
                            p.ResponseEncoding = Encoding.GetEncoding(p.ResponseCharacterSet)
                        Catch ex As ArgumentException
                            ' ignore
                        End Try
                    End If

                    p.ResponseContentType = response.ContentType
                    p.ResponseContentEncoding = response.ContentEncoding
                    ' CheckOnly requests stop after the headers and status have been captured.
                    If p.CheckOnly Then Return

                    Dim responseStream As Stream = response.GetResponseStream()
                    Dim sourceStream As Stream = responseStream
                    ' Buffering reads the whole response before decoding, and
                    ' ResponseContentLength becomes the buffered byte count, which is still the
                    ' encoded size.
                    If p.UseMemoryStream Then
                        memoryStream = New MemoryStream()
                        responseStream.CopyTo(memoryStream)
                        memoryStream.Seek(0, SeekOrigin.Begin)
                        sourceStream = memoryStream
                        p.ResponseContentLength = memoryStream.Length
                    End If

                    Dim contentStream As Stream = sourceStream
                    If String.Equals(p.ResponseContentEncoding, "gzip", StringComparison.OrdinalIgnoreCase) Then
                        contentStream = New GZipStream(sourceStream, CompressionMode.Decompress)
                    ElseIf String.Equals(p.ResponseContentEncoding, "deflate", StringComparison.OrdinalIgnoreCase) Then
                        ' HTTP deflate bodies are usually zlib-wrapped; the two header bytes are
                        ' skipped because DeflateStream reads raw deflate data.
                        sourceStream.ReadByte()
                        sourceStream.ReadByte()
                        contentStream = New DeflateStream(sourceStream, CompressionMode.Decompress)
                    End If

                    ' Default resolves to File when a file name is given and to Data otherwise.
                    If p.ReturnResult = DownloadResult.Default Then
                        p.ReturnResult = If(String.IsNullOrEmpty(p.FileName), DownloadResult.Data, DownloadResult.File)
                    End If

                    Select Case p.ReturnResult
                        Case DownloadResult.Contents, DownloadResult.Data
                            Using reader As StreamReader = If(p.ResponseEncoding Is Nothing, New StreamReader(contentStream), New StreamReader(contentStream, p.ResponseEncoding))
                                p.Content = reader.ReadToEnd()
                                ' For text results, ActualContentLength counts decoded characters,
                                ' not bytes.
                                p.ActualContentLength = p.Content.Length
                            End Using
                        Case DownloadResult.File
                            p.OutputFileName = p.FileName

                            If Not String.IsNullOrEmpty(p.FileName) Then
                                Dim directoryName As String = Path.GetDirectoryName(Path.GetFullPath(p.FileName))
                                If Not String.IsNullOrEmpty(directoryName) AndAlso Not Directory.Exists(directoryName) Then
                                    Directory.CreateDirectory(directoryName)
                                End If
                            End If

                            ' An empty file name writes to standard output instead; a stream with
                            ' no meaningful length is reported as -1.
                            Using writeStream As Stream = If(String.IsNullOrEmpty(p.FileName), Console.OpenStandardOutput(), New FileStream(p.FileName, FileMode.Create))
                                contentStream.CopyTo(writeStream)
                                If TypeOf writeStream Is FileStream Then
                                    p.ActualContentLength = writeStream.Length
                                Else
                                    p.ActualContentLength = -1
                                End If
                                writeStream.Flush()
                            End Using

                            ' The file's timestamp is either the server's Last-Modified or the
                            ' current time truncated to whole seconds; for example, 12:00:05.734
                            ' becomes 12:00:05.
                            If p.KeepTimestamp AndAlso Not String.IsNullOrEmpty(p.FileName) Then
                                File.SetLastWriteTime(p.FileName, p.LastModified)
                            ElseIf Not String.IsNullOrEmpty(p.FileName) Then
                                Dim startDateTime As Date = Date.Now
                                startDateTime = startDateTime.AddTicks(-(startDateTime.Ticks Mod TimeSpan.TicksPerSecond))
                                File.SetLastWriteTime(p.FileName, startDateTime)
                            End If
                        Case DownloadResult.Cookie
                            ' already set
                    End Select
                    Return
                Finally
                    ' Closing the buffer and the response in Finally runs on every Return above,
                    ' including the early redirect and CheckOnly exits.
                    If memoryStream Is Nothing Then
                    Else
                        memoryStream.Close()
                    End If
                    If response Is Nothing Then
                    Else
                        response.Close()
                    End If
                End Try
            Catch ex As Exception When Not (p.ThrowExceptions AndAlso TypeOf ex Is WebException)
                p.Message = ex.Message
            End Try

            ' Every path through the inner Try returns, so this line is reached only after the
            ' Catch above has recorded an exception.
            p.StatusCode = 16
        End Sub

        Friend Shared Sub SetSecurityProtocol()
            ' do nothing
        End Sub

        ''' <summary>
        ''' StartTicks is set only on the first call, so total timing spans all retries, redirects
        ''' and renewals made with the same object.
        ''' </summary>
        Friend Shared Function Download(p As DownloadParameters) As Integer
            If p Is Nothing Then Throw New ArgumentNullException(NameOf(p))
            SetSecurityProtocol()

            If p.StartTicks = 0 Then p.StartTicks = Now.Ticks
            Return DownloadInternal(p)
        End Function

        ''' <summary>
        ''' The same parameter object is reused on each recursion, so Retry, RedirectCount and the
        ''' cookie carry over between attempts.
        ''' </summary>
        Friend Shared Function DownloadInternal(p As DownloadParameters) As Integer
            Dim request As HttpWebRequest = CreateRequest(p)
            If request Is Nothing Then Return p.StatusCode
            ProcessRequest(request, p)
            p.FinishTicks = Now.Ticks

            Select Case p.StatusCode
                Case 200
                    Return p.StatusCode
                ' These two status numbers get exactly one repeat of the whole download while
                ' Retry is still set.
                Case 4, 10
                    If p.Retry Then
                        p.Retry = False
                        Return DownloadInternal(p)
                    End If
                    Return p.StatusCode
                Case 301, 302, 307
                    ' A temporary redirect whose query contains the escaped request path is
                    ' treated as a login redirect. For example, a request for "/api/data"
                    ' redirected to "?ReturnUrl=%2Fapi%2Fdata" sets the flag. The flag is only
                    ' assigned here.
                    If p.StatusCode <> 301 AndAlso p.Location.IndexOf("?"c) > 0 Then
                        p.IsAuthenticationRedirect = p.Location.IndexOf(Uri.EscapeDataString(request.Address.AbsolutePath), p.Location.IndexOf("?"c), StringComparison.OrdinalIgnoreCase) > 0
                    End If

                    If p.IsAuthenticationRedirect Then
                        Dim renewAuthError As String = Nothing
                        ' RenewAuth must return exactly True for a rerun; a missing callback or
                        ' any other result returns the redirect status.
                        If p.RenewAuth?.Invoke(p.Url.ToString(), p.Location, p.Authenticate, p.StatusCode, p.InteractiveRenewalSupported, renewAuthError) = True Then
                            p.Content = Nothing
                            Return DownloadInternal(p)
                        End If

                        If Not String.IsNullOrEmpty(renewAuthError) Then p.Message = renewAuthError
                        Return p.StatusCode
                    Else
                        If Not p.AllowAutoRedirect Then Return p.StatusCode
                        p.RedirectCount += 1
                        If p.RedirectCount > p.MaxRedirects Then Return p.StatusCode
                        If IsUrl(p.Location) Then
                            p.Url = New Uri(p.Location)
                        Else
                            p.Url = New Uri(p.Url, p.Location)
                        End If

                        p.Content = Nothing
                        Return DownloadInternal(p)
                    End If

                Case 401
                    Dim renewAuthError As String = Nothing
                    ' Location is always Nothing here because CreateRequest cleared it and only
                    ' redirects set it; the WWW-Authenticate value is passed on for the callback
                    ' to use.
                    If p.RenewAuth?.Invoke(p.Url.ToString(), p.Location, p.Authenticate, p.StatusCode, p.InteractiveRenewalSupported, renewAuthError) = True Then
                        p.Content = Nothing
                        Return DownloadInternal(p)
                    End If

                    If Not String.IsNullOrEmpty(renewAuthError) Then p.Message = renewAuthError
                    Return p.StatusCode

                Case 400
                Case 405
            End Select

            Return p.StatusCode
        End Function

        ''' <summary>
        ''' Wraps the parameter-object call: contents receives ContentOrMessage, and the final
        ''' status, after any retries or redirects, is returned.
        ''' </summary>
        Friend Shared Function Download(method As HttpMethod, url As String, postData As String, ByRef contents As String) As Integer
            Dim p As New DownloadParameters(url, DownloadResult.Contents) With {.Method = method, .PostData = postData}
            Download(p)
            contents = p.ContentOrMessage

            Return p.StatusCode
        End Function

        Friend Shared Function Download(method As HttpMethod, url As Uri, postData As String, ByRef contents As String) As Integer
            Dim p As New DownloadParameters(url, DownloadResult.Contents) With {.Method = method, .PostData = postData}
            Download(p)
            contents = p.ContentOrMessage

            Return p.StatusCode
        End Function

        ''' <summary>
        ''' Success means exactly status 200. The message receives Message, which on success holds
        ''' the server's status description.
        ''' </summary>
        Friend Shared Function DownloadFile(url As String, fileName As String, ByRef message As String) As Boolean
            Dim p As New DownloadParameters(url, DownloadResult.File) With {.FileName = fileName}
            Download(p)
            message = p.Message

            Return p.StatusCode = 200
        End Function
    End Class
End Namespace
