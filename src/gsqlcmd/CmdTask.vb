' Builds a list of work units for the command-line tool and runs each one. Each unit carries a
' URL, input file, output file, post data and substitution values. ExecuteTasks first calls
' Initialize, which stores the command-line parameters and the base query, URL, file names and
' masks in shared fields. GetTasks then builds the list from a positional spec, from an option
' task file, or from rows that a database query returns through AddTasks. CalculateValues resolves
' each task by merging values and expanding placeholders before the caller's processor handles it.
' Instances and resolution read the shared fields, so Initialize must run first.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers
Imports Galtario.Helpers.CommandLine
Imports Galtario.Helpers.NetHelper
Imports Galtario.RegisterProduct

Namespace gsqlcmd
  Friend Class CmdTask

    ''' <summary>
    ''' Server names that GetDatabaseTaskFile accepts without the enterprise registration check; the
    ''' comparison there ignores case.
    ''' </summary>
    Friend Const SaveToDbSamples1 As String = "samples.database.example"
    Friend Const SaveToDbSamples2 As String = "mssql.sampledb.example"
    Friend Const SaveToDbSamples3 As String = "pgsql.sampledb.example"
    Friend Const SaveToDbSamples4 As String = "db.sampledb.example"

#Region "Command line options"

    ''' <summary>
    ''' Process-wide state set by Initialize and read by every task instance, so one set of
    ''' command-line options is active at a time.
    ''' </summary>
    Private Shared _CmdParameters As CommandLineParameters
    ''' <summary>
    ''' The base fields hold command-line values. A file name containing * or ? lands in the Mask
    ''' field instead of the Name field. Values starting with "@" are not stored.
    ''' </summary>
    Private Shared BaseQuery As String
    Private Shared BaseUrl As String
    Private Shared BaseInputFileName As String
    Private Shared BaseInputFileMask As String
    Private Shared BaseOutputFileName As String
    Private Shared BaseOutputFileMask As String
    Private Shared BaseCommandValues As IDictionary(Of String, Object)

#End Region

    ''' <summary>
    ''' Tasks run in queue order. When the processor returns False, the append switch below is
    ''' skipped. An exception is reported through CmdEcho and does not stop the loop.
    ''' </summary>
    Friend Shared Sub ExecuteTasks(query As String, url As String, inputFileName As String, outputFileName As String,
      ByVal p As CommandLineParameters, processor As Func(Of CmdTask, Boolean))
      Call Initialize(query, url, inputFileName, outputFileName, p)
      Dim tasks As New Queue(Of CmdTask)(GetTasks(query, url, inputFileName, p))
      If tasks.Count = 0 Then Return

      ' The flag is set on the caller's parameters, which Initialize stored in the shared field,
      ' so every task sees the same value.
      p.OutputParameters.IsSingleTask = tasks.Count = 1
      ' Without append, an existing fixed output file is deleted once up front, so the first task
      ' writes it fresh.
      If Not _CmdParameters.OutputParameters.Append AndAlso Not String.IsNullOrEmpty(BaseOutputFileName) _
        AndAlso File.Exists(BaseOutputFileName) Then
        File.Delete(BaseOutputFileName)
      End If
      Do While tasks.Count > 0
        Dim t As CmdTask = tasks.Dequeue
        Try
          Call t.CalculateValues()
          If Not processor(t) Then Continue Do
          ' After the first successfully processed task writes to a fixed output file, append is
          ' turned on so that following tasks add to that file instead of replacing it.
          If Not _CmdParameters.OutputParameters.Append AndAlso Not String.IsNullOrEmpty(BaseOutputFileName) Then _
            _CmdParameters.OutputParameters.Append = True
        Catch ex As Exception
          Call CmdEcho.EchoError(t, ex)
        End Try
      Loop
      Return

    End Sub

    ''' <summary>
    ''' The spec is chosen by priority: query, then URL, then input file. Clearing url below changes
    ''' only the local copy, since the argument is passed by value.
    ''' </summary>
    Friend Shared Function GetTasks(query As String, url As String, inputFileName As String,
      p As CommandLineParameters) As IList(Of CmdTask)

      Dim spec As String = Nothing
      If Not String.IsNullOrEmpty(query) Then
        spec = query
      ElseIf Not String.IsNullOrEmpty(url) Then
        ' A real URL or a SELECT leaves spec empty. Any other text becomes a table reference, for
        ' example "orders" becomes "@orders".
        If url.StartsWith("@", StringComparison.Ordinal) Then ' URL beginning with "@" is considered a database table or query
          spec = url
          url = Nothing
        ElseIf HttpParser.StartsAsUrl(url) Then
        ElseIf IsSelect(url) Then
        Else ' If the url is not really an url, it is treated as database table.
          spec = "@" & url
        End If
      ElseIf Not String.IsNullOrEmpty(inputFileName) Then
        spec = inputFileName
      End If
      ' With nothing to read, one empty task lets the processor run once using only base values.
      If String.IsNullOrEmpty(spec) AndAlso String.IsNullOrEmpty(p.TaskFile) Then
        Return {New CmdTask}
      End If

      ' A task file cannot be combined with a database spec. Exit code 3 marks this conflict, and
      ' no tasks are returned.
      If Not String.IsNullOrEmpty(p.TaskFile) AndAlso Not String.IsNullOrEmpty(spec) AndAlso spec.StartsWith("@", StringComparison.Ordinal) Then
        Console.WriteLine(My.Resources.TaskFileConfict)
        Environment.ExitCode = 3
        Return Array.Empty(Of CmdTask)
      End If

      If Not String.IsNullOrEmpty(p.TaskFile) Then
        ' A "::" after at least one character splits "connection::query". For "main::tasks.sql", i
        ' is 4, the connection is "main" and the query comes from "tasks.sql". A leading "::"
        ' gives i = 0 and goes to the file reader.
        Dim i As Integer = If(String.IsNullOrEmpty(p.TaskFile), -1, p.TaskFile.IndexOf("::", StringComparison.Ordinal))
        If i > 0 Then
          Dim q As String = SqlExec.GetQueryOrFileContents(p.TaskFile.Substring(i + 2), p.InputEncoding)
          Return GetDatabaseTaskFile(p.TaskFile.Substring(0, i), q, p.Set)
        Else
          Return CmdTaskReader.ReadOptionTaskFile(p.TaskFile)
        End If
      Else
        Dim i As Integer = If(String.IsNullOrEmpty(spec), -1, spec.IndexOf("::", StringComparison.Ordinal))
        If i > 0 Then
          Dim q As String = SqlExec.GetQueryOrFileContents(spec.Substring(i + 2), p.InputEncoding)
          Dim task As String = spec.Substring(0, i)
          ' Only an "@" prefix marks the left part as a connection name. Otherwise one empty task
          ' is returned and the query text goes unused.
          If task.StartsWith("@", StringComparison.Ordinal) Then
            task = task.Substring(1)
            Return GetDatabaseTaskFile(task, q, p.Set)
          Else
            Return {New CmdTask}
          End If
        Else
          Return CmdTaskReader.ReadPositionalTaskFile(spec)
        End If
      End If

    End Function

    ''' <summary>
    ''' Runs the task query on the named connection and turns each result row into a task. An empty
    ''' query yields no tasks.
    ''' </summary>
    Private Shared Function GetDatabaseTaskFile(connectionName As String, query As String,
      params As String) As IList(Of CmdTask)

      If String.IsNullOrEmpty(query) Then Return Array.Empty(Of CmdTask)

      Dim provider As DbProvider = Nothing
      Dim connectionString As String = Nothing
      Call SqlExec.ParseConnectionString(connectionName, provider, connectionString, True)
      Dim server As String = DbConnectionStrings.Server(connectionString)
      ' Without the enterprise registration, only the four sample servers may supply task queries.
      ' Any other server ends with exit code 3.
      If RegFunctions.Configuration.RegisteredProduct <> RegFunctions.Configuration.EnterpriseCode _
        AndAlso Not String.Equals(server, SaveToDbSamples1, StringComparison.OrdinalIgnoreCase) _
        AndAlso Not String.Equals(server, SaveToDbSamples2, StringComparison.OrdinalIgnoreCase) _
        AndAlso Not String.Equals(server, SaveToDbSamples3, StringComparison.OrdinalIgnoreCase) _
        AndAlso Not String.Equals(server, SaveToDbSamples4, StringComparison.OrdinalIgnoreCase) Then
        Console.WriteLine(My.Resources.EnterpriseEditionRequired)
        Environment.ExitCode = 3
        Return Array.Empty(Of CmdTask)
      End If
      ' Values from the set option are substituted into the query text for the provider's server
      ' before it runs.
      Dim setValues As IDictionary(Of String, Object) = CommandLineFunctions.GetCommandValues(params, Nothing, Nothing)
      query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(provider.Server, query, setValues)

      Dim p As New List(Of CmdTask)
      ' The list travels as the context object so AddTasks can fill it. A failed execution prints
      ' the last status message and sets exit code 4.
      If Not DbSqlConnect.ExecuteReader(Of Object)(provider, connectionString, query, AddressOf AddTasks, CObj(p)) Then
        Console.WriteLine(My.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
        Environment.ExitCode = 4
        Return Array.Empty(Of CmdTask)
      End If

      Return p

    End Function

    ''' <summary>
    ''' Maps known column names, compared case-insensitively, to task properties. All columns are
    ''' also copied into CommandValues.
    ''' </summary>
    Private Shared Sub AddTasks(reader As IDataReader, ByRef context As Object)
      Dim taskList As List(Of CmdTask) = CType(context, List(Of CmdTask))

      Dim urlOrdinal As Integer = -1
      Dim fileNameOrdinal As Integer = -1
      Dim csvFileNameOrdinal As Integer = -1
      Dim postDataOrdinal As Integer = -1
      Dim addOrdinal As Integer = -1
      Dim pagesOrdinal As Integer = -1
      ' Holds the ordinals of recognized columns only, in result order.
      Dim valueNames As New List(Of Integer)
      For i As Integer = 0 To reader.FieldCount - 1
        Select Case reader.GetName(i).ToUpperInvariant
          Case "URL" : urlOrdinal = i
          Case "FILENAME" : fileNameOrdinal = i
          Case "CSVFILENAME" : csvFileNameOrdinal = i
          Case "POSTDATA" : postDataOrdinal = i
          Case "ADD" : addOrdinal = i
          Case "PAGES" : pagesOrdinal = i
          Case Else : Continue For
        End Select
        valueNames.Add(i)
      Next i
      ' With a URL column but no CSVFILENAME column, FILENAME names the output, not the input. For
      ' columns URL and FILENAME, each row's FILENAME becomes OutputFileName.
      If fileNameOrdinal >= 0 AndAlso csvFileNameOrdinal < 0 AndAlso urlOrdinal >= 0 Then
        csvFileNameOrdinal = fileNameOrdinal
        fileNameOrdinal = -1
      End If

      Do While reader.Read
        Dim t As New CmdTask
        For i As Integer = 0 To valueNames.Count - 1
          Dim columnOrdinal As Integer = valueNames(i)
          ' DBNull becomes Nothing, so CalculateValues falls back to the command-line URL, post
          ' data or add text for that row.
          Dim v As String = CType(If(reader.IsDBNull(columnOrdinal), Nothing, reader(columnOrdinal)), String)
          ' Unfound ordinals stay -1 and never equal a real column. After the swap above, the
          ' FILENAME case no longer matches.
          Select Case columnOrdinal
            Case urlOrdinal : t.Url = v
            Case fileNameOrdinal : t.InputFileName = v
            Case csvFileNameOrdinal : t.OutputFileName = v
            Case postDataOrdinal : t.PostData = v
            Case addOrdinal : t.Add = v
            ' An empty or unparsable PAGES value leaves Pages at 0, which the getter maps to the
            ' command-line page count.
            Case pagesOrdinal : Dim pages As Integer : If Integer.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, pages) Then t.Pages = pages
          End Select
        Next i
        ' Every column is stored under its name so the row can fill placeholders later. Names that
        ' differ only in case overwrite each other, since the dictionary ignores case.
        For i As Integer = 0 To reader.FieldCount - 1
          t.CommandValues.Item(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader(i))
        Next
        taskList.Add(t)
      Loop

    End Sub

    ''' <summary>
    ''' Captures whatever shared parameters exist at creation, which are Nothing if Initialize has
    ''' not yet run.
    ''' </summary>
    Friend Sub New()
      _CommandLineParameters = _CmdParameters
    End Sub
    Friend ReadOnly Property CommandLineParameters As CommandLineParameters

    Friend ReadOnly Property InputEncoding As Encoding
      Get
        Return Me.CommandLineParameters.InputEncoding
      End Get
    End Property
    Friend ReadOnly Property OutputEncoding As Encoding
      Get
        Return Me.CommandLineParameters.OutputEncoding
      End Get
    End Property
    Friend ReadOnly Property DownloadParameters As DownloadParameters
      Get
        Return Me.CommandLineParameters.DownloadParameters
      End Get
    End Property
    Friend ReadOnly Property ParserParameters As IDictionary(Of String, Object)
      Get
        Return Me.CommandLineParameters.ParserParameters
      End Get
    End Property
    Friend ReadOnly Property OutputParameters As OutputParameters
      Get
        Return Me.CommandLineParameters.OutputParameters
      End Get
    End Property

    ''' <summary>
    ''' A bare input that is an HTTP command moves into url. An input that is SELECT text or has no
    ''' wildcard becomes the base input. A wildcard input such as "*.csv" is kept as a mask only
    ''' when a URL is present.
    ''' </summary>
    Friend Shared Sub Initialize(query As String, url As String, inputFileName As String, outputFileName As String,
      ByVal p As CommandLineParameters)

      _CmdParameters = p
      If Not String.IsNullOrEmpty(query) AndAlso Not query.StartsWith("@") Then BaseQuery = query
      If String.IsNullOrEmpty(url) AndAlso HttpParser.IsHttpCommand(inputFileName) Then
        url = inputFileName
        inputFileName = Nothing
      End If

      If Not String.IsNullOrEmpty(url) AndAlso Not url.StartsWith("@") Then BaseUrl = url
      If String.IsNullOrEmpty(inputFileName) OrElse inputFileName.StartsWith("@") Then
      ElseIf IsSelect(inputFileName) OrElse inputFileName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
        BaseInputFileName = inputFileName
      ElseIf Not String.IsNullOrEmpty(url) Then
        BaseInputFileMask = inputFileName
      End If
      If String.IsNullOrEmpty(outputFileName) OrElse outputFileName.StartsWith("@") Then
      ElseIf outputFileName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
        BaseOutputFileName = outputFileName
      Else
        BaseOutputFileMask = outputFileName
      End If
      ' Set-option values are parsed once here and act as defaults for every task.
      BaseCommandValues = CommandLineFunctions.GetCommandValues(_CmdParameters.Set, Nothing, Nothing)

    End Sub
    Friend Sub CalculateValues()
      Call CalculateValues(BaseCommandValues)
    End Sub
    ''' <summary>
    ''' The task's own CommandValues win: keys it lacks are copied in from the base values, and keys
    ''' it has are kept. When the task has none, the base dictionary is used directly.
    ''' </summary>
    Friend Sub CalculateValues(values As IDictionary(Of String, Object))
      Dim setValues As IDictionary(Of String, Object)
      If values.Count = 0 AndAlso Me.CommandValues.Count = 0 Then
        setValues = Me.CommandValues
      ElseIf Me.CommandValues.Count = 0 Then
        setValues = values
      Else
        For Each c As KeyValuePair(Of String, Object) In values
          If Not Me.CommandValues.ContainsKey(c.Key) Then Me.CommandValues(c.Key) = c.Value
        Next
        setValues = Me.CommandValues
      End If
      Me.Url = CorrectUrl(HttpParser.ExpandHttpQuery(If(Me.Url, BaseUrl), setValues, True))
      ' Without a base query, SELECT text in the URL is parsed and replaced by its queried object
      ' name without brackets. The input name gets the same treatment below.
      If String.IsNullOrEmpty(BaseQuery) AndAlso IsSelect(Me.Url) Then
        Me.SelectParser = New SelectParser(Me.Url)
        Me.Url = NameParser.RemoveNameBrackets(Me.SelectParser.QueryObject)
      End If
      ' A task's own input, such as a zip entry or a file of a folder, wins over the base input.
      Me.InputFileName = CalcFileName(Me.InputFileName, If(String.IsNullOrEmpty(Me.InputFileName), BaseInputFileName, Nothing),
                                      BaseInputFileMask, Nothing, Me.Url, setValues)
      If String.IsNullOrEmpty(BaseQuery) AndAlso IsSelect(Me.InputFileName) Then
        Me.SelectParser = New SelectParser(Me.InputFileName)
        Me.InputFileName = NameParser.RemoveNameBrackets(Me.SelectParser.QueryObject)
      End If
      ' The output name is derived after the input name so that a mask can use the resolved input
      ' name.
      Me.OutputFileName = CalcFileName(Me.OutputFileName, BaseOutputFileName, BaseOutputFileMask, Me.InputFileName,
                                       Me.Url, setValues)
      ' Task values override the command-line post data and add text. Writing Add to the shared
      ' OutputParameters leaves it holding the last task calculated.
      Me.PostData = TextParser.BuildQuery(If(Me.PostData, _CmdParameters.PostData), setValues, True)
      Me.Add = TextParser.BuildQuery(If(Me.Add, _CmdParameters.Add), setValues, True)
      Me.OutputParameters.Add = Me.Add
    End Sub
    ''' <summary>
    ''' After leading whitespace, the text needs at least 15 characters, starts with "SELECT" in any
    ''' case, has a space, tab, CR or LF right after it, and contains "FROM". "select * from t" has
    ''' exactly 15 characters and passes; "SELECTx FROM t" fails on the separator.
    ''' </summary>
    Friend Shared Function IsSelect(s As String) As Boolean
      If String.IsNullOrEmpty(s) Then Return False
      s = s.TrimStart
      If s.Length < 15 _
        OrElse Not s.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
        Return False
      End If
      Select Case s.Chars("SELECT".Length)
        Case ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, " "c
          Return s.IndexOf("FROM", StringComparison.OrdinalIgnoreCase) > 0
      End Select
      Return False
    End Function

    ''' <summary>
    ''' A base name replaces the task name. Otherwise a base mask, or a wildcard in the task's own
    ''' name, is applied to the input name, or else to the file part of the URL. Placeholders are
    ''' then filled. String values up to 255 characters are URI-escaped first, so "a/b" becomes
    ''' "a%2Fb". Longer and non-string values go in unchanged.
    ''' </summary>
    Private Shared Function CalcFileName(fileName As String, baseFileName As String, baseFileMask As String,
      inputFileName As String, url As String, ByVal commandValues As IDictionary(Of String, Object)) As String
      Dim outputFileName As String = fileName
      If Not String.IsNullOrEmpty(baseFileName) Then
        outputFileName = baseFileName
      ElseIf Not String.IsNullOrEmpty(baseFileMask) Then
        If Not String.IsNullOrEmpty(inputFileName) Then
          outputFileName = GetOutputFileName(inputFileName, baseFileMask)
        ElseIf Not String.IsNullOrEmpty(url) Then
          outputFileName = GetOutputFileName(GetFileName(url), baseFileMask)
        End If
      ElseIf Not String.IsNullOrEmpty(fileName) AndAlso fileName.IndexOf("*"c) >= 0 Then
        If Not String.IsNullOrEmpty(inputFileName) Then
          outputFileName = GetOutputFileName(inputFileName, fileName)
        ElseIf Not String.IsNullOrEmpty(url) Then
          outputFileName = GetOutputFileName(GetFileName(url), fileName)
        End If
      End If
      If commandValues.Count = 0 OrElse String.IsNullOrEmpty(outputFileName) Then Return outputFileName
      Dim extValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      For Each c As KeyValuePair(Of String, Object) In commandValues
        Dim stringValue As String = TryCast(c.Value, String)
        If stringValue Is Nothing OrElse stringValue.Length > 255 Then
          extValues(c.Key) = c.Value
        Else
          extValues(c.Key) = Uri.EscapeDataString(stringValue)
        End If
      Next
      outputFileName = TextParser.BuildQuery(outputFileName, extValues, True)
      Return outputFileName
    End Function

    Friend Property Url As String
    Friend Property InputFileName As String
    Friend Property OutputFileName As String
    Friend Property PostData As String
    Friend Property Add As String
    Friend ReadOnly Property CommandValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private _Pages As Integer
    Friend Property Pages As Integer
      Get
        ' Zero means unset, so the page count falls back to the command-line value.
        Return If(_Pages = 0, _CmdParameters.Pages, _Pages)
      End Get
      Set(value As Integer)
        _Pages = value
      End Set
    End Property

    Friend Property SelectParser As SelectParser

    Friend Property Contents As String
    Friend Property Data As Object(,)

    Friend Property CsvData As CsvData
    Friend Property OutputContents As String

    Friend Property ZipFileName As String
    Friend Property FileTimeInZip As DateTimeOffset

    Friend Property InputProvider As DbProvider
    ''' <summary>
    ''' These are shared, so object, field and parameter metadata is common to all tasks.
    ''' </summary>
    Friend Shared Property ObjectInfo As New DbObjectInfo
    Friend Shared Fields As New List(Of DbFieldInfo)
    Friend Shared Parameters As New List(Of DbParameterInfo)
    Friend Property QueryBuilder As IDbQueryBuilderTable

    ''' <summary>
    ''' Reads the input file from disk, or the zip entry text when ZipFileName is set.
    ''' </summary>
    Friend Function GetContents() As String
      If String.IsNullOrEmpty(Me.ZipFileName) Then
        Return ReadAllText(Me.InputFileName, _CmdParameters.InputEncoding)
      Else
        Return GetFileNameOrContents()
      End If

    End Function

    ''' <summary>
    ''' Outside a zip, returns a name or the base query rather than contents. Inside a zip,
    ''' InputFileName is an entry path, and the entry's text is returned.
    ''' </summary>
    Friend Function GetFileNameOrContents() As String
      If String.IsNullOrEmpty(Me.ZipFileName) Then
        If Not String.IsNullOrEmpty(Me.InputFileName) Then
          Return Me.InputFileName
        ElseIf Not String.IsNullOrEmpty(BaseQuery) Then
          Return BaseQuery
        Else
          Return Nothing
        End If
      End If

      Using z As ZipArchive = ZipFile.OpenRead(Me.ZipFileName)
        Dim e As ZipArchiveEntry = z.GetEntry(Me.InputFileName)
        If e Is Nothing Then Return Nothing
        ' Records the entry time as a side effect. A missing entry returns Nothing before this
        ' point and leaves the time unchanged.
        Me.FileTimeInZip = e.LastWriteTime
        ' Without an input encoding, StreamReader reads UTF-8 and detects a byte order mark.
        If _CmdParameters.InputEncoding Is Nothing Then
          Using s As StreamReader = New StreamReader(e.Open)
            Return s.ReadToEnd()
          End Using
        Else
          Using s As StreamReader = New StreamReader(e.Open, _CmdParameters.InputEncoding)
            Return s.ReadToEnd()
          End Using
        End If
      End Using

    End Function

    ''' <summary>
    ''' For one finance options endpoint, rewrites the date query value from yyyyMMdd or yyyy-MM-dd
    ''' form to M/d/yyyy, with month and day losing leading zeros. Any other URL is returned as is.
    ''' </summary>
    Friend Shared Function CorrectUrl(url As String) As String
      If String.IsNullOrEmpty(url) Then Return url
      If url.IndexOf(".msn.com/en-us/finance/stocks/optionsajax/", StringComparison.Ordinal) > 0 Then
        Dim i As Integer = url.IndexOf("?date=", StringComparison.Ordinal)
        If i < 0 Then Return url
        Dim d As String = url.Substring(i + 6)
        ' The date ends at a quote, bracket or whitespace, because the URL may sit inside other
        ' text, and anything after it is kept. A value that does not parse leaves the URL
        ' unchanged.
        Dim j As Integer = d.IndexOfAny(New Char() {""""c, "]"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c})
        If j > 0 Then d = d.Substring(0, j)
        Dim dt As Date
        If Date.TryParseExact(d, {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture,
                              Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then
          url = url.Remove(i + 6, d.Length).Insert(i + 6, dt.ToString("M/d/yyyy", CultureInfo.InvariantCulture))
        End If
      End If
      Return url
    End Function

  End Class

End Namespace
