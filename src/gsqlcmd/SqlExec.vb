' Resolves a connection name or file into a provider and connection string, prepares SQL text from
' arguments or files, and then either executes it, reads a schema collection or runs an engine
' command such as creating a database. Exec and GetSchema both call ParseConnectionString first
' and then PrepareQuery. PrepareQuery reads file contents, expands command values or per-file
' templates, and rewrites OPENROWSET file paths for SQL Server. Before execution,
' FixConnectionStringAndQuery adjusts CSV and Excel connection strings to absolute folders, and
' results flow through an IDataReaderConverter into OutputConverter.WriteOutputText. Failures are
' printed to the console and signalled through Environment.ExitCode 2 or 4, or through
' Environment.Exit(2) for a bad from-files template, while DbLastExecuteStatus carries the outcome
' of database calls between methods.
Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.DbCore.SchemaInfo
Imports Galtario.Data.DbCore.ScriptParsers
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers

Namespace gsqlcmd

    ''' <summary>
    ''' Has only Shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Public NotInheritable Class SqlExec

        Private Sub New()
        End Sub

#Region "User Configuration"

        ''' <summary>
        ''' The per-user configuration file is located under a Galtario\gsqlcmd subpath built with
        ''' Path.Combine, so the separator follows the platform; AppConfigHelper turns that subpath
        ''' into the full file name.
        ''' </summary>
        Friend Shared Function GetUserConfigurationFileName() As String
            Dim exeName = Path.Combine("Galtario", "gsqlcmd")
            Return AppConfigHelper.GetUserConfigurationFileName(exeName)
        End Function

        ''' <summary>
        ''' Searches the local, then the per-user, then the application configuration file and stops
        ''' at the first that defines connectionName, so a local definition overrides the others.
        ''' providerName and connectionString are filled from the file that matched; False means
        ''' none of the three defines the name.
        ''' </summary>
        Friend Shared Function FindConnectionString(connectionName As String, ByRef providerName As String, ByRef connectionString As String) As Boolean
            If AppConfigHelper.FindConnectionString(AppConfigHelper.GetLocalConfigurationFileName(), connectionName, providerName, connectionString) Then Return True
            If AppConfigHelper.FindConnectionString(GetUserConfigurationFileName(), connectionName, providerName, connectionString) Then Return True
            If AppConfigHelper.FindConnectionString(AppConfigHelper.GetConfigurationFileName(), connectionName, providerName, connectionString) Then Return True
            Return False
        End Function

#End Region

#Region "Connection String"

        ''' <summary>
        ''' Turns a connection name, a file path or a raw connection string into a provider and a
        ''' usable connection string. Returns False only when required is False and no provider is
        ''' recognised; with required True the same case throws. An empty name always throws.
        ''' </summary>
        Friend Shared Function ParseConnectionString(connectionName As String,
                                                     ByRef provider As DbProvider,
                                                     ByRef connectionString As String,
                                                     required As Boolean) As Boolean
            ' connectionString starts as the name and is passed both as the lookup key and as the
            ' ByRef result, so a configured name is replaced by its stored string.
            connectionString = connectionName
            If String.IsNullOrEmpty(connectionString) Then Throw New ArgumentException("Empty connection string")
            Dim providerName As String = Nothing
            If FindConnectionString(connectionString, providerName, connectionString) Then
                provider = DbProviders.GetProvider(providerName, connectionString)
            Else
                ' A value with no invalid path characters counts as a local file if it exists or
                ' if it ends in .db or .dbf in any case, so a database file that does not exist
                ' yet is still treated as a file.
                Dim isLocalFile = connectionString.IndexOfAny(Path.GetInvalidPathChars()) < 0 AndAlso (File.Exists(connectionString) OrElse connectionString.EndsWith(".DB", StringComparison.OrdinalIgnoreCase) OrElse connectionString.EndsWith(".DBF", StringComparison.OrdinalIgnoreCase))
                If isLocalFile Then connectionString = ConnectionStringBuilder.GetLocalFileConnectionString(connectionString)
                provider = DbProviders.GetProvider(connectionString)
                ' With an unknown provider, non-required callers such as CreateDatabase get False
                ' and decide for themselves; required callers get an exception whose message
                ' differs for file paths and for other strings.
                If provider.ServerType = DbServerType.Unknown Then
                    If Not required Then Return False
                    If isLocalFile Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.CannotFindProvider, connectionString))
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnknownConnection, connectionString))
                End If
                ' For .NET providers everything up to and including the first semicolon is
                ' dropped, so X;Data Source=a.db becomes Data Source=a.db; a string without a
                ' semicolon is left as it is.
                If provider.ProviderClassType = DbProviderClassType.Net Then
                    Dim semicolumn = connectionString.IndexOf(";"c)
                    If semicolumn >= 0 Then
                        connectionString = connectionString.Substring(semicolumn + 1)
                    End If
                ElseIf provider.ProviderClassType = DbProviderClassType.OleDb Then
                    ' Each prefix is checked in turn and removed when present, case-insensitively;
                    ' the ODBC branch below does the same with its own two prefixes.
                    Dim terms = New String() {"System.Data.OleDb;", "OLEDB;"}
                    For Each term In terms
                        If connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) Then
                            connectionString = connectionString.Substring(term.Length)
                        End If
                    Next
                ElseIf provider.ProviderClassType = DbProviderClassType.Odbc Then
                    Dim terms = New String() {"System.Data.Odbc;", "ODBC;"}
                    For Each term In terms
                        If connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) Then
                            connectionString = connectionString.Substring(term.Length)
                        End If
                    Next
                End If
            End If
            ' True is also returned for a config-file match, whatever provider
            ' DbProviders.GetProvider resolved for it.
            Return True
        End Function
#End Region

#Region "Parsers"

        ''' <summary>
        ''' Order matters here. File contents are loaded first, and the from-files template path
        ''' replaces all other processing and returns early. Only otherwise are command values
        ''' expanded and SQL Server OPENROWSET paths made absolute. A query that is empty after
        ''' loading is left untouched.
        ''' </summary>
        Private Shared Sub PrepareQuery(server As DbServer, ByRef query As String, commandValues As IDictionary(Of String, Object), p As CommandLineParameters)
            query = GetQueryOrFileContents(query, p.InputEncoding)
            If String.IsNullOrEmpty(query) Then Return
            If Not String.IsNullOrEmpty(p.FromFiles) Then
                PrepareFromFiles(server, query, commandValues, p.FromFiles, p.InputEncoding, p.OutputParameters.Limit)
                Return
            End If
            If commandValues.Count > 0 Then query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(server, query, commandValues)
            PreprocessSQL(server, query)
        End Sub

        Friend Shared Function GetQueryOrFileContents(query As String, inputEncoding As Encoding) As String
            ' An argument naming an existing file is replaced by that file's text. Any read error is
            ' passed on to the caller.
            If String.IsNullOrEmpty(query) OrElse query.IndexOfAny(Path.GetInvalidPathChars()) < 0 AndAlso File.Exists(query) Then
                ' A null or empty query also reaches CommandLine.ReadAllText, so the caller gets
                ' whatever that helper returns for it.
                Return CommandLine.ReadAllText(query, inputEncoding)
            End If
            Return query
        End Function

        ''' <summary>
        ''' Builds one statement per input file from a template query. The filename and text values
        ''' are set to numeric marker values and the query is expanded. The markers' digits are then
        ''' replaced by each file's SQL-formatted base name and contents, and the concatenated
        ''' statements, one per line, replace query.
        ''' </summary>
        Friend Shared Sub PrepareFromFiles(server As DbServer, ByRef query As String, commandValues As IDictionary(Of String, Object), fromFiles As String, inputEncoding As Encoding, limit As Integer)
            If String.IsNullOrEmpty(fromFiles) Then Return
            ' These entries overwrite any filename or text values the caller supplied, so the
            ' markers always reach ExpandDbCodeQuery.
            commandValues("filename") = -1232567899001L
            commandValues("text") = -1232567899002L
            If commandValues.Count > 0 Then query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(server, query, commandValues)
            ' AndAlso binds tighter than OrElse, so the process exits with code 2 when the text
            ' marker is absent, or when the filename marker is absent and fromFiles is not an
            ' existing file.
            If query.IndexOf("-1232567899001", StringComparison.Ordinal) < 0 AndAlso
               Not File.Exists(fromFiles) OrElse
               query.IndexOf("-1232567899002", StringComparison.Ordinal) < 0 Then
                Console.WriteLine(My.Resources.Resources.FromFilesMustContainParameters)
                Environment.Exit(2)
            End If
            ' Each copy of the statement ends with a semicolon so that the lines appended below
            ' stay separate statements.
            query = query.TrimEnd()
            If Not query.EndsWith(";", StringComparison.Ordinal) Then query &= ";"
            ' When IsPaidEdition returns False, a limit above 5 is lowered to 5. The loop stops
            ' early only when limit is positive, after that many files.
            If limit > 5 AndAlso Not RegisterProduct.RegFunctions.Configuration.IsPaidEdition() Then limit = 5
            Dim sb = New StringBuilder()
            Dim current = 0
            For Each file In CmdTaskReader.GetFileList(fromFiles)
                Dim text = CommandLine.ReadAllText(file, inputEncoding)
                ' The base file name and the file text are both formatted by
                ' DbSqlValueHelper.FormatSqlString for this server before they are spliced in
                ' place of the markers.
                Dim fileName = DbSqlValueHelper.FormatSqlString(Path.GetFileNameWithoutExtension(file), server)
                Dim content = DbSqlValueHelper.FormatSqlString(text, server)
                Dim q = query.Replace("-1232567899001", fileName).Replace("-1232567899002", content)
                sb.AppendLine(q)
                current += 1
                If limit > 0 AndAlso current >= limit Then Exit For
            Next
            query = sb.ToString()
        End Sub

        ''' <summary>
        ''' Only SQL Server queries are rewritten; every other server type passes through unchanged.
        ''' </summary>
        Friend Shared Sub PreprocessSQL(server As DbServer, ByRef query As String)
            If String.IsNullOrEmpty(query) Then Return
            Select Case server.ServerType
                Case DbServerType.SqlServer
                    PreprocessOpenRowSet(query)
            End Select
        End Sub

        ''' <summary>
        ''' Visits each OPENROWSET keyword in turn and rewrites its file paths. Searching resumes
        ''' one character past the previous keyword, and the loop ends when no further keyword is
        ''' found.
        ''' </summary>
        Friend Shared Sub PreprocessOpenRowSet(ByRef query As String)
            Dim current = 0
            Do
                Dim index = FindKeyword(query, "OPENROWSET", current)
                If index < 0 Then Return
                query = PreprocessOpenRowSet(query, index)
                current = index + 1
            Loop
        End Sub

        ''' <summary>
        ''' Files are rewritten only when both a BULK and a FORMATFILE quoted value follow
        ''' startIndex and both name existing files; otherwise the query is returned unchanged. A
        ''' relative 'data.csv' becomes 'C:\work\data.csv' when the current directory is C:\work,
        ''' and every quoted occurrence in the whole query is replaced.
        ''' </summary>
        Friend Shared Function PreprocessOpenRowSet(query As String, startIndex As Integer) As String
            Dim processTerms As String() =
                        {FindQuotedValue(query, "BULK", startIndex),
                         FindQuotedValue(query, "FORMATFILE", startIndex)}
            If String.IsNullOrEmpty(processTerms(0)) OrElse
               String.IsNullOrEmpty(processTerms(1)) Then Return query
            For Each termFile In processTerms
                If Not File.Exists(termFile) Then Return query
            Next
            For Each termFile In processTerms
                Dim fullPath = Path.GetFullPath(termFile)
                If Not String.Equals(termFile, fullPath, StringComparison.OrdinalIgnoreCase) Then
                    query = query.Replace("'" & termFile & "'", "'" & Path.GetFullPath(termFile) & "'")
                End If
            Next
            Return query
        End Function

        ''' <summary>
        ''' Matches only the all-upper or the all-lower spelling, so OPENROWSET and openrowset are
        ''' found but OpenRowset is not; the upper form wins even if a lower one appears earlier.
        ''' </summary>
        Private Shared Function FindKeyword(query As String, term As String, startIndex As Integer) As Integer
            Dim index = query.IndexOf(term.ToUpperInvariant, startIndex, StringComparison.Ordinal)
            If index >= 0 Then Return index
            Return query.IndexOf(term.ToLowerInvariant, startIndex, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Returns the text between the first two single quotes after the keyword, or Nothing if
        ''' the keyword or either quote is missing; for BULK 'a.csv' it yields a.csv.
        ''' </summary>
        Private Shared Function FindQuotedValue(query As String, term As String, startIndex As Integer) As String
            Dim index = FindKeyword(query, term, startIndex)
            If index < 0 Then Return Nothing
            index = query.IndexOf("'"c, index)
            If index < 0 Then Return Nothing
            index += 1
            Dim lastIndex = query.IndexOf("'"c, index)
            If lastIndex < 0 Then Return Nothing
            Return query.Substring(index, lastIndex - index)
        End Function
#End Region

#Region "Tasks"

        ''' <summary>
        ''' Shows how the script would be split into commands using the server's batch terminator
        ''' and print command, and wraps each command in Command or Internal Command start and end
        ''' marker lines. Returns Nothing when no commands were produced. Exec uses it when p.Parse
        ''' is set.
        ''' </summary>
        Private Shared Function GetParsedCommands(provider As DbProvider, query As String) As String
            Dim server As DbServer = provider.Server
            Dim commands As IList(Of DbExecuteCommand) = DbSqlConnect.PrepareCommands(server.ServerType, query, server.ScriptBatchTerminator, server.ScriptPrintCommand)
            If commands Is Nothing OrElse commands.Count = 0 Then Return Nothing
            Dim sb = New StringBuilder()
            For i = 0 To commands.Count - 1
                If commands(i).IsInternal Then
                    sb.AppendLine("-- Internal Command Start")
                    sb.AppendLine(commands(i).CommandText)
                    sb.AppendLine("-- Internal Command End")
                Else
                    sb.AppendLine("-- Command Start")
                    sb.AppendLine(commands(i).CommandText)
                    sb.AppendLine("-- Command End")
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' ParseConnectionString is called with required False, so an unrecognised provider does
        ''' not throw. In that case the file extension of the connection name chooses the engine:
        ''' .sdf creates a SQL Server Compact 4.0 file, .db creates a SQLite file, and anything else
        ''' throws. A recognised provider runs the CreateDatabase special command instead.
        ''' </summary>
        Friend Shared Sub CreateDatabase(p As CommandLineParameters)
            ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, False)
            If p.Provider.ServerType = DbServerType.Unknown Then
                ' A name with invalid path characters cannot be a database file, so it is rejected
                ' before the extension is examined.
                If p.ConnectionName.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnknownConnection, p.ConnectionName))
                End If
                Select Case p.Provider.ServerType
                    Case DbServerType.SqlServerCE
                        CreateSqlCeDatabase("System.Data.SqlServerCe.4.0", p.ConnectionName)
                    Case DbServerType.SQLite
                        CreateSQLiteDatabase("System.Data.SQLite", p.ConnectionName)
                End Select

                Select Case Path.GetExtension(p.ConnectionName).ToUpperInvariant()
                    Case ".SDF"
                        CreateSqlCeDatabase("System.Data.SqlServerCe.4.0", p.ConnectionName)
                        Return
                    Case ".DB"
                        CreateSQLiteDatabase("System.Data.SQLite", p.ConnectionName)
                        Return
                    Case Else
                        Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnknownConnection, p.ConnectionName))
                End Select
            End If
            ' The Boolean result is ignored here; for servers other than SQL Server Compact and
            ' SQLite, ExecuteSpecialCommand does nothing.
            ExecuteSpecialCommand(p.Provider, p.ConnectionString, "CreateDatabase")
        End Sub

        ''' <summary>
        ''' Handles single-word engine commands that are not SQL: a query with a space anywhere
        ''' after its first character is left for normal execution. Returns True only when the
        ''' command was recognised and run, which makes Exec stop. SQL Server Compact accepts five
        ''' names, SQLite accepts only CreateDatabase, and other servers accept none.
        ''' </summary>
        Private Shared Function ExecuteSpecialCommand(provider As DbProvider, connectionString As String, query As String) As Boolean
            If String.IsNullOrEmpty(query) OrElse query.IndexOf(" "c) > 0 Then Return False
            If provider.ServerType = DbServerType.SqlServerCE Then
                Dim names = New String() {"CreateDatabase", "Compact", "Repair", "Shrink", "Upgrade"}
                For Each engineCommand In names
                    If String.Equals(query, engineCommand, StringComparison.OrdinalIgnoreCase) Then
                        ExecuteSqlCeEngineCommand(provider.ProviderName, connectionString, engineCommand)
                        Return True
                    End If
                Next
                Return False
            End If
            If provider.ServerType = DbServerType.SQLite Then
                If String.Equals(query, "CreateDatabase", StringComparison.OrdinalIgnoreCase) Then
                    CreateSQLiteDatabase(provider.ProviderName, connectionString)
                    Return True
                End If
                Return False
            End If
            Return False
        End Function

        ''' <summary>
        ''' A failure sets exit code 4 but the run continues; any message from the helper is printed
        ''' whether the command succeeded or not.
        ''' </summary>
        Friend Shared Sub ExecuteSqlCeEngineCommand(providerName As String, connectionString As String, command As String)
            Dim message As String = Nothing
            If Not DbSqlCeHelper.ExecuteEngineCommand(providerName, connectionString, command, message) Then
                Environment.ExitCode = 4
            End If
            If Not String.IsNullOrEmpty(message) Then Console.WriteLine(message)
        End Sub

        ''' <summary>
        ''' The file name is wrapped as Data Source=fileName. On success the provider suffix is
        ''' shown, so System.Data.SqlServerCe.4.0 prints SqlServerCe.4.0 database x.sdf has been
        ''' created; on failure the message is printed and exit code 4 is set.
        ''' </summary>
        Friend Shared Sub CreateSqlCeDatabase(providerName As String, fileName As String)
            Dim message As String = Nothing
            Dim connectionString = "Data Source=" & fileName
            If Not DbSqlCeHelper.CreateDatabase(providerName, connectionString, message) Then
                Environment.ExitCode = 4
                Console.WriteLine(message)
            Else
                If providerName.StartsWith("System.Data.SqlServerCe.", StringComparison.OrdinalIgnoreCase) Then
                    Console.WriteLine("SqlServerCe.{1} database {0} has been created.", fileName, providerName.Substring("System.Data.SqlServerCe.".Length))
                Else
                    Console.WriteLine("Database {0} has been created.", fileName)
                End If
            End If
        End Sub

        ''' <summary>
        ''' A string with no = is taken as a bare file path: it becomes Data Source=path;Version=3;
        ''' and the System.Data.SQLite provider is forced, so test.db gives Data
        ''' Source=test.db;Version=3;. Full connection strings pass through with the caller's
        ''' provider. The success message prints the final connection string rather than only the
        ''' file name.
        ''' </summary>
        Friend Shared Sub CreateSQLiteDatabase(providerName As String, connectionString As String)
            Dim message As String = Nothing
            If connectionString.IndexOf("="c) < 0 Then
                providerName = "System.Data.SQLite"
                connectionString = "Data Source=" & connectionString & ";Version=3;"
            End If
            If Not DbSQLiteHelper.CreateDatabase(providerName, connectionString, message) Then
                Environment.ExitCode = 4
                Console.WriteLine(message)
            Else
                Console.WriteLine("SQLite database {0} has been created.", connectionString)
            End If
        End Sub

        ''' <summary>
        ''' Runs a SELECT-like query against ADO.NET schema collections instead of tables.
        ''' SelectParser supplies the collection name, restrictions, column list, aliases, WHERE and
        ''' ORDER BY. Returns False for an empty query or for any error, which is printed with exit
        ''' code 4 set. The connection is closed in Finally once it has been created, even if Open
        ''' failed.
        ''' </summary>
        Private Shared Function ExecuteSchemaQuery(provider As DbProvider, connectionString As String, query As String, converter As IDataReaderConverter) As Boolean
            If String.IsNullOrEmpty(query) Then Return False
            Dim parser = New SelectParser(query)
            ' A non-empty column list sets the converter's output columns and aliases; an empty
            ' list leaves them unset.
            If parser.Columns.Count > 0 Then
                converter.SetOutputColumns(parser.Columns, parser.Aliases)
            End If
            Dim connection As System.Data.Common.DbConnection = Nothing
            Try
                connection = DbConnectHelper.CreateDbConnection(provider.ProviderName, connectionString, 0, DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                connection.Open()
                Using schemaTable As DataTable = If(parser.Restrictions.Length = 0, connection.GetSchema(parser.QueryObject), connection.GetSchema(parser.QueryObject, parser.Restrictions))
                    ' WHERE and ORDER BY of the SELECT form filter and sort the collection's rows.
                    Using reader = New DataView(schemaTable, parser.Where, parser.OrderBy, DataViewRowState.CurrentRows).ToTable().CreateDataReader
                        converter.ConvertDataReader(reader)
                    End Using
                End Using
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Environment.ExitCode = 4
                Return False
            Finally
                If connection IsNot Nothing Then
                    connection.Close()
                End If
            End Try
            Return True
        End Function

        Friend Shared Sub GetSchema(p As CommandLineParameters)
            ' The provider is required. The input is handled like any query, so it may be a file
            ' name and may use command values, before it is run as a schema query.
            ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            Dim commandValues As IDictionary(Of String, Object) = CommandLineFunctions.GetCommandValues(p.Set, p.Input, p.InputEncoding)
            Dim query = p.Input
            PrepareQuery(p.Provider.Server, query, commandValues, p)
            ' An existing output file is deleted unless output is being appended or the file is
            ' also the template, so a template named as the output survives.
            If File.Exists(p.Output) AndAlso Not p.OutputParameters.Append AndAlso Not String.Equals(p.Output, p.Template) Then File.Delete(p.Output)
            Dim reader As IDataReaderConverter = OutputConverter.GetConverter(Nothing, p.Output, p.OutputParameters)
            ' With no converter for this output there is nothing to write, and the method returns
            ' without an error or exit code.
            If reader Is Nothing Then Return

            If Not ExecuteSchemaQuery(p.Provider, p.ConnectionString, query, reader) Then Return
            Dim txt = reader.Result
            OutputConverter.WriteOutputText(p.Output, p.OutputParameters, txt)
        End Sub

        ''' <summary>
        ''' Entry point for query execution, where each task from CmdTask.ExecuteTasks goes through
        ''' the lambda below. Command values are collected, the query is prepared, and a bare object
        ''' name may be expanded into a SELECT. The query is then either written out (Parse or
        ''' Prepare) or executed, with its results converted into the task's output file.
        ''' </summary>
        Friend Shared Sub Exec(p As CommandLineParameters)
            ' Numeric values are written without rounding for every task of this run.
            p.OutputParameters.NoRound = True
            ' ToFiles output needs a base output name; if it is missing, the run ends with exit
            ' code 2 before any connection is resolved.
            If p.OutputDataFormat = OutputDataFormat.ToFiles AndAlso String.IsNullOrEmpty(p.Output) Then
                Console.WriteLine(My.Resources.Resources.ToFilesMustContainOutputFileName)
                Environment.ExitCode = 2
                Return
            End If
            ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            ' Engine commands such as Compact are run only for real execution; Parse and Prepare
            ' always fall through to the task loop.
            If Not p.Prepare AndAlso Not p.Parse Then
                If ExecuteSpecialCommand(p.Provider, p.ConnectionString, p.Input) Then Return
            End If
            ' Declared outside the lambda so that all tasks share one pair of values, which
            ' ExecuteCommand receives ByRef.
            Dim encrypt = False
            Dim trust = True
            CmdTask.ExecuteTasks(p.Input, Nothing, Nothing, p.Output, p,
                    Function(t)
                        Dim query = t.GetFileNameOrContents()
                        Dim inputFile = t.InputFileName
                        ' For a CSV connection, a literal SELECT with no input file is checked for
                        ' a table file in the connection's folder; when that file exists it
                        ' becomes inputFile for AddCommandValues.
                        If String.IsNullOrEmpty(inputFile) AndAlso
                           Not String.IsNullOrEmpty(query) AndAlso query.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                            Select Case p.Provider.ServerType
                                Case DbServerType.CSV
                                    Dim fileName = SqlParser.GetQueryObjectFromCommandText(query)
                                    If Not String.IsNullOrEmpty(fileName) Then
                                        Dim folder = DbConnectionStrings.FileName(p.ConnectionString)
                                        If Not String.IsNullOrEmpty(folder) Then
                                            fileName = Path.Combine(folder, Path.GetFileName(fileName))
                                            If File.Exists(fileName) Then inputFile = fileName
                                        End If
                                    End If
                            End Select
                        End If
                        ' Values from p.Set and from the task are merged into a text block and
                        ' added to the task's values, possibly reading inputFile, before
                        ' PrepareQuery expands them.
                        Dim text = TextParser.BuildQuery(p.Set, t.CommandValues, True)
                        CommandLineFunctions.AddCommandValues(t.CommandValues, text, inputFile, t.InputEncoding, True)
                        PrepareQuery(p.Provider.Server, query, t.CommandValues, p)
                        Dim fields = New List(Of DbFieldInfo)()
                        ' Applies only to a single task whose query came through PrepareQuery
                        ' unchanged, that is, literal text rather than file contents or expanded
                        ' code.
                        If p.OutputParameters.IsSingleTask AndAlso Not String.IsNullOrEmpty(query) AndAlso query = p.Input Then
                            'Try to convert a (schema.)object into a Select * From (schema.)object
                            If query.IndexOfAny({" "c, "("c, "{"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) < 0 AndAlso Not File.Exists(query) Then
                                ' A name such as dbo.Orders becomes a SELECT generated from the
                                ' loaded metadata, which also fills fields for column typing;
                                ' without framework support it becomes SELECT * FROM followed by
                                ' the server's canonic form of the name.
                                If p.Provider.Server.IsFrameworkSupported Then
                                    query = BuildCommandText(p.Provider, p.ConnectionString, query, t.CommandValues, fields)
                                Else
                                    query = "SELECT * FROM " & p.Provider.Server.GetCanonicObject(query)
                                End If
                            ElseIf p.Provider.Server.IsFrameworkSupported AndAlso query.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                                Dim objectType As String = Nothing
                                Dim obj = SqlParser.GetQueryObjectFromCommandText(query, objectType)
                                If Not String.IsNullOrEmpty(obj) AndAlso
                                   objectType = "VIEW" Then
                                    Dim schema As String = Nothing
                                    Dim name As String = Nothing
                                    NameParser.ParseQueryObject(obj, schema, name)
                                    Dim cnn = New DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
                                    Dim objectInfo = New DbObjectInfo
                                    Dim parameters = New List(Of DbParameterInfo)()
                                    If Not DatabaseLoader.LoadObject(cnn, schema, name, objectInfo, fields, parameters) Then
                                        Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
                                    End If
                                End If
                            End If
                        End If
                        ' Parse takes precedence over Prepare; both write to p.Output and report
                        ' success without running the query.
                        If p.Parse Then
                            CommandLine.WriteAllText(p.Output, GetParsedCommands(p.Provider, query), p.OutputEncoding)
                            Return True
                        End If
                        If p.Prepare Then
                            CommandLine.WriteAllText(p.Output, query, p.OutputEncoding)
                            Return True
                        End If
                        ' A failed execution makes the task return False to CmdTask.ExecuteTasks;
                        ' ExecuteCommand has already printed the error and set exit code 4.
                        If Not ExecuteCommand(p.Provider, p.ConnectionString, query, t.OutputFileName, p, encrypt, trust, fields) Then Return False
                        Return True
                    End Function
                )
        End Sub

        ''' <summary>
        ''' Runs one query and writes its results. The connection string and query are first
        ''' adjusted for CSV and Excel on this call's own copies, and the output file is cleared.
        ''' The converter is primed with the server type, known column types and date detection
        ''' before DbExecute passes data readers to it. Success is judged from DbLastExecuteStatus
        ''' after the call.
        ''' </summary>
        Private Shared Function ExecuteCommand(provider As DbProvider, connectionString As String, query As String, fileName As String, p As CommandLineParameters, ByRef encrypt As Boolean, ByRef trust As Boolean, fields As IList(Of DbFieldInfo)) As Boolean
            FixConnectionStringAndQuery(provider, connectionString, query, p)
            If File.Exists(fileName) AndAlso Not p.OutputParameters.Append AndAlso Not String.Equals(fileName, p.Template) Then File.Delete(fileName)
            Dim reader As IDataReaderConverter = OutputConverter.GetConverter(Nothing, fileName, p.OutputParameters)
            ' Without a converter there is nothing to produce, so the task counts as successful
            ' and the query is not run.
            If reader Is Nothing Then Return True
            reader.ServerType = provider.ServerType
            ' Column types from the loaded metadata are set by column name; an empty list changes
            ' nothing.
            If fields IsNot Nothing Then
                For Each field In fields
                    reader.ColumnTypes(field.Name) = field.DataTypeProperties.DbType
                Next
            End If
            ' Date detection inside string values is switched on only for SQLite.
            reader.DetectDatesInStrings = provider.ServerType = DbServerType.SQLite
            ' The processor lambda given to DbExecute invokes this action for each data reader it
            ' receives, so every reader goes to ConvertDataReader on the same converter.
            Dim procAction = New Action(Of System.Data.Common.DbDataReader)(AddressOf reader.ConvertDataReader)
            Dim infoHandler As EventHandler(Of DbInfoMessageEventArgs) = Nothing
            ' Server info messages are echoed to the console unless warnings are suppressed.
            If Not p.NoWarnings Then infoHandler = AddressOf DbSqlConnect.WriteMessageToConsole

            DbSqlConnect.DbExecute(provider, connectionString, query, Nothing,
                                   New DbSqlConnect.DbDataReaderProcessor(Of Action(Of System.Data.Common.DbDataReader))(
                                       Sub(dataReader As System.Data.Common.DbDataReader, ByRef executAction As Action(Of System.Data.Common.DbDataReader))
                                           executAction.Invoke(dataReader)
                                       End Sub),
                                   procAction, infoHandler, encrypt, trust, Nothing)
            ' Any status other than Ok prints the last message, sets exit code 4 and skips writing
            ' the output.
            If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.Ok Then
                Console.WriteLine(My.Resources.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
                Environment.ExitCode = 4
                Return False
            End If

            Dim txt = reader.Result
            OutputConverter.WriteOutputText(fileName, p.OutputParameters, txt)
            Return True
        End Function
#End Region

#Region "Check Connections"
        ''' <summary>
        ''' For CSV targets, schema.ini is updated from the input format options for the file the
        ''' query names, and GetCsvFileName may rewrite the connection string and the query. For
        ''' Excel targets, the workbook path is made absolute. Other servers are unchanged.
        ''' </summary>
        Friend Shared Sub FixConnectionStringAndQuery(provider As DbProvider, ByRef connectionString As String, ByRef query As String, p As CommandLineParameters)
            Select Case provider.ServerType
                Case DbServerType.CSV
                    Dim fileName = GetCsvFileName(provider.ProviderName, connectionString, query)
                    FormatFiles.UpdateSchemaIni(fileName, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames)
                Case DbServerType.Excel
                    FixExcelConnectionString(provider.ProviderName, connectionString)
            End Select
        End Sub

        ''' <summary>
        ''' Resolves the CSV file that a query refers to and points the connection's folder at that
        ''' file's directory. Applies only to ODBC connections whose string mentions .csv and to ACE
        ''' or Jet OLEDB connections, and only to the object types VIEW, INSERT, UPDATE and DELETE.
        ''' Otherwise Nothing is returned and nothing is changed.
        ''' </summary>
        Friend Shared Function GetCsvFileName(providerName As String, ByRef connectionString As String, ByRef query As String) As String
            If String.IsNullOrEmpty(query) OrElse
               String.IsNullOrEmpty(providerName) OrElse
               String.IsNullOrEmpty(connectionString) Then Return Nothing
            Dim folderKey As String
            If providerName.IndexOf("Odbc", StringComparison.OrdinalIgnoreCase) >= 0 Then
                If connectionString.IndexOf(".csv", StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing
                folderKey = "Dbq="
            ElseIf connectionString.IndexOf("ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                folderKey = "Data Source="
            ElseIf connectionString.IndexOf("Jet.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                folderKey = "Data Source="
            Else
                Return Nothing
            End If
            Dim objectType As String = Nothing
            Dim fileName = SqlParser.GetQueryObjectFromCommandText(query, objectType)
            If String.IsNullOrEmpty(fileName) Then Return Nothing
            Select Case objectType
                Case "VIEW", "INSERT", "UPDATE", "DELETE"
                Case Else
                    Return Nothing
            End Select

            ' With no folder term the file name is resolved against the current directory; with
            ' one, a trailing backslash is dropped before combining.
            Dim pathName = DbConnectionStrings.FileName(connectionString, folderKey)
            Dim fullFileName As String
            If String.IsNullOrEmpty(pathName) Then
                fullFileName = Path.GetFullPath(NameParser.RemoveNameBrackets(fileName))
            Else
                If pathName.EndsWith("\", StringComparison.Ordinal) Then
                    pathName = pathName.Substring(0, pathName.Length - 1)
                End If
                fullFileName = Path.Combine(pathName, NameParser.RemoveNameBrackets(fileName))
            End If
            ' For example, with Dbq=C:\work\ and a query naming [data\a.csv], the full name is
            ' C:\work\data\a.csv, Dbq becomes C:\work\data\ and the query then names [a.csv].
            If Not String.IsNullOrEmpty(folderKey) Then
                'Update the connection string to make sure that the .Net provider has the right directory
                pathName = Path.GetDirectoryName(fullFileName)
                connectionString = DbConnectionStrings.ChangeTermValue(connectionString, folderKey, pathName & "\", True)
                'We must remove the directory from the query as the ODBC driver is not able to
                'process queries with paths
                Dim queryFileName = Path.GetFileName(fullFileName)
                ' The bare name is wrapped in the same [ ] or double-quote delimiters the query
                ' used, and the query is rewritten only when that differs from the original
                ' reference.
                If fileName.Chars(0) = "["c Then
                    queryFileName = "[" & queryFileName & "]"
                ElseIf fileName.Chars(0) = """"c Then
                    queryFileName = """" & queryFileName & """"
                End If
                If queryFileName <> fileName Then query = query.Replace(fileName, queryFileName)
            End If
            Return fullFileName
        End Function

        ''' <summary>
        ''' Makes the workbook path in an Excel connection string absolute against the current
        ''' directory, so book.xlsx in C:\work becomes C:\work\book.xlsx. ODBC strings are handled
        ''' only when they contain *.xls, ACE and Jet OLEDB strings use Data Source, and anything
        ''' else is left as it is.
        ''' </summary>
        Friend Shared Sub FixExcelConnectionString(providerName As String, ByRef connectionString As String)
            If String.IsNullOrEmpty(providerName) OrElse
               String.IsNullOrEmpty(connectionString) Then Return

            Dim folderKey As String
            If providerName.IndexOf("Odbc", StringComparison.OrdinalIgnoreCase) >= 0 Then
                If connectionString.IndexOf("*.xls", StringComparison.OrdinalIgnoreCase) < 0 Then Return
                folderKey = "Dbq="
            ElseIf connectionString.IndexOf("ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                folderKey = "Data Source="
            ElseIf connectionString.IndexOf("Jet.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                folderKey = "Data Source="
            Else
                Return
            End If

            Dim fileName = DbConnectionStrings.FileName(connectionString, folderKey)
            If String.IsNullOrEmpty(fileName) Then Return

            'Update the connection string to make sure that the .Net provider has the right directory
            Dim newFileName = Path.GetFullPath(fileName)
            ' The term is rewritten only when the path actually changed, so an already absolute
            ' path leaves the string untouched.
            If Not String.Equals(fileName, newFileName, StringComparison.Ordinal) Then
                connectionString = DbConnectionStrings.ChangeTermValue(connectionString, folderKey, newFileName, True)
            End If
        End Sub
#End Region

#Region "BuildCommandText"
        ''' <summary>
        ''' Splits a schema-qualified object name and delegates to the overload that loads metadata.
        ''' </summary>
        Friend Shared Function BuildCommandText(
            provider As DbProvider,
            connectionString As String,
            queryObject As String,
            commandValues As IDictionary(Of String, Object),
            fields As IList(Of DbFieldInfo)) As String

            Dim schema As String = Nothing
            Dim name As String = Nothing
            NameParser.ParseQueryObject(queryObject, schema, name)
            Return BuildCommandText(provider, connectionString, schema, name, commandValues, fields)
        End Function

        ''' <summary>
        ''' Loads the object's metadata, filling fields and parameters, and throws with the last
        ''' database message if loading fails, so callers get either SQL text or an exception.
        ''' </summary>
        Friend Shared Function BuildCommandText(
            provider As DbProvider,
            connectionString As String,
            schema As String,
            name As String,
            commandValues As IDictionary(Of String, Object),
            fields As IList(Of DbFieldInfo)) As String

            Dim cnn = New DbObjectConnection(provider.ProviderName, connectionString)
            Dim objectInfo As New DbObjectInfo()
            Dim parameters As New List(Of DbParameterInfo)()
            If Not DatabaseLoader.LoadObject(cnn, schema, name, objectInfo, fields, parameters) Then
                Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            End If
            Return BuildCommandText(provider, objectInfo, fields, parameters, commandValues)
        End Function

        ''' <summary>
        ''' Chooses the command by object type. Tables and views get a generated SELECT over the
        ''' loaded fields, and routines get a call built from their parameters and the supplied
        ''' command values. Any other object type yields just its delimited name.
        ''' </summary>
        Friend Shared Function BuildCommandText(
            provider As DbProvider,
            objectInfo As IDbObjectInfo,
            fields As IList(Of DbFieldInfo),
            parameters As IList(Of DbParameterInfo),
            commandValues As IDictionary(Of String, Object)) As String
            If objectInfo.ObjectType.IsTableOrView Then
                Dim query = NameParser.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, provider.Server.DelimitedChar)
                Return DbQueryBuilderCommandSelect.SelectQuery(provider,
                                                               objectInfo.ObjectSchema,
                                                               objectInfo.ObjectName,
                                                               fields,
                                                               Nothing, Nothing, False, -1)
            ElseIf objectInfo.ObjectType.IsRoutine Then
                ' The execute format is looked up by the routine's type name, and the built query
                ' is passed through FormatExcelSqlCommandEnd before it is returned.
                Dim builder = New DbQueryBuilderCommandProcedure(provider.Server, provider.ExecuteFormat(objectInfo.ObjectType.TypeName),
                                                                 objectInfo.ObjectSchema,
                                                                 objectInfo.ObjectName,
                                                                 objectInfo.ObjectType.TypeName,
                                                                 parameters
                                                                )
                Return DbQueryBuilderCommandProcedure.FormatExcelSqlCommandEnd(builder.Query(commandValues))
            End If
            Return NameParser.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, provider.Server.DelimitedChar)
        End Function
#End Region

    End Class
End Namespace
