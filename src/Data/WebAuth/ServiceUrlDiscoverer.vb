' Works out which prefix of a web address is the root of a data service, how that service
' authenticates, and whether it speaks OData or DBGate and in which major version, by probing
' candidate prefixes over HTTP. GetPotentialServiceUrls turns a URL into prefixes ordered longest
' to shortest. The list-based DiscoverServiceUrl downloads each prefix through NetHelper,
' classifies the status code, headers and content type, and picks one response. The Uri-based
' overloads wrap that and record the outcome in CachedServiceUrls, which all calls share, so later
' lookups with any recorded prefix skip the network. Version detection tries response headers
' first, then a metadata document, and culture-name checks are memoized in CulturesByNames.
Imports System.Globalization
Imports System.Text

Imports Galtario.Helpers


Namespace Data.WebAuth

#Disable Warning CA1812
    ''' <summary>
    ''' Result of one discovery; the same instance is stored under every cache key that led to it,
    ''' so a change to one is seen through all of those keys.
    ''' </summary>
    Friend Class ServiceUrlData


        Public Sub New()

        End Sub

        ''' <summary>
        ''' StatusCode is not taken here and stays 0 until set separately.
        ''' </summary>
        Public Sub New(ByVal serviceUrl As String, ByVal authMethod As HttpAuthenticationMethod, ByVal odataVersion As Integer,
           ByVal dbgateVersion As Integer)

            Me.ServiceUrl = serviceUrl
            Me.AuthMethod = authMethod
            Me.ODataVersion = odataVersion
            Me.DBGateVersion = dbgateVersion

        End Sub

        Public Overrides Function ToString() As String

            Return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}{3}{4}",
               Me.ServiceUrl,
               Me.StatusCode, Me.AuthMethod.ToString(),
               If(Me.ODataVersion.HasValue, " OData V" & Me.ODataVersion.ToString(), ""),
               If(Me.DBGateVersion.HasValue, " DBGate V" & Me.DBGateVersion.ToString(), ""))

        End Function

        Public Property ServiceUrl As String
        Public Property StatusCode As Integer
        Public Property AuthMethod As HttpAuthenticationMethod
        Public Property ODataVersion As Integer?
        Public Property DBGateVersion As Integer?

    End Class
#Enable Warning CA1812

    Friend NotInheritable Class ServiceUrlDiscoverer

        Private Sub New()

        End Sub


        ''' <summary>
        ''' Maps each probed candidate URL, from the longest down to the chosen root, onto the
        ''' shared ServiceUrlData for that discovery.
        ''' </summary>
        Private Shared ReadOnly CachedServiceUrls As New Dictionary(Of String, ServiceUrlData)()

        Friend Shared Property DefaultUserAgent As String

        ''' <summary>
        ''' Memo of culture-name lookups; a name that is not a culture is stored with a Nothing
        ''' value, so repeated rejections skip the lookup.
        ''' </summary>
        Private Shared ReadOnly CulturesByNames As New Dictionary(Of String, CultureInfo)()
        Private Shared ReadOnly Digits() As Char = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}

        Friend Shared Function GetPotentialServiceUrls(ByVal url As Uri) As IList(Of String)
            Dim result As New List(Of String)

            If url Is Nothing Then

                Return result

            End If

            Dim sUrl As String = url.AbsoluteUri
            ' Query and fragment are removed so that cutting segment lengths off the end lands on
            ' segment boundaries.
            Dim l As Integer = sUrl.Length - (url.Query?.Length).GetValueOrDefault() - (url.Fragment?.Length).GetValueOrDefault()
            If l < sUrl.Length Then

                sUrl = sUrl.Substring(0, l)

            End If

            Dim segments As String() = url.Segments
            Dim seg As String = segments(segments.Length - 1)
            ' A last segment that starts with "$" (such as "$metadata") or has a dot after its
            ' first character (such as "file.xml") names a resource rather than a service, so the
            ' full URL is not offered as a candidate.
            Dim dontAdd As Boolean = CStr(seg.Chars(0)) = "$" OrElse seg.IndexOf("."c) > 0

            For i As Integer = segments.Length - 1 To 0 Step -1

                If dontAdd Then

                    dontAdd = False

                Else

                    result.Add(sUrl)

                End If

                ' Each segment in Uri.Segments carries its own trailing slash except possibly the
                ' last, so candidates after the first keep their trailing "/"; the final cut
                ' removes the root "/" and that result is never added.
                sUrl = sUrl.Substring(0, sUrl.Length - segments(i).Length)

            Next i

            Return result

        End Function


        ''' <summary>
        ''' Looks up a cached discovery without touching the network; a string that is not a valid
        ''' absolute URI yields Nothing rather than an exception.
        ''' </summary>
        Friend Shared Function GetKnownServiceUrl(ByVal url As String, ByVal [exact] As Boolean) As ServiceUrlData

            If String.IsNullOrEmpty(url) Then

                Return Nothing

            End If

            If [exact] Then

                Dim wsData As ServiceUrlData = Nothing
                ' Any probed prefix is a key, so exact mode only accepts the entry whose chosen
                ' root is the key itself.
                Return If(CachedServiceUrls.TryGetValue(url, wsData) AndAlso wsData.ServiceUrl = url, wsData, Nothing)

            End If

            Try

                Return GetKnownServiceUrl(New Uri(url), [exact])

            Catch ex As Exception

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' In non-exact mode, any URL whose longest candidate was probed before finds that
        ''' discovery, even if the chosen root is shorter.
        ''' </summary>
        Friend Shared Function GetKnownServiceUrl(ByVal url As Uri, ByVal [exact] As Boolean) As ServiceUrlData
            If url Is Nothing Then

                Return Nothing

            End If
            Dim wsData As ServiceUrlData = Nothing
            If [exact] Then

                Dim surl As String = url.ToString()
                Return If(CachedServiceUrls.TryGetValue(surl, wsData) AndAlso wsData.ServiceUrl = surl, wsData, Nothing)

            End If

            ' Not exact search.
            Dim urls As IList(Of String) = GetPotentialServiceUrls(url)

            If urls.Count = 0 Then

                Return Nothing

            End If

            ' Only the longest candidate is checked, matching the key that DiscoverServiceUrl
            ' looks up before probing.
            Return If(CachedServiceUrls.TryGetValue(urls(0), wsData), wsData, Nothing)

        End Function


        Friend Shared Sub DiscoverServiceUrl(ByVal url As String, ByRef serviceUrl As String, ByRef statusCode As Integer,
           ByRef authMethod As HttpAuthenticationMethod, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?,
           log As StringBuilder)

            DiscoverServiceUrl(New Uri(url), serviceUrl, statusCode, authMethod, odataVersion, dbgateVersion, log)

        End Sub

        ''' <summary>
        ''' Runs the cached discovery and spreads the resulting ServiceUrlData into separate ByRef
        ''' outputs.
        ''' </summary>
        Friend Shared Sub DiscoverServiceUrl(ByVal url As Uri, ByRef serviceUrl As String, ByRef statusCode As Integer,
           ByRef authMethod As HttpAuthenticationMethod, ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?,
           log As StringBuilder)

            Dim t As ServiceUrlData = Nothing
            DiscoverServiceUrl(url, t, log)
            serviceUrl = t.ServiceUrl
            statusCode = t.StatusCode
            authMethod = t.AuthMethod
            odataVersion = t.ODataVersion
            dbgateVersion = t.DBGateVersion

        End Sub

        Friend Shared Sub DiscoverServiceUrl(ByVal url As String, ByRef t As ServiceUrlData, log As StringBuilder)
            DiscoverServiceUrl(New Uri(url), t, log)
        End Sub

        ''' <summary>
        ''' Returns the cached result for the longest candidate when there is one; otherwise probes
        ''' and caches. When there are no candidates, t is left as the caller passed it.
        ''' </summary>
        Friend Shared Sub DiscoverServiceUrl(ByVal url As Uri, ByRef t As ServiceUrlData, log As StringBuilder)

            Dim urls As IList(Of String) = GetPotentialServiceUrls(url)

            If urls.Count = 0 Then

                Return

            End If

            If CachedServiceUrls.TryGetValue(urls(0), t) Then

                Return

            End If

            t = New ServiceUrlData()
            ' Visual Basic passes these properties ByRef by copying them into temporaries and
            ' writing them back after the call, so t is filled once probing ends.
            DiscoverServiceUrl(urls, t.ServiceUrl, t.StatusCode, t.AuthMethod, t.ODataVersion, t.DBGateVersion, log)
            ' Caches candidates from longest down to and including the chosen root; shorter
            ' prefixes stay uncached. With candidates /svc/Products, /svc/ and / and root /svc/,
            ' the first two become keys.
            For Each surl As String In urls

                CachedServiceUrls(surl) = t

                If surl = t.ServiceUrl Then

                    Exit For

                End If

            Next surl

        End Sub

        ''' <summary>
        ''' Probes each candidate in order and picks the service root. Some responses end the loop
        ''' early, such as 403, or 301/200 after an authentication redirect or a 401. Otherwise the
        ''' choice falls back to a priority order after the loop. The authentication method comes
        ''' from the first 302 login redirect or 401 challenge.
        ''' </summary>
        Friend Shared Sub DiscoverServiceUrl(ByVal potentialUrls As IList(Of String), ByRef serviceUrl As String,
           ByRef statusCode As Integer, ByRef authMethod As HttpAuthenticationMethod,
           ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?, ByVal log As StringBuilder)

            log?.Clear()

            If potentialUrls.Count = 0 Then

                Return

            End If

            Dim logString As String = Nothing

            If log IsNot Nothing Then

                Dim l As Integer = potentialUrls(0).Length
                ' The URL column is as wide as the first and longest candidate but at least 45
                ' characters, e.g. a 30-character URL gives "{0,-45}" and a 60-character URL gives
                ' "{0,-60}".
                logString = "{0,-" & If(l < 45, 45, l).ToString("G", CultureInfo.InvariantCulture) & "} {1,3} {2}{3}{4}{5}{6}"

            End If

            ' Each variable remembers the latest probe of one kind, except where noted;
            ' best200Html is reassigned at the end of every iteration, so during the Select it
            ' holds the previous probe.
            Dim bestData As DownloadParameters = Nothing
            Dim best200 As DownloadParameters = Nothing
            Dim best200Html As DownloadParameters = Nothing
            Dim best401 As DownloadParameters = Nothing
            Dim odata200Atom As DownloadParameters = Nothing
            Dim dbgate200 As DownloadParameters = Nothing
            Dim html200 As DownloadParameters = Nothing
            Dim first404 As DownloadParameters = Nothing
            Dim lastRedirect As DownloadParameters = Nothing
            Dim bestOdata200Atom As DownloadParameters = Nothing
            Dim bestDbGate200 As DownloadParameters = Nothing
            Dim p As DownloadParameters = Nothing
            Dim dbgateUserAgent As String = Nothing

            authMethod = HttpAuthenticationMethod.None

            For Each url As String In potentialUrls

                ' Once a DBGate response is seen, later probes send the default user agent.
                p = New DownloadParameters(url, DownloadResult.Contents)

                If Not String.IsNullOrEmpty(dbgateUserAgent) Then
                    p.UserAgent = dbgateUserAgent
                End If

                NetHelper.Download(p)

                Select Case p.StatusCode

                    Case 302

                        lastRedirect = p

                        ' Only the first detected authentication method is kept, whether it comes
                        ' from a login redirect or a 401 challenge.
                        If authMethod = HttpAuthenticationMethod.None AndAlso p.IsAuthenticationRedirect Then

                            authMethod = HttpAuthenticationMethod.Forms

                        End If

                    Case 401

                        best401 = p
                        ' The challenge header picks the method: any text containing "NTLM" means
                        ' Windows, one starting with "Basic " means Basic, and anything else,
                        ' including no header, is treated as OAuth2.
                        If authMethod = HttpAuthenticationMethod.None Then

                            If p.Authenticate?.IndexOf("NTLM") >= 0 Then

                                authMethod = HttpAuthenticationMethod.Windows

                            ElseIf (p.Authenticate?.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)).GetValueOrDefault() Then

                                authMethod = HttpAuthenticationMethod.Basic

                            Else

                                authMethod = HttpAuthenticationMethod.OAuth2

                            End If

                        End If

                    Case 404

                        first404 = p

                        ' Once an earlier 200 response and an OData or DBGate response were both
                        ' seen, a 404 on a shorter prefix ends probing.
                        If html200 IsNot Nothing AndAlso (odata200Atom IsNot Nothing OrElse dbgate200 IsNot Nothing) Then

                            Exit For

                        End If

                    Case 403

                        ' A 403 ends probing and selects the previous probe if there was one,
                        ' otherwise this forbidden response.
                        If best200Html IsNot Nothing Then

                            bestData = best200Html

                        Else

                            bestData = p

                        End If

                        Exit For

                    Case 301 ' Permanently moved

                        ' A permanent move after a login redirect or a 401 selects that earlier
                        ' authentication response; otherwise probing continues.
                        If lastRedirect?.IsAuthenticationRedirect Then

                            bestData = lastRedirect

                            Exit For

                        ElseIf best401 IsNot Nothing Then

                            bestData = best401

                            Exit For

                        End If

                    Case 200

                        ' As with 301, a 200 that follows an authentication response selects the
                        ' authentication response instead.
                        If lastRedirect?.IsAuthenticationRedirect Then

                            bestData = lastRedirect

                            Exit For

                        ElseIf best401 IsNot Nothing Then

                            bestData = best401

                            Exit For

                        End If

                        ' An earlier OData probe served as Atom and this shorter prefix served as
                        ' application/xml: this prefix is taken as the root and probing ends.
                        If odata200Atom IsNot Nothing AndAlso p.ResponseContentType?.IndexOf("application/xml") >= 0 AndAlso
                           odata200Atom.ResponseContentType.IndexOf("application/atom+xml") >= 0 Then

                            odata200Atom = p
                            bestData = p
                            Exit For

                        ElseIf p.ResponseContentType?.IndexOf("json") > 0 OrElse p.ResponseContentType?.IndexOf("xml") > 0 Then

                            ' Structured data with "json" or "xml" past the first character of the
                            ' content type becomes the 200 fallback.
                            best200 = p

                        ElseIf (p.ResponseContentType?.IndexOf("text/html")).GetValueOrDefault() > 0 Then

                            ' An HTML page after a structured-data 200 means the shorter prefix
                            ' left the service, so the data response is chosen.
                            If best200 IsNot Nothing Then

                                bestData = best200
                                Exit For

                            End If

                        End If

                        ' Holds the latest 200 that did not end the loop, whatever its content
                        ' type.
                        html200 = p

                End Select

                best200Html = p

                ' OData is recognised from version headers or from "odata." or Atom content types,
                ' whatever the status code.
                If Not String.IsNullOrEmpty(p.ResponseODataVersion) OrElse Not String.IsNullOrEmpty(p.ResponseDataServiceVersion) OrElse
                   p.ResponseContentType?.IndexOf("odata.") >= 0 OrElse p.ResponseContentType?.IndexOf("application/atom+xml") >= 0 Then

                    ' A previous OData hit whose URL ends in a culture segment such as "en-US" is
                    ' kept aside, so it wins over the shorter prefix probed now.
                    If EndsWithCulture(odata200Atom) Then

                        bestOdata200Atom = odata200Atom

                    End If

                    odata200Atom = p

                ElseIf Not String.IsNullOrEmpty(p.ResponseDBGateVersion) Then

                    If EndsWithCulture(dbgate200) Then

                        bestDbGate200 = dbgate200

                    End If

                    dbgate200 = p

                    ' An empty UserAgent here means the default one was used, so that value is
                    ' reused for the remaining probes.
                    If String.IsNullOrEmpty(p.UserAgent) Then

                        dbgateUserAgent = DefaultUserAgent

                    End If

                End If


                ' One row per probe: URL, status, content type (only for 200), challenge header,
                ' OData version and redirect location.
                If log IsNot Nothing Then

                    log.AppendFormat(CultureInfo.InvariantCulture, logString,
                       p.Url, p.StatusCode, If(p.StatusCode = 200, p.ResponseContentType, Nothing), p.Authenticate,
                       p.ResponseODataVersion, p.Location, Environment.NewLine)

                End If

            Next url

            ' Fallback order when no rule ended the loop: OData, then DBGate, each preferring a
            ' culture-ending hit; then a login redirect, a 401, a structured 200, the latest 404,
            ' the latest 200, and finally the last probe.
            If bestData Is Nothing Then

                If odata200Atom IsNot Nothing Then

                    bestData = If(bestOdata200Atom, odata200Atom)

                ElseIf dbgate200 IsNot Nothing Then

                    bestData = If(bestDbGate200, dbgate200)

                ElseIf lastRedirect?.IsAuthenticationRedirect Then

                    bestData = lastRedirect

                ElseIf best401 IsNot Nothing Then

                    bestData = best401

                ElseIf best200 IsNot Nothing Then

                    bestData = best200

                ElseIf first404 IsNot Nothing Then

                    bestData = first404

                ElseIf html200 IsNot Nothing Then

                    bestData = html200

                Else

                    bestData = best200Html

                End If

            Else

                ' An early exit skips the in-loop log row for the deciding probe, so it is written
                ' here.
                If p IsNot best200Html AndAlso log IsNot Nothing Then

                    log.AppendFormat(CultureInfo.InvariantCulture, logString,
                       p.Url, p.StatusCode, If(p.StatusCode = 200, p.ResponseContentType, Nothing), p.Authenticate,
                       p.ResponseODataVersion, p.Location, Environment.NewLine)

                End If

            End If

            ' bestData is set on every path because at least one candidate was probed.
            serviceUrl = bestData.Url.ToString()
            statusCode = bestData.StatusCode

            ' The version is read from the chosen OData response, or else the DBGate one,
            ' regardless of which response became the service root.
            best200Html = If(odata200Atom, dbgate200)
            GetODataVersion(best200Html, odataVersion, dbgateVersion)

            If log IsNot Nothing Then

                log.AppendFormat(CultureInfo.InvariantCulture, "-> {0} {1}{2}{3}",
                    serviceUrl, authMethod.ToString(),
                   If(odataVersion.HasValue, " OData V" & odataVersion.ToString(),
                   If(dbgateVersion.HasValue, " DBGate V" & dbgateVersion.ToString(), "")),
                   Environment.NewLine)

            End If

        End Sub

        ''' <summary>
        ''' Reads the major version from headers. DBGate takes precedence over OData-Version, which
        ''' takes precedence over DataServiceVersion. Returns False with both outputs Nothing when
        ''' none is present.
        ''' </summary>
        Friend Shared Function GetODataVersionByHeaders(ByVal p As DownloadParameters,
            ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?) As Boolean

            odataVersion = Nothing
            dbgateVersion = Nothing

            If p Is Nothing Then

                Return False

            End If

            Dim v As Version = Nothing
            If Not String.IsNullOrEmpty(p.ResponseDBGateVersion) Then

                If Version.TryParse(p.ResponseDBGateVersion, v) Then

                    ' A DBGate header that does not parse still returns True, with both versions
                    ' Nothing.
                    dbgateVersion = v.Major

                End If

            ElseIf Not String.IsNullOrEmpty(p.ResponseODataVersion) Then

                ' Semicolons are removed before parsing, so "3.0;" gives 3. Version.TryParse needs
                ' at least major.minor, so a bare "4" falls to the Else branch.
                If Version.TryParse(p.ResponseODataVersion.Replace(";", ""), v) Then

                    odataVersion = v.Major

                Else

                    odataVersion = 4
                End If

            ElseIf Not String.IsNullOrEmpty(p.ResponseDataServiceVersion) Then

                ' Only the presence of a DataServiceVersion header is checked; its value is not
                ' read.
                odataVersion = 3

            Else

                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Recognises a metadata document: status 200, "/$metadata" in the actual URL, and
        ''' "&lt;edmx" past the first character of the content. A DataServiceVersion attribute means
        ''' version 3, its absence means 4. Otherwise odataVersion is left unchanged.
        ''' </summary>
        Friend Shared Function GetODataVersionByContents(ByVal p As DownloadParameters,
           ByRef odataVersion As Integer?) As Boolean

            If p Is Nothing Then

                Return False

            End If

            If p.StatusCode = 200 AndAlso Not String.IsNullOrEmpty(p.Content) AndAlso
               p.ActualUrl?.IndexOf("/$metadata", StringComparison.Ordinal) > 0 AndAlso
               p.Content.IndexOf("<edmx", StringComparison.OrdinalIgnoreCase) > 0 Then

                Dim searchStr As String = "DataServiceVersion="
                Dim i As Integer = p.Content.IndexOf(searchStr, StringComparison.Ordinal)
                ' No DataServiceVersion found: OData V 4.
                odataVersion = If(i > 0, 3, 4)

                Return True

            End If

            Return False

        End Function

        Friend Shared Function GetODataVersion(ByVal p As DownloadParameters,
           ByRef odataVersion As Integer?, ByRef dbgateVersion As Integer?) As Boolean

            odataVersion = Nothing
            dbgateVersion = Nothing

            If p Is Nothing Then

                Return False

            End If

            If GetODataVersionByHeaders(p, odataVersion, dbgateVersion) Then

                Return True

            End If

            If GetODataVersionByContents(p, odataVersion) Then

                Return True

            End If

            ' Asking about metadata.
            Dim surl As String = p.Url.ToString() & "$metadata"
            p = New DownloadParameters(surl, DownloadResult.Contents)
            p.Accept = "application/xml"
            NetHelper.Download(p)

            ' No DataServiceVersion: OData V4
            Return GetODataVersionByContents(p, odataVersion)

        End Function

        Private Shared Function EndsWithCulture(ByVal p As DownloadParameters) As Boolean

            Return EndsWithCulture(p?.Url)

        End Function

        ''' <summary>
        ''' True when the last path segment, without its trailing slash, is a recognised culture
        ''' name.
        ''' </summary>
        Private Shared Function EndsWithCulture(ByVal url As Uri) As Boolean
            If url Is Nothing Then

                Return False

            End If

            Dim segments As String() = url.Segments
            Dim lastSeg As String = segments(segments.Length - 1)
            Return IsCulture(lastSeg)

        End Function

        Friend Shared Function IsCulture(ByVal s As String) As Boolean
            If String.IsNullOrEmpty(s) Then

                Return False

            End If
            If s.Chars(s.Length - 1) = "/"c Then

                s = s.Substring(0, s.Length - 1)

            End If
            Dim ci As CultureInfo = GetCultureInfoSafe(s)

            Return ci IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns the culture for a name, or Nothing for names that are not cultures, instead of
        ''' throwing. Names shorter than two characters return Nothing without being memoized.
        ''' </summary>
        Friend Shared Function GetCultureInfoSafe(ByVal name As String) As CultureInfo

            If String.IsNullOrEmpty(name) OrElse name.Length < 2 Then

                Return Nothing

            End If
            Dim c As CultureInfo = Nothing
            ' A memoized rejection is stored as Nothing, so this branch also returns Nothing for
            ' it.
            If CulturesByNames.TryGetValue(name, c) Then

                Return c

            End If

            ' A digit after the first character or any underscore rules the name out, e.g. "v2" or
            ' "my_svc".
            If name.IndexOfAny(Digits) > 0 OrElse name.IndexOf("_"c) >= 0 Then

                CulturesByNames(name) = Nothing

                Return Nothing

            End If
            ' Names longer than three characters need a hyphen, e.g. "products" is rejected while
            ' "en-US" is looked up.
            If name.Length > 3 AndAlso name.IndexOf("-"c) < 0 Then

                CulturesByNames(name) = Nothing

                Return Nothing

            End If
            Try

                c = CultureInfo.GetCultureInfo(name)
                ' A culture with LCID 4096 whose English name just echoes the input, or whose
                ' three-letter Windows name is "ZZZ", does not count as a real culture.
                If c.LCID = 4096 AndAlso (c.EnglishName = name OrElse c.ThreeLetterWindowsLanguageName = "ZZZ") Then

                    c = Nothing

                End If

            Catch ex As CultureNotFoundException

                c = Nothing

            End Try
            CulturesByNames(name) = c

            Return c

        End Function

    End Class


End Namespace
