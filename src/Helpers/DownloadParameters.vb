' Carries one HTTP download's request settings, its authentication callbacks and, once the request
' runs, the response details and timings. The constructors set the target URL and the wanted
' result kind. Assigning Url later clears the main response fields, so the same object can be
' reused for another request. RequestMethod derives the HTTP verb from Method and PostData, and
' ContentOrMessage picks between the response body and the error text. The shared members hold a
' default user agent and a request delay that apply to every instance.
Imports System.Net

Namespace Helpers
    Friend Class DownloadParameters
        Private Shared _DefaultUserAgent As String
        Friend Shared Property DefaultUserAgent As String
            Get
                ' Computed on first read as the executing assembly's file name without its
                ' extension, so "Tool.exe" gives "Tool". Setting the value to null or an empty
                ' string makes the next read compute it again.
                If String.IsNullOrEmpty(_DefaultUserAgent) Then _DefaultUserAgent = IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)
                Return _DefaultUserAgent
            End Get
            Set(value As String)
                _DefaultUserAgent = value
            End Set
        End Property
        Friend Shared Property NextRequestDelay As Integer = 300

        Friend Sub New()
        End Sub
        ''' <summary>
        ''' A malformed string does not throw here. The Uri error text goes to Message, StatusCode
        ''' becomes InvalidURL and Url stays Nothing. A null or empty url also leaves Url Nothing,
        ''' but sets no error status.
        ''' </summary>
        Friend Sub New(url As String, returnResult As DownloadResult)
            Try
                If Not String.IsNullOrEmpty(url) Then _Url = New Uri(url)
            Catch ex As Exception
                Me.Message = ex.Message
                Me.StatusCode = DownloadErrorCode.InvalidURL
            End Try
            Me.ReturnResult = returnResult
        End Sub
        Friend Sub New(url As Uri, returnResult As DownloadResult)
            ' Writes the field directly instead of going through the Url setter, so the reset of
            ' response state that the setter performs is skipped.
            _Url = url
            Me.ReturnResult = returnResult
        End Sub

        Private _Url As Uri
        Friend Property Url As Uri
            Get
                Return _Url
            End Get
            Set(value As Uri)
                ' Clears the results of any earlier request: ActualUrl, status, message, content
                ' and the overall start and finish ticks. Other response fields, RedirectCount and
                ' the GetResponse ticks keep their old values.
                _Url = value
                Me.ActualUrl = Nothing
                Me.StatusCode = 0 : Me.Message = Nothing : Me.Content = Nothing
                Me.StartTicks = 0 : Me.FinishTicks = 0
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return Url?.ToString()
        End Function
        Friend Property CheckOnly As Boolean
        Friend Property ActualUrl As String
        Friend Property Method As HttpMethod = HttpMethod.AUTO
        Friend ReadOnly Property RequestMethod As String
            Get
                Select Case Me.Method
                    ' AUTO and GET both become POST whenever PostData is non-empty, so request
                    ' data always forces a POST under either setting.
                    Case HttpMethod.AUTO, HttpMethod.GET : Return If(String.IsNullOrEmpty(Me.PostData), "GET", "POST")
                    Case HttpMethod.POST : Return "POST"
                    Case HttpMethod.PUT : Return "PUT"
                    Case HttpMethod.PATCH : Return "PATCH"
                    Case HttpMethod.MERGE : Return "MERGE"
                    Case HttpMethod.DELETE : Return "DELETE"
                    Case HttpMethod.HEAD : Return "HEAD"
                    ' Any other enum value falls back to GET, even when PostData is set.
                    Case Else : Return "GET"
                End Select
            End Get
        End Property
        Friend Property AcceptEncoding As String = "gzip,deflate"
        Friend Property Accept As String
        Friend Property ContentType As String
        Friend Property PostData As String
        Friend Property UserAgent As String
        Friend Property Referer As String

        Friend Property Timeout As Integer
        Friend Property AllowAutoRedirect As Boolean
        Friend Property RedirectCount As Integer
        Friend Property MaxRedirects As Integer = 5

        Friend Property AutomaticDecompression As DecompressionMethods = DecompressionMethods.None
        ''' <summary>
        ''' Read-only, so the collection instance never changes; callers add headers to it rather
        ''' than replacing it.
        ''' </summary>
        Friend ReadOnly Property Headers As New WebHeaderCollection
        Friend Property InteractiveRenewalSupported As Boolean

        Friend Property ServiceUrl As String
        Friend Property SetUrlAuth As SetUrlAuthFunction
        Friend Property SetRequestAuth As SetRequestAuthFunction
        Friend Property UpdateCookie As UpdateCookieFunction
        Friend Property RenewAuth As RenewAuthFunction

        Friend Property ThrowExceptions As Boolean
        Friend Property Retry As Boolean = True
        Friend Property Canceled As Boolean

        Friend Property StatusCode As Integer
        Friend ReadOnly Property ContentOrMessage As String
            Get
                ' The body wins when the status is 200 or when any content came back, so an error
                ' response that has a body returns that body. Message is returned only for a
                ' non-200 response with empty content.
                If Me.StatusCode = HttpStatusCode.OK OrElse Not String.IsNullOrEmpty(Me.Content) Then
                    Return Me.Content
                Else
                    Return Me.Message
                End If
            End Get
        End Property
        Friend Property Content As String
        Friend Property Message As String
        Friend Property Location As String
        Friend Property IsAuthenticationRedirect As Boolean
        Friend Property Cookie As String
        Friend Property Authenticate As String
        Friend Property Data As Object(,)

        Friend Property ReturnResult As DownloadResult
        Friend Property FileName As String
        Friend Property OutputFileName As String
        Friend Property OutputEncoding As Text.Encoding

        Friend Property ResponseContentType As String
        Friend Property ResponseContentEncoding As String
        Friend Property ResponseContentLength As Long
        Friend Property ActualContentLength As Long
        Friend Property ResponseCharacterSet As String
        Friend Property ResponseEncoding As Text.Encoding
        Friend Property ResponseODataVersion As String
        Friend Property ResponseDataServiceVersion As String
        Friend Property ResponseDBGateVersion As String
        Friend Property LastModified As Date
        Friend Property KeepTimestamp As Boolean

        Friend Property Pages As Integer
        Friend Property PageNumberDigits As Integer = 2
        Friend Property CleanHtml As Boolean
        Friend Property EchoFunction As Action(Of DownloadParameters)
        Friend Sub Echo()
            ' Passes this instance to the callback, and does nothing when no callback is set.
            If Me.EchoFunction IsNot Nothing Then EchoFunction.Invoke(Me)
        End Sub
        Friend Property UseMemoryStream As Boolean

        Friend Property StartTicks As Long
        Friend Property FinishTicks As Long
        Friend ReadOnly Property ResponseTime As Long
            Get
                ' There are 10,000 ticks per millisecond, and integer division truncates, so a
                ' 25,000-tick span gives 2. The result stays 0 until FinishTicks is set, even
                ' after StartTicks is set.
                Return If(Me.FinishTicks = 0, 0, (Me.FinishTicks - Me.StartTicks) \ 10000) ' ticks -> msec
            End Get
        End Property
        Friend Property StartGetResponseTicks As Long
        Friend Property FinishGetResponseTicks As Long
        Friend ReadOnly Property GetResponseTime As Long
            Get
                ' Uses the same conversion and the same zero-until-finished rule, but only for the
                ' GetResponse phase.
                Return If(Me.FinishGetResponseTicks = 0, 0, (Me.FinishGetResponseTicks - Me.StartGetResponseTicks) \ 10000) ' ticks -> msec
            End Get
        End Property
        Friend Property WebRequestStartTicks As Long

        ''' <summary>
        ''' Each callback returns True on success and passes text back through the ByRef message.
        ''' SetUrlAuthFunction can also rewrite the url in place through its ByRef parameter.
        ''' </summary>
        Friend Delegate Function RenewAuthFunction(url As String, location As String, authenticate As String, statusCode As Integer, interactiveRenewalSupported As Boolean, ByRef message As String) As Boolean
        Friend Delegate Function SetRequestAuthFunction(request As HttpWebRequest, ByRef message As String) As Boolean
        Friend Delegate Function SetUrlAuthFunction(ByRef url As String, ByRef message As String) As Boolean
        Friend Delegate Function UpdateCookieFunction(url As String, cookie As String, ByRef message As String) As Boolean
    End Class

End Namespace
