' Runs the convert, download and HTML inspection commands by giving CmdTask.ExecuteTasks a lambda
' that chains step functions over a CmdTask, stopping at the first step that returns False. The
' steps pass their work through task state: GetContents fills Contents, a parse or transform step
' fills Data or OutputContents, and a write step saves the result, so the order of steps matters.
' ConvertData picks the web path or the text path from the input argument, which may be inline
' text, a .sql file, an HTTP command or an @list. Writing data maps select aliases onto output
' columns before the array is converted and saved.
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.Model
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers

Namespace gsqlcmd
    ''' <summary>
    ''' Represents a module that contains common procedures related to web and text data conversion.
    ''' </summary>
    ''' <remarks>This class cannot be inherited.</remarks>
    Friend NotInheritable Class Convert

        ''' <summary>
        ''' Private constructor, so no instances can be created and every member is called as
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the convert mode.
        ''' This function determines the input data and parameters for the data conversion.
        ''' </summary>
        Friend Shared Sub ConvertData(ByVal p As CommandLineParameters)
            ' The positional value at index 2 is the input. When it names an existing .sql file
            ' (extension compared case-insensitively), the file's text replaces the name. The file
            ' is read with InputEncoding when one is set; otherwise File.ReadAllText detects the
            ' encoding itself.
            Dim input As String = p(2)
            If Not String.IsNullOrEmpty(input) AndAlso IO.File.Exists(input) AndAlso String.Equals(IO.Path.GetExtension(input), ".SQL",
                                                                                                   StringComparison.OrdinalIgnoreCase) Then
                If p.InputEncoding Is Nothing Then
                    input = IO.File.ReadAllText(input)
                Else
                    input = IO.File.ReadAllText(input, p.InputEncoding)
                End If
            End If

            ' An HTTP command or text with a single leading @ takes the web path. A leading @@
            ' escapes the @, so the text path gets the input with one @ removed, e.g. "@@x"
            ' becomes "@x".
            If HttpParser.IsHttpCommand(input) OrElse
                (Not String.IsNullOrEmpty(input) AndAlso input.StartsWith("@", StringComparison.Ordinal) AndAlso
                Not input.StartsWith("@@", StringComparison.Ordinal)) Then

                ' p.Input is passed as a separate input only when it differs from the raw value at
                ' index 2, so the URL argument is not also used as an input file.
                Dim urlInput As String = If(p.Input = p(2), Nothing, p.Input)
                ConvertWebData(input, urlInput, p.Output, p)
            Else
                ' The text path takes no value at index 4. It reports the value and sets exit code
                ' 2, but the conversion still runs.
                If Not String.IsNullOrEmpty(p(4)) Then
                    Console.WriteLine(My.Resources.Resources.ParameterIsNotAllowed, 4, p(4))
                    Environment.ExitCode = 2
                End If

                If Not String.IsNullOrEmpty(input) AndAlso input.StartsWith("@@", StringComparison.Ordinal) Then
                    input = input.Substring(1)
                End If

                ConvertTextData(input, p.Output, p)
            End If
        End Sub

        Friend Shared Sub ConvertWebData(ByVal url As String, ByVal input As String, ByVal output As String,
                                         p As CommandLineParameters)
            ' The web path asks the download for parsed Data rather than a saved file.
            p.DownloadParameters.ReturnResult = DownloadResult.Data
            ' Each task downloads and parses, then writes; a False from ConvertWebData skips the
            ' write.
            CmdTask.ExecuteTasks(Nothing, url, input, output, p,
                                 Function(t)
                                     If Not ConvertWebData(t) Then Return False
                                     If Not WriteOutputData(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

        Friend Shared Sub ConvertTextData(ByVal input As String, ByVal output As String, p As CommandLineParameters)
            ' Text path: load the contents, parse them into Data, then write the array.
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                 Function(t)
                                     If Not GetContents(t) Then Return False
                                     If Not ConvertFileData(t) Then Return False
                                     If Not WriteOutputData(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

        Friend Shared Sub Download(ByVal p As CommandLineParameters)
            ' The response is saved straight to the file named by the value at index 3, with no
            ' parsing.
            p.DownloadParameters.ReturnResult = DownloadResult.File
            CmdTask.ExecuteTasks(Nothing, p(2), Nothing, p(3), p,
                                 Function(t)
                                     If Not DownloadFile(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

        ''' <summary>
        ''' CleanHtml, ShowHtmlTables and ShowRoots share GetContents and WriteOutputContents. They
        ''' differ only in the middle step that produces OutputContents.
        ''' </summary>
        Friend Shared Sub CleanHtml(ByVal input As String, ByVal output As String, p As CommandLineParameters)
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                 Function(t)
                                     If Not GetContents(t) Then Return False
                                     If Not GetCleanedHtml(t) Then Return False
                                     If Not WriteOutputContents(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

        Friend Shared Sub ShowHtmlTables(ByVal input As String, ByVal output As String, p As CommandLineParameters)
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                 Function(t)
                                     If Not GetContents(t) Then Return False
                                     If Not GetHtmlTables(t) Then Return False
                                     If Not WriteOutputContents(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

        Friend Shared Sub ShowRoots(ByVal input As String, ByVal output As String, p As CommandLineParameters)
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                                 Function(t)
                                     If Not GetContents(t) Then Return False
                                     If Not GetRoots(t) Then Return False
                                     If Not WriteOutputContents(t) Then Return False
                                     Return True
                                 End Function)
        End Sub

#Region "Download Web Data to File"
        Private Shared Function DownloadFile(ByVal t As CmdTask) As Boolean
            ' A task without a URL fails before any download.
            If String.IsNullOrEmpty(t.Url) Then Return False

            Dim p = t.DownloadParameters
            ' GetWebData switches a paged run to Contents in the parameters that all tasks share.
            p.ReturnResult = DownloadResult.File
            ' New Uri throws a UriFormatException on a malformed URL, so a bad URL ends the run
            ' rather than the task.
            p.Url = New Uri(t.Url)
            p.PostData = t.PostData
            p.FileName = t.OutputFileName
            p.Pages = t.Pages

            WebDataClient.GetWebData(p, Nothing)
            ' Only status 200 counts as success. Other statuses return False without the message
            ' or exit code that ConvertWebData sets.
            Return (p.StatusCode = 200)
        End Function
#End Region

#Region "Convert Web Data to File"
        Friend Shared Function ConvertWebData(ByVal t As CmdTask) As Boolean
            ' A task of an @list without a URL converts its input file.
            If String.IsNullOrEmpty(t.Url) Then Return GetContents(t) AndAlso ConvertFileData(t)
            Dim p = t.DownloadParameters
            p.Url = New Uri(t.Url)
            p.PostData = t.PostData
            p.FileName = t.InputFileName
            p.Pages = t.Pages
            WebDataClient.GetWebData(p, t.ParserParameters)

            ' A non-200 status becomes the process exit code, e.g. a 404 response exits with 404,
            ' and the status and message are printed.
            If p.StatusCode <> 200 Then
                Environment.ExitCode = p.StatusCode
                Console.WriteLine("{0} {1}", p.StatusCode, p.Message)
                Return False
            End If
            t.Data = p.Data
            ' The file name the download reports becomes the task's input name, so WriteOutputData
            ' passes it to the output converter.
            t.InputFileName = p.OutputFileName
            Return True
        End Function
#End Region

        Friend Shared Function GetContents(ByVal t As CmdTask) As Boolean
            ' With no input file name, only a single-task run goes on to t.GetContents; in a
            ' multi-task run the task is skipped.
            If String.IsNullOrEmpty(t.InputFileName) Then
                If Not t.OutputParameters.IsSingleTask Then Return False
            Else
                ' When ZipFileName is set, the on-disk existence check is skipped.
                If Not String.IsNullOrEmpty(t.ZipFileName) Then
                ElseIf Not IO.File.Exists(t.InputFileName) Then
                    ' A missing file is retried with every # replaced by a dot, e.g. "data#csv"
                    ' becomes "data.csv". If that file is also missing, NotFound is printed and
                    ' the task stops.
                    Dim newName As String = t.InputFileName.Replace("#", ".")
                    If IO.File.Exists(newName) Then
                        t.InputFileName = newName
                    Else
                        If Not String.IsNullOrEmpty(t.InputFileName) Then
                            Console.WriteLine(My.Resources.Resources.NotFound, t.InputFileName)
                        End If
                        Return False
                    End If
                End If
            End If

            t.Contents = t.GetContents()
            Return True
        End Function

        Friend Shared Function ConvertFileData(ByVal t As CmdTask) As Boolean
            ' HasRowNumber is taken from the raw text before parsing. GetTextData is handed
            ' t.Data, which WriteOutputData later reads.
            t.OutputParameters.HasRowNumber = ParserCsv.GetHasRowNum(t.Contents)
            InputConverter.GetTextData(t.Contents, t.ParserParameters, t.Data)
            Return True
        End Function

        Friend Shared Function GetCleanedHtml(ByVal t As CmdTask) As Boolean
            t.OutputContents = HtmlCleaner.GetPageHtml(t.Contents)
            Return True
        End Function

        Friend Shared Function GetHtmlTables(ByVal t As CmdTask) As Boolean
            t.OutputContents = ParserHtmlTable.GetStandardHtmlTables(t.Contents)
            Return True
        End Function

        Friend Shared Function GetRoots(ByVal t As CmdTask) As Boolean
            ' The parser is chosen from the contents and the parser parameters, and its GetRoots
            ' text becomes the output.
            Dim parser = InputConverter.GetParser(t.Contents, t.ParserParameters)
            t.OutputContents = parser.GetRoots(t.Contents)
            Return True
        End Function

        Friend Shared Function WriteOutputContents(ByVal t As CmdTask) As Boolean
            ' Without Append, an existing output file is deleted first, so AppendAllText starts a
            ' new file. With Append, the text is added to the end of the file.
            If Not t.OutputParameters.Append AndAlso IO.File.Exists(t.OutputFileName) Then
                IO.File.Delete(t.OutputFileName)
            End If
            CommandLine.AppendAllText(t.OutputFileName, t.OutputContents, t.OutputEncoding)
            Return True
        End Function

        Private Shared Function WriteOutputData(ByVal t As CmdTask) As Boolean
            If Not t.OutputParameters.Append AndAlso IO.File.Exists(t.OutputFileName) Then
                IO.File.Delete(t.OutputFileName)
            End If

            Dim value As Object = Nothing
            ' A QuotedColumns entry from the parser parameters is cast to IList(Of String) and
            ' handed to the output parameters.
            If t.ParserParameters.TryGetValue("QuotedColumns", value) Then
                t.OutputParameters.QuotedColumns = CType(value, IList(Of String))
            End If

            ' A null or empty array, missing required columns and an empty conversion result are
            ' all reported as "no required columns".
            If Not WriteOutputData(t.Data, t.OutputParameters, t.InputFileName, t.OutputFileName, t.SelectParser) Then
                CmdEcho.EchoError(t, "no required columns")
                Return False
            End If

            ' Dimension 1 indexes rows, and the header row is left out of the count unless
            ' NoHeaders is set. For example, an array sized (3, 11) with headers echoes "10 rows".
            Dim rows As Integer = If(t.OutputParameters.NoHeaders, t.Data.GetLength(1), t.Data.GetLength(1) - 1)
            CmdEcho.Echo(t, String.Format(Globalization.CultureInfo.InvariantCulture, "{0} rows", rows))
            Return True
        End Function

        Private Shared Function WriteOutputData(ByVal data As Object(,), ByVal c As OutputParameters,
                                               ByVal inputFileName As String, ByVal outputFileName As String,
                                               ByVal s As SelectParser) As Boolean

            ' A null array, or one with zero rows in dimension 1, fails before any output is
            ' touched.
            If data Is Nothing OrElse data.GetLength(1) = 0 Then Return False
            If Not c.CheckRequiredColumns(data) Then Return False

            ' Where or OrderBy makes the select run on the array itself, as does ToFiles, whose
            ' converter takes no output columns. Clearing s stops the column expansion and alias
            ' mapping below from being applied again.
            If s IsNot Nothing AndAlso (Not String.IsNullOrEmpty(s.Where) OrElse Not String.IsNullOrEmpty(s.OrderBy) OrElse
                                        c.OutputDataFormat = OutputDataFormat.ToFiles) Then
                s.ConvertArray(data, Nothing)
                s = Nothing
            End If

            ' This may fill CurrentOutputColumns from the output file, so it must run before the
            ' branches below that test that list.
            c.SetOutputColumnsFromFile(outputFileName, c.OutputEncoding, c.OutputSeparator, c.QuoteChar, c.EscapeChar)
            Dim converter = OutputConverter.GetConverter(inputFileName, outputFileName, c)

            ' s is Nothing at this point when the select has already run on the array above.
            s?.ExpandColumns(data)
            ' Each output column name is looked up case-insensitively as a select alias and
            ' replaced by its source column; names with no match pass through unchanged. For
            ' example, alias Price for column p turns output [Price, Qty] into sources [p, Qty]
            ' with headers [Price, Qty]. When an alias repeats, the later column wins.
            If c.CurrentOutputColumns.Count > 0 AndAlso s IsNot Nothing AndAlso s.Columns.Count > 0 Then
                Dim aliases = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                For j As Integer = 0 To s.Columns.Count - 1
                    aliases.Item(s.Aliases(j)) = s.Columns(j)
                Next

                Dim outputColumns = New List(Of String)
                Dim outputColumn As String = Nothing

                For Each aliasName In c.CurrentOutputColumns
                    If Not aliases.TryGetValue(aliasName, outputColumn) Then
                        outputColumn = aliasName
                    End If

                    outputColumns.Add(outputColumn)
                Next

                converter.SetOutputColumns(outputColumns, c.CurrentOutputColumns)
            ElseIf c.CurrentOutputColumns.Count > 0 Then
                converter.SetOutputColumns(c.CurrentOutputColumns, c.CurrentOutputColumns)
            ElseIf s IsNot Nothing AndAlso s.Columns.Count > 0 Then
                converter.SetOutputColumns(s.Columns, s.Aliases)
            End If

            converter.ConvertArray(data, True)
            Dim text = converter.Result
            ' An empty conversion result fails and nothing is written; ToFiles has written its files.
            If String.IsNullOrEmpty(text) AndAlso c.OutputDataFormat <> OutputDataFormat.ToFiles Then Return False
            OutputConverter.WriteOutputText(outputFileName, c, text)

            ' When no columns were given, the columns a DataReaderConverterBase picked are
            ' recorded in CurrentOutputColumns. A later write through the same OutputParameters
            ' then treats them as given output columns.
            If (s Is Nothing OrElse s.Columns.Count = 0) AndAlso c.CurrentOutputColumns.Count = 0 Then
                Dim dataConverter = TryCast(converter, DataReaderConverterBase)
                If dataConverter IsNot Nothing Then
                    For Each outputColumn In dataConverter.OutputColumns
                        c.CurrentOutputColumns.Add(outputColumn.SourceColumnName)
                    Next
                End If
            End If

            Return True
        End Function

    End Class
End Namespace
