' Downloads text or data from web addresses, either in one request or across several pages. For
' multi-page runs it can parse each page into a shared two-dimensional array and save each page to
' disk. GetWebData drives everything through one DownloadParameters object: NetHelper.Download
' fills Content and StatusCode, and a parser chosen from the first page appends rows to Data and
' may supply the next link. SaveFile then writes the page under a name from GetPageFileName. The
' next page comes from a parser link or from a "{$page}" counter in the URL, and the loop stops on
' a repeated URL, an error, an empty page or the page limit.
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Helpers

Namespace Data.Converters
    ''' <summary>
    ''' Provides methods for download and extract HTML, XML content from a WEB page
    ''' </summary>
    Friend NotInheritable Class WebDataClient

        ''' <summary>
        ''' Download text from a WEB source
        ''' </summary>
        ''' <param name="parameters">The parameters to use to download the text
        ''' <para>The text is obtained in the Content property</para></param>
        Friend Shared Sub GetWebText(parameters As DownloadParameters)
            NetHelper.Download(parameters)
        End Sub

        ''' <summary>
        ''' Download one or more pages from a WEB source
        ''' </summary>
        ''' <param name="d">The network configuration parameters</param>
        ''' <param name="parserParameters">The parser configuration parameters</param>
        Friend Shared Sub GetWebData(d As DownloadParameters, parserParameters As IDictionary(Of String, Object))

            ' Data is cleared first because parsed pages add rows to whatever array is already
            ' there.
            d.Data = Nothing
            Dim originalUrl As String
            Dim urlPageNumber As Integer
            Dim partialRows As Integer
            Dim querystringPageposition As Integer

            If d.Url Is Nothing Then
                d.StatusCode = 2
                d.Message = "Empty URL"
                Return
            End If

            originalUrl = d.Url.ToString
            urlPageNumber = 1
            partialRows = 0
            ' The counter is used only when "={$page}" appears after the first character; a URL
            ' without any "{$" skips the second search.
            querystringPageposition = If(originalUrl.IndexOf("{$", StringComparison.Ordinal) < 0, -1,
                                         originalUrl.IndexOf("={$page}", StringComparison.OrdinalIgnoreCase))
            If querystringPageposition > 0 Then
                querystringPageposition += 1
                d.Url = New Uri(originalUrl.Remove(querystringPageposition, 7).Insert(querystringPageposition, "1"))
            End If

            If d.CheckOnly Then
                NetHelper.Download(d)
                d.Echo()
                Return
            End If

            If d.ReturnResult = DownloadResult.File AndAlso d.CleanHtml Then d.ReturnResult = DownloadResult.Contents

            ' Only a single page with no cleaning and a Default, Contents or File result takes
            ' this path; a Data result always goes through the loop below.
            If d.Pages <= 1 AndAlso Not d.CleanHtml AndAlso
                (Not (d.ReturnResult <> DownloadResult.Default AndAlso
                      d.ReturnResult <> DownloadResult.Contents) OrElse
                 d.ReturnResult = DownloadResult.File) Then
                ' Simple operation, do a Download only
                NetHelper.Download(d)
                d.Echo()
            Else
                ' Every fetched URL is remembered, so a next link pointing back to an earlier page
                ' ends the loop instead of repeating forever.
                Dim urlsDownloaded As HashSet(Of String) = New HashSet(Of String)
                Dim package As IParser = Nothing
                Dim auxUrl As String
                Dim quotedColumns As IList(Of String) = Nothing
                Dim isXml As Boolean = False
                Dim repeating As Boolean
                Dim pageRows As Integer
                Dim downloadedPageNumber As Integer
                auxUrl = d.Url.ToString
                downloadedPageNumber = 0
                If d.Pages > 1 AndAlso d.ReturnResult = DownloadResult.File Then
                    d.ReturnResult = DownloadResult.Contents
                End If

                Do While Not String.IsNullOrEmpty(auxUrl) AndAlso Not urlsDownloaded.Contains(auxUrl)
                    urlsDownloaded.Add(auxUrl)
                    d.Url = New Uri(auxUrl)
                    NetHelper.Download(d)
                    ' Before any page is numbered, a file at the plain FileName is deleted; later
                    ' pages are saved under numbered names, so an old file there would otherwise
                    ' remain.
                    If downloadedPageNumber = 0 AndAlso Not String.IsNullOrEmpty(d.FileName) AndAlso
                       IO.File.Exists(d.FileName) Then
                        IO.File.Delete(d.FileName)
                    End If
                    Dim iStatusCode As Integer = d.StatusCode
                    ' urlPageNumber grows only through the {$page} counter, so an error after
                    ' counted pages is cleared as the end of the list. An error on a page reached
                    ' through a next link stays reported.
                    If Not (iStatusCode = CInt(HttpStatusCode.OK) OrElse iStatusCode = CInt(HttpStatusCode.Created)) Then
                        ' End navigation if an error was found
                        If urlPageNumber > 1 Then
                            ' Ignore the last error
                            d.StatusCode = CInt(HttpStatusCode.OK)
                            d.Message = Nothing
                        End If
                        Return
                    End If
                    ' The parser is picked once from the first page and reused; when none fits,
                    ' the method returns with only the download results set.
                    If package Is Nothing Then
                        package = InputConverter.GetParser(d.Content, parserParameters)
                        If package Is Nothing Then Return
                        isXml = TypeOf package Is ParserHTML
                    End If
                    ' If the cleaner throws, Content keeps the uncleaned page.
                    If d.CleanHtml AndAlso isXml Then
                        Try
                            Dim sHtml As String = HtmlCleaner.GetPageHtml(d.Content)
                            d.Content = sHtml
                        Catch ex As Exception

                        End Try
                    End If
                    repeating = True
                    If d.ReturnResult = DownloadResult.Data Then
                        ' Rows lie along the second dimension of Data, so new rows are the count
                        ' after parsing minus the count before, with an empty array counting as 1;
                        ' 1 before and 11 after gives 10.
                        Dim previousRows As Integer = If(d.Data Is Nothing, 1, d.Data.GetLength(1))
                        Dim sPreviousUrl As String = auxUrl
                        ' On an XmlException the same content is parsed again with a ParserHTML,
                        ' which is then kept for later pages.
                        Try
                            package.ParseText(d.Content, d.Data, auxUrl)
                        Catch ex As System.Xml.XmlException
                            'Reintentar como texto
                            package = New ParserHTML(parserParameters)
                            package.ParseText(d.Content, d.Data, auxUrl)
                            isXml = TypeOf package Is ParserHTML
                        End Try
                        ' The quoted columns from the first CSV parse are kept for the final
                        ' CleanArray call and stored in parserParameters.
                        If quotedColumns Is Nothing AndAlso TypeOf package Is ParserCsv Then
                            quotedColumns = DirectCast(package, ParserCsv).QuotedColumns
                            parserParameters("QuotedColumns") = quotedColumns
                        End If
                        pageRows = If(d.Data Is Nothing, 1, d.Data.GetLength(1)) - previousRows
                        ' partialRows is the row count of the first page with rows. With 50 rows
                        ' per page, a later page of 12 stops the {$page} counter as the last one.
                        ' A page adding no rows ends the loop.
                        If partialRows = 0 Then partialRows = pageRows
                        repeating = pageRows > 0
                        If d.Pages <= 1 Then
                            auxUrl = Nothing
                        Else
                            ' In Data mode only a ParserHTML is asked for a next link, starting
                            ' from the URL of the page just parsed.
                            If isXml Then
                                auxUrl = sPreviousUrl
                                package.GetNextUrl(d.Content, auxUrl)
                            End If
                        End If
                    ElseIf d.Pages <= 1 Then
                        auxUrl = Nothing
                    Else
                        package.GetNextUrl(d.Content, auxUrl)
                    End If
                    ' A next link found on the page turns the counter off for the rest of the run;
                    ' otherwise the counter builds the original URL with 2, then 3, while pages
                    ' stay full.
                    If Not String.IsNullOrEmpty(auxUrl) Then
                        querystringPageposition = -1
                    ElseIf d.Pages > 1 AndAlso querystringPageposition > 0 AndAlso pageRows = partialRows Then
                        urlPageNumber += 1
                        auxUrl =
                                originalUrl.Remove(querystringPageposition, 7).Insert(querystringPageposition,
                                                                                      urlPageNumber.ToString(
                                                                                          "G", CultureInfo.InvariantCulture
                                                                                      ))
                    End If
                    ' The count stays 0 when the first page leads nowhere, so a single page keeps
                    ' the plain file name; otherwise pages are numbered from 1.
                    If downloadedPageNumber > 0 OrElse Not String.IsNullOrEmpty(auxUrl) Then downloadedPageNumber += 1
                    SaveFile(d, downloadedPageNumber)
                    d.Echo()
                    ' The loop also stops after an unnumbered single page, at the Pages limit, on
                    ' a page with no new rows, or when saving set status 2.
                    If Not (downloadedPageNumber <> 0 AndAlso downloadedPageNumber < d.Pages) OrElse Not repeating OrElse d.StatusCode = 2 Then Exit Do
                Loop
                ' Rows are cleaned once after all pages unless the parser reports it already
                ' cleaned them.
                If d.ReturnResult = DownloadResult.Data AndAlso package IsNot Nothing AndAlso Not package.DataCleaned Then
                    InputConverter.CleanArray(parserParameters, quotedColumns, d.Data)
                End If
            End If
        End Sub

        Private Shared Sub SaveFile(parameters As DownloadParameters, page As Integer)
            If String.IsNullOrEmpty(parameters.FileName) Then Return

            parameters.OutputFileName = If(page > 0, GetPageFileName(parameters.FileName, page, parameters.PageNumberDigits), parameters.FileName)

            If IO.File.Exists(parameters.OutputFileName) Then IO.File.Delete(parameters.OutputFileName)
            ' The chosen encoding is stored on the parameters, so later pages of the same run
            ' reuse it: explicit encoding first, then the response encoding, then detection.
            If parameters.OutputEncoding Is Nothing Then
                If parameters.ResponseEncoding Is Nothing Then
                    parameters.OutputEncoding = InputConverter.DetectTextEncoding(parameters.Content)
                Else
                    parameters.OutputEncoding = parameters.ResponseEncoding
                End If
            End If
            Try
                ' If no encoding is found, UTF-8 is used; write errors are reported in the status.
                IO.File.WriteAllText(parameters.OutputFileName, parameters.Content, If(parameters.OutputEncoding, Encoding.UTF8))
                If parameters.KeepTimestamp Then
                    IO.File.SetLastWriteTime(parameters.OutputFileName, parameters.LastModified)
                End If
            Catch ex As Exception
                ' Status 2 makes GetWebData leave its page loop after this page.
                parameters.StatusCode = 2
                parameters.Message = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' For "out.csv", page 3 and 2 digits the result is "out-03.csv".
        ''' </summary>
        Friend Shared Function GetPageFileName(fileName As String, pageNumber As Integer, pageNumberDigits As Integer) As String
            If String.IsNullOrEmpty(fileName) Then Return fileName
            Dim iDot As Integer = fileName.LastIndexOf("."c)

            ' A dot before the last slash belongs to a folder, so "data.v2/out" becomes
            ' "data.v2/out-03".
            If iDot < 0 OrElse iDot < fileName.LastIndexOfAny({"\"c, "/"c}) Then
                Return String.Format(CultureInfo.InvariantCulture, "{0}-{1:D" & pageNumberDigits.ToString("G", CultureInfo.InvariantCulture) & "}", fileName, pageNumber)
            Else
                Return fileName.Insert(iDot,
                                       String.Format(CultureInfo.InvariantCulture, "-{0:D" & pageNumberDigits.ToString("G", CultureInfo.InvariantCulture) & "}",
                                                     pageNumber))
            End If
        End Function


        Private Sub New()
            ' No instances allowed
        End Sub

    End Class
End Namespace
