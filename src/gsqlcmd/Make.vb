' Turns table or query data into generated SQL scripts (insert, update, delete, merge) or Knex
' text, or runs the generated commands in import mode. MakeCommands first finds the target object
' and loads its metadata into the shared CmdTask.ObjectInfo, Fields and Parameters, so that call
' must come before any task runs. Each task then takes one of two paths. One reads array data from
' a file, a URL or text and goes through MakeForArray. The other runs a query on a connection and
' goes through MakeForReader and ConvertDataReaderToCommands. Both paths get a query builder from
' GetBuilder, configure it, feed it rows and finish with FinishMake, which writes the script or
' executes it.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Galtario.Data
Imports Galtario.Data.Converters
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers
Imports Galtario.RegisterProduct.RegFunctions

Namespace gsqlcmd
    Public NotInheritable Class Make

        Friend Enum MakeOperations
            Insert
            Update
            Delete
            Merge
            Knex
        End Enum

        ''' <summary>
        ''' Works out the target table and whether rows come from a database reader or from array
        ''' data. A "name::query" input, or a bare query when no table is given, selects the reader
        ''' path; everything else goes to MakeForArray.
        ''' </summary>
        Friend Shared Sub MakeCommands(input As String, output As String, p As CommandLineParameters)
            ' A --table value naming an existing .sql file is replaced by that file's text, so
            ' later steps see SQL code instead of an object name.
            If Not String.IsNullOrEmpty(p.Table) AndAlso
                    String.Equals(Path.GetExtension(p.Table), ".SQL", StringComparison.OrdinalIgnoreCase) AndAlso
                    File.Exists(p.Table) Then
                p.Table = If(p.InputEncoding Is Nothing, File.ReadAllText(p.Table), File.ReadAllText(p.Table, p.InputEncoding))
            End If

            Dim replacement As String = Nothing
            Dim source As String = Nothing
            If Not String.IsNullOrEmpty(input) Then
                'updated @6.9.0.0
                If input.IndexOf("://") > 0 Then
                    ' do nothing it's a URL
                ElseIf File.Exists(input) Then
                    ' A .sql input file becomes the input text itself. Any other existing file
                    ' supplies the default table name, so "orders.csv" gives table "orders".
                    If String.Equals(Path.GetExtension(input), ".SQL", StringComparison.OrdinalIgnoreCase) Then
                        If p.InputEncoding Is Nothing Then
                            input = File.ReadAllText(input)
                        Else
                            input = File.ReadAllText(input, p.InputEncoding)
                        End If
                    ElseIf String.IsNullOrEmpty(p.Table) Then
                        p.Table = Path.GetFileNameWithoutExtension(input)
                    End If
                ElseIf input.IndexOf("::", StringComparison.Ordinal) > 0 Then
                    Dim index As Integer = input.IndexOf("::", StringComparison.Ordinal)
                    replacement = input.Substring(0, index)
                    source = SqlExec.GetQueryOrFileContents(input.Substring(index + 2), p.InputEncoding)
                ElseIf String.IsNullOrEmpty(p.Table) Then
                    replacement = p.ConnectionName
                    source = input
                End If
            End If
            ' The target is taken from the source query, or from the raw input, only when no table
            ' has been set by this point.
            If String.IsNullOrEmpty(p.Table) Then
                If Not String.IsNullOrEmpty(source) Then
                    p.Table = SqlParser.GetQueryObjectFromCommandText(source)
                ElseIf Not String.IsNullOrEmpty(input) Then
                    p.Table = SqlParser.GetQueryObjectFromCommandText(input)
                End If
            End If

            ConfigureConnectionAndObject(p)
            ' replacement and source are captured by the lambda and may be set inside it, so a
            ' value set for one task carries over to the tasks after it.
            CmdTask.ExecuteTasks(Nothing, Nothing, input, output, p,
                Function(t As CmdTask) As Boolean
                    ' An input beginning with uppercase "SELECT" (case-sensitive comparison) whose
                    ' task file does not exist is treated as a query on the main connection, not
                    ' as a file name.
                    If String.IsNullOrEmpty(replacement) AndAlso String.IsNullOrEmpty(t.Url) AndAlso
                            input IsNot Nothing AndAlso input.StartsWith("SELECT", StringComparison.Ordinal) AndAlso
                            Not String.IsNullOrEmpty(t.InputFileName) AndAlso
                            Not File.Exists(t.InputFileName) Then
                        replacement = p.ConnectionName
                        source = input
                    End If
                    If Not String.IsNullOrEmpty(replacement) Then
                        ' On the reader path, command values must be ready before MakeForReader
                        ' expands them into the query; MakeForArray does the same step itself
                        ' after loading data.
                        If Not UpdateTaskCommandValues(t) Then Return False
                        If Not MakeForReader(t, replacement, source) Then Return False
                    ElseIf Not MakeForArray(t) Then
                        Return False
                    End If
                    If Not p.EchoUrl Then CmdEcho.Echo(t, "ok")
                    Return True
                End Function)
        End Sub

        ''' <summary>
        ''' Needs p.Table to be set. Parses the connection and fills the shared CmdTask metadata
        ''' that GetBuilder, MakeForReader and MakeKnex later read.
        ''' </summary>
        Private Shared Sub ConfigureConnectionAndObject(p As CommandLineParameters)
            If String.IsNullOrEmpty(p.Table) Then Throw New ArgumentNullException(My.Resources.Resources.TableRequired)
            SqlExec.ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            p.Connection = New DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
            Dim query As String = p.Table
            ' Knex output switches the MySQL server helper to UUID mode through a shared flag,
            ' before any metadata is loaded.
            If p.Commands = MakeOperations.Knex Then DbServerMySQL.UseUUID = True

            PrepareDatabaseTarget(p.Connection, query, p.KeyFields, CmdTask.ObjectInfo, CmdTask.Fields, CmdTask.Parameters)
            UpdateParserFields(p.ParserParameters, CmdTask.Fields, CmdTask.Parameters)
        End Sub

        ''' <summary>
        ''' Loads columns and parameters for a table, view or routine into the given containers. SQL
        ''' code is kept as a query object with no metadata loaded. Objects that are not found or
        ''' not supported throw.
        ''' </summary>
        Friend Shared Sub PrepareDatabaseTarget(connection As DbObjectConnection, queryObject As String, keyFields As ISet(Of String),
                                                objectInfo As DbObjectInfo, fields As IList(Of DbFieldInfo), parameters As IList(Of DbParameterInfo))
            ' SQL text cannot be looked up in the catalog, so it is stored as-is and the field
            ' list stays as passed in.
            If SqlParser.IsSqlCode(queryObject) Then
                objectInfo.SetQueryObject(Nothing, Nothing, queryObject)
                Exit Sub
            End If
            Dim schema As String = Nothing
            Dim name As String = Nothing
            NameParser.ParseQueryObject(queryObject, schema, name)
            ' A load failure throws with the last database message, so callers never go on with
            ' partial metadata.
            If Not DatabaseLoader.LoadObject(connection, schema, name, objectInfo, fields, parameters) Then Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            If objectInfo.ObjectType.TypeName Is Nothing Then
                ' CSV sources give no object type, so a found name is treated as a table. For any
                ' other server a missing type means the object does not exist.
                If connection.Provider.Server.ServerType = DbServerType.CSV Then
                    objectInfo.ObjectType.TypeName = "TABLE"
                Else
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.DatabaseObjectNotExists, queryObject)
                    )
                End If
            End If
            If objectInfo.ObjectType.IsTableOrView Then
                ' User key fields replace the catalog's primary key. For keys {"Code"}, a Code
                ' column becomes a key, an identity Id that is not named is removed, and every
                ' other column is cleared of the key flag.
                If keyFields IsNot Nothing Then
                    Dim n As Integer = fields.Count - 1
                    ' The loop runs backward so RemoveAt does not shift the indexes of columns not
                    ' yet visited.
                    For i As Integer = n To 0 Step -1
                        Dim f As DbFieldInfo = fields(i)
                        If keyFields.Contains(f.Name) Then
                            f.IsPrimaryKey = True
                        ElseIf f.IsIdentity Then
                            fields.RemoveAt(i)
                        Else
                            f.IsPrimaryKey = False
                        End If
                    Next
                End If
            ElseIf objectInfo.ObjectType.IsRoutine Then
                'do nothing
            Else
                Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnsupportedDatabaseObject, objectInfo.ObjectType)
                )
            End If
        End Sub

        ''' <summary>
        ''' Gives the parser two name sets, one for columns and parameters of string type and one
        ''' for numeric ones (Double or Integer), so input values are parsed by target type. Other
        ''' Excel types go into neither set.
        ''' </summary>
        Friend Shared Sub UpdateParserFields(parserParameters As IDictionary(Of String, Object), fields As IList(Of DbFieldInfo), parameters As IList(Of DbParameterInfo))
            Dim strings As New HashSet(Of String)

            Dim numbers As New HashSet(Of String)
            For Each f As DbFieldInfo In fields
                Select Case f.ExcelDataType
                    Case DbExcelType.String
                        strings.Add(f.Name)
                    Case DbExcelType.Double, DbExcelType.Integer
                        numbers.Add(f.Name)
                End Select
            Next
            ' Routine parameters join the same sets, so a name used both as a field and as a
            ' parameter can end up in both sets if the types differ.
            For Each p As DbParameterInfo In parameters
                Select Case p.ExcelDataType
                    Case DbExcelType.String
                        strings.Add(p.Name)
                    Case DbExcelType.Double, DbExcelType.Integer
                        numbers.Add(p.Name)
                End Select
            Next
            ' The parser dictionary's entries are overwritten, so earlier sets are replaced, not
            ' merged.
            parserParameters("StringFieldSet") = strings
            parserParameters("NumberFieldSet") = numbers
        End Sub

        ''' <summary>
        ''' Fills t.Data and t.Contents from a URL or from the local input. Returns False on an HTTP
        ''' error, on no data, or on missing required columns.
        ''' </summary>
        Private Shared Function GetData(t As CmdTask) As Boolean
            ' An input file name that looks like a URL is moved to t.Url and cleared, so it is
            ' downloaded instead of opened.
            If String.IsNullOrEmpty(t.Url) AndAlso HttpParser.StartsAsUrl(t.InputFileName) Then
                t.Url = t.InputFileName
                t.InputFileName = Nothing
            End If
            If Not String.IsNullOrEmpty(t.Url) Then
                Dim d As DownloadParameters = t.DownloadParameters
                d.Url = New Uri(t.Url)
                d.PostData = t.PostData
                d.ReturnResult = DownloadResult.Data
                WebDataClient.GetWebData(d, t.ParserParameters)
                ' Any status other than 200 becomes the process exit code, for example 404, and
                ' the status line is printed.
                If d.StatusCode <> 200 Then
                    Environment.ExitCode = d.StatusCode
                    Console.WriteLine("{0} {1}", d.StatusCode, d.Message)
                    Return False
                End If
                t.Data = d.Data
                t.Contents = d.Content
            Else
                t.Contents = t.GetContents()
                InputConverter.GetTextData(t.Contents, t.ParserParameters, t.Data)
            End If
            ' The header check and alias renaming below need a parsed array, so no data ends the
            ' task.
            If t.Data Is Nothing Then Return False
            If Not t.OutputParameters.CheckRequiredColumns(t.Data) Then Return False
            ReplaceDataHeaders(t)
            Return True
        End Function

        ''' <summary>
        ''' Renames header cells in the first column of each row of t.Data by the select parser's
        ''' alias map. Only header names found in the map change; others stay as they are.
        ''' </summary>
        Friend Shared Sub ReplaceDataHeaders(t As CmdTask)
            If t.SelectParser Is Nothing OrElse t.SelectParser.Aliases.Count = 0 Then Exit Sub
            Dim nameAliases As IDictionary(Of String, String) = t.SelectParser.GetNameAliases()
            Dim replacement As String = Nothing
            ' t.Data holds one field per row of the first dimension, and index 0 of the second
            ' dimension holds the header name.
            For i As Integer = 0 To t.Data.GetLength(0) - 1
                Dim value As String = CStr(t.Data(i, 0))
                If Not String.IsNullOrEmpty(value) AndAlso nameAliases.TryGetValue(value, replacement) Then t.Data(i, 0) = replacement
            Next
        End Sub

        ''' <summary>
        ''' Wraps t.Data in CsvData and applies the format file. A mismatch throws with the row
        ''' count, file and field count instead of returning False.
        ''' </summary>
        Private Shared Function GetCsvData(t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            t.CsvData = New CsvData(t.Data)
            If Not t.CsvData.ApplyFormatFile(p.FormatFile, t.InputEncoding) Then
                Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.BadFormatFile, "CSV", t.CsvData.Data.GetLength(0), p.FormatFile, t.CsvData.FieldNames.Count))
            End If
            Return True
        End Function

        ''' <summary>
        ''' The order matters: data must be loaded before CsvData can map columns, and command
        ''' values must be set before the builder captures them.
        ''' </summary>
        Private Shared Function MakeForArray(t As CmdTask) As Boolean
            If Not GetData(t) Then Return False
            If Not GetCsvData(t) Then Return False
            If Not UpdateTaskCommandValues(t) Then Return False
            If t.CommandLineParameters.Commands = MakeOperations.Knex Then
                MakeKnex(t.CsvData.Data, t)
            Else
                ' The Finally disposes the builder on every exit from the block, including the
                ' early returns.
                Try
                    If Not GetBuilder(t, t.CsvData.FieldColumns) Then Return False
                    ' InverseArray is needed because the array keeps fields in the first dimension
                    ' and records in the second.
                    t.QueryBuilder.InverseArray = True
                    If Not ConfigureBuilder(t) Then
                        Return False
                    End If
                    If Not GenerateCode(t) Then Return False
                    If Not FinishMake(t) Then Return False
                Finally
                    t.QueryBuilder?.Dispose()
                End Try
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fills t.CommandValues from literal select columns, then from the Set and Add options,
        ''' and then swaps FileText markers for the input contents. It always returns True.
        ''' </summary>
        Private Shared Function UpdateTaskCommandValues(t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            If t.SelectParser IsNot Nothing Then
                Dim parser As SelectParser = t.SelectParser
                ' A quoted literal column gives a value. Column "'EUR'" with alias Currency sets
                ' Currency to EUR, unless Currency already has a value.
                For i As Integer = 0 To parser.Aliases.Count - 1
                    Dim column As String = parser.Columns(i)
                    If Not String.IsNullOrEmpty(column) AndAlso column.EndsWith("'", StringComparison.Ordinal) AndAlso column.StartsWith("'", StringComparison.Ordinal) AndAlso
                            Not String.IsNullOrEmpty(parser.Aliases(i)) AndAlso Not t.CommandValues.ContainsKey(parser.Aliases(i)) Then
                        t.CommandValues(parser.Aliases(i)) = column.Substring(1, column.Length - 2)
                    End If
                Next
            End If
            ' Set is applied with the flag True and Add with False. Both are first expanded with
            ' the current values and passed through SaveFileText.
            Dim cmdText As String = SaveFileText(TextParser.BuildQuery(p.[Set], t.CommandValues, True))
            CommandLineFunctions.AddCommandValues(t.CommandValues, cmdText, t.InputFileName, t.InputEncoding, True)
            cmdText = SaveFileText(TextParser.BuildQuery(p.Add, t.CommandValues, True))
            CommandLineFunctions.AddCommandValues(t.CommandValues, cmdText, t.InputFileName, t.InputEncoding, False)
            Dim contents As New Dictionary(Of String, Object)
            ' Matches are collected first and written afterward because a Dictionary cannot change
            ' while it is being enumerated.
            For Each var As KeyValuePair(Of String, Object) In t.CommandValues
                If TypeOf var.Value Is String AndAlso
                        String.Equals(CStr(var.Value), "FileText##", StringComparison.OrdinalIgnoreCase) Then
                    contents(var.Key) = t.Contents
                End If
            Next

            For Each p2 As KeyValuePair(Of String, Object) In contents
                t.CommandValues(p2.Key) = p2.Value
            Next
            Return True
        End Function

        ''' <summary>
        ''' Rewrites the first "FileText()" as "FileText##". The "##" goes in after the eight
        ''' letters, giving "FileText##()", and then the two characters "()" at offset 10 are
        ''' removed.
        ''' </summary>
        Private Shared Function SaveFileText(s As String) As String
            If String.IsNullOrEmpty(s) Then Return s
            Dim index As Integer = s.IndexOf("FileText()", StringComparison.OrdinalIgnoreCase)
            If index < 0 Then Return s
            Return s.Insert(index + 8, "##").Remove(index + 10, 2)
        End Function

        Private Shared Function GenerateCode(t As CmdTask) As Boolean
            ' A warning is printed when the output limit differs from the requested limit.
            If t.CommandLineParameters.Limit <> t.CommandLineParameters.OutputParameters.Limit Then Console.WriteLine(My.Resources.Resources.UnregisteredEditionSqlWarning)
            GenerateCode(t.QueryBuilder, t.CommandLineParameters.Commands, t.CsvData.Data, t.CommandLineParameters.OutputParameters.Limit, t.CommandLineParameters.Provider.Server)
            Return True
        End Function

        ''' <summary>
        ''' Feeds records to the builder and adds the closing directives. Column 0 of data is the
        ''' header, so records start at 1.
        ''' </summary>
        Friend Shared Sub GenerateCode(queryBuilder As IDbQueryBuilderTable, operation As MakeOperations, data As Object(,), limit As Integer, server As DbServer)
            Dim x As Integer = data.GetLength(1)
            ' x counts the header column too. With 10 columns and limit 5, x becomes 6, so records
            ' 1 to 5 are built.
            If limit > 0 AndAlso x > limit Then
                x = limit + 1
            End If
            Select Case operation
                Case MakeOperations.Update
                    For i As Integer = 1 To x - 1
                        queryBuilder.UpdateQuery(data, i, i)
                    Next
                Case MakeOperations.Delete
                    For i As Integer = 1 To x - 1
                        queryBuilder.DeleteQuery(data, i, i)
                    Next
                ' Insert, Merge and any other operation all use InsertQuery; the merge form comes
                ' from the flag given when the builder was created.
                Case Else
                    For i As Integer = 1 To x - 1
                        queryBuilder.InsertQuery(data, i, i)
                    Next
            End Select
            Select Case operation
                Case MakeOperations.Insert, MakeOperations.Update, MakeOperations.Delete
                    ' Directives are added only when at least one statement was built. The
                    ' identity-insert block is closed first for builders derived from
                    ' DbQueryBuilderTableBase.
                    If queryBuilder.TotalCount > 0 Then
                        Dim dbbuilder = TryCast(queryBuilder, DbQueryBuilderTableBase)
                        dbbuilder?.CloseIdentityInsert()
                        ' "total" in the server format becomes placeholder {1}, so it prints the
                        ' lowercase operation name, for example "update", while {0} gets the
                        ' statement count.
                        If Not String.IsNullOrEmpty(server.PrintTotalFormat) Then queryBuilder.AppendDirective(String.Format(CultureInfo.InvariantCulture, server.PrintTotalFormat.Replace("total", "{1}"), queryBuilder.TotalCount, operation.ToString.ToLowerInvariant))
                    End If
                Case MakeOperations.Merge
            End Select
            queryBuilder.Close()
        End Sub

        ''' <summary>
        ''' Runs a query or object name on a named connection and streams the rows into commands.
        ''' Exit code 3 means the edition does not allow the connection, and exit code 4 means the
        ''' query failed.
        ''' </summary>
        Private Shared Function MakeForReader(t As CmdTask, connectionName As String, query As String) As Boolean
            If String.IsNullOrEmpty(connectionName) Then Throw New ArgumentNullException(NameOf(connectionName))
            If String.IsNullOrEmpty(query) Then Throw New ArgumentNullException(NameOf(query))
            Dim provider As DbProvider = Nothing
            Dim connectionString As String = Nothing
            SqlExec.ParseConnectionString(connectionName, provider, connectionString, True)
            ' A connection other than the main one needs the enterprise code, except for two fixed
            ' servers that are let through.
            If t.CommandLineParameters.ConnectionName <> connectionName AndAlso
                    Configuration.RegisteredProduct <> Configuration.EnterpriseCode AndAlso
                    Not String.Equals(DbConnectionStrings.Server(connectionString), "demo-db1.example", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not String.Equals(DbConnectionStrings.Server(connectionString), "demo-db2.example", StringComparison.OrdinalIgnoreCase) Then
                Console.WriteLine(My.Resources.Resources.EnterpriseEditionRequired)
                Environment.ExitCode = 3
                Return False
            End If
            ' Text with no space, parenthesis or brace is taken as an object name; anything else
            ' is SQL code whose placeholders are filled from the command values.
            If query.IndexOfAny({" "c, "("c, "{"c}) < 0 Then
                If provider.ServerType = DbServerType.CSV Then
                    query = "SELECT * FROM " & provider.Server.GetCanonicObject(query)
                Else
                    Dim schema As String = Nothing
                    Dim name As String = Nothing
                    NameParser.ParseQueryObject(query, schema, name)
                    ' When the source object is the target already loaded and there are no key
                    ' overrides, the cached metadata is reused instead of a second catalog query.
                    If t.CommandLineParameters.ConnectionName = connectionName AndAlso
                        t.CommandLineParameters.KeyFields Is Nothing AndAlso
                        String.Equals(CmdTask.ObjectInfo?.ObjectSchema, schema, StringComparison.OrdinalIgnoreCase) AndAlso
                            String.Equals(CmdTask.ObjectInfo?.ObjectName, name, StringComparison.OrdinalIgnoreCase) Then
                        query = SqlExec.BuildCommandText(provider, CmdTask.ObjectInfo, CmdTask.Fields, CmdTask.Parameters, t.CommandValues)
                    Else
                        Dim fieldContainer As New List(Of DbFieldInfo)
                        query = SqlExec.BuildCommandText(provider, connectionString, schema, name, t.CommandValues, fieldContainer)
                    End If
                End If
            Else
                query = DbQueryBuilderCommandSqlCode.ExpandDbCodeQuery(provider.Server, query, t.CommandValues)
            End If

            t.InputProvider = provider
            ' The task is boxed as Object so it can go through the generic ByRef context of the
            ' reader callback.
            Dim context As Object = t
            If Not DbSqlConnect.ExecuteReader(Of Object)(provider, connectionString, query, AddressOf ConvertDataReaderToCommands(Of Object), context) Then
                Console.WriteLine(My.Resources.Resources.ExecutionError, DbLastExecuteStatus.LastMessage)
                Environment.ExitCode = 4
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds commands for each result set of the reader. Every set gets its own column map,
        ''' builder and FinishMake call. Knex output consumes the whole reader at once instead.
        ''' </summary>
        Private Shared Sub ConvertDataReaderToCommands(Of T1) _
            (reader As Common.DbDataReader, ByRef context As T1)
            If reader Is Nothing Then Exit Sub
            Dim t As CmdTask = CType(CType(context, Object), CmdTask)
            Dim operation As MakeOperations = t.CommandLineParameters.Commands
            If operation = MakeOperations.Knex Then
                MakeKnex(reader, t)
                Exit Sub
            End If
            Dim limit As Integer = t.CommandLineParameters.OutputParameters.Limit
            Do
                ' The wrapper reads values using the source provider type that MakeForReader set
                ' on t.InputProvider.
                Dim wrapper As New DbDataReaderWrapper(reader, t.InputProvider.ProviderType)
                'This is name-index mapping of the source fields
                Dim fieldColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.FieldCount - 1
                    fieldColumns(reader.GetName(i)) = i
                Next
                ' Leaving here skips FinishMake and the remaining result sets, and the builder is
                ' not disposed.
                If Not GetBuilder(t, fieldColumns) Then Return
                If Not ConfigureBuilder(t) Then Exit Sub

                Try
                    Dim rowCount As Integer = 0
                    ' One single-row buffer is reused for every record. Because of that, each call
                    ' passes row index 0 along with the running count.
                    Dim data(0, reader.FieldCount - 1) As Object
                    Dim values(reader.FieldCount - 1) As Object
                    While reader.Read()
                        wrapper.GetValues(values)
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' DBNull is turned into Nothing so builders see a missing value as a
                            ' null reference.
                            data(0, i) = If(IsDBNull(values(i)), Nothing, values(i))
                        Next
                        rowCount += 1
                        Select Case operation
                            Case MakeOperations.Update
                                t.QueryBuilder.UpdateQuery(data, 0, rowCount)
                            Case MakeOperations.Delete
                                t.QueryBuilder.DeleteQuery(data, 0, rowCount)
                            Case Else
                                t.QueryBuilder.InsertQuery(data, 0, rowCount)
                        End Select
                        ' The limit counts per result set, so each set can give up to limit
                        ' statements.
                        If limit > 0 AndAlso rowCount >= limit Then Exit While
                    End While
                    t.QueryBuilder.Close()
                    ' A failed finish stops the result set loop; the Finally still disposes the
                    ' builder.
                    If Not FinishMake(t) Then Exit Do
                Finally
                    t.QueryBuilder?.Dispose()
                End Try
            Loop While reader.NextResult
        End Sub

        ''' <summary>
        ''' Changes the quoting formats of the shared server object, which every builder from this
        ''' provider uses. A Nothing option keeps the server default, and an empty string turns
        ''' quoting off.
        ''' </summary>
        Private Shared Sub SetSqlQuotes(p As CommandLineParameters)
            Dim server As DbServer = p.Connection.Provider.Server
            If p.ObjectNameQuote IsNot Nothing Then
                Select Case p.ObjectNameQuote
                    Case ""
                        server.ObjectNameFormat = "{0}"
                    ' Either bracket means square brackets. Any other text wraps both sides, so
                    ' "'" gives '{0}'.
                    Case "[", "]"
                        server.ObjectNameFormat = "[{0}]"
                    Case """"
                        server.ObjectNameFormat = """{0}"""
                    Case "`"
                        server.ObjectNameFormat = "`{0}`"
                    Case Else
                        server.ObjectNameFormat = p.ObjectNameQuote & "{0}" & p.ObjectNameQuote
                End Select
            End If
            If p.ColumnNameQuote IsNot Nothing Then
                Select Case p.ColumnNameQuote
                    Case ""
                        server.ColumnNameFormat = "{0}"
                    Case "[", "]"
                        server.ColumnNameFormat = "[{0}]"
                    Case """"
                        server.ColumnNameFormat = """{0}"""
                    Case "`"
                        server.ColumnNameFormat = "`{0}`"
                    Case Else
                        server.ColumnNameFormat = p.ColumnNameQuote & "{0}" & p.ColumnNameQuote
                End Select
            End If
            ' Clearing the format means GenerateCode adds no totals directive.
            If Not p.PrintTotals Then server.PrintTotalFormat = Nothing
        End Sub

        ''' <summary>
        ''' Quoting is applied before the builder is created. The builder is given the shared target
        ''' metadata, the source column map and the merge flag, and a null result counts as failure.
        ''' </summary>
        Private Shared Function GetBuilder(t As CmdTask, fieldColumns As IDictionary(Of String, Integer)) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            SetSqlQuotes(p)
            t.QueryBuilder = DbQueryBuilder.GetQueryBuilder(
                p.Connection.Provider, CmdTask.ObjectInfo, CmdTask.Fields, CmdTask.Parameters, t.CommandValues, fieldColumns,
                p.Commands = MakeOperations.Merge, True, p.InsertIdentity, p.InsertNulls, p.GroupSize, Nothing)
            Return t.QueryBuilder IsNot Nothing
        End Function

        ''' <summary>
        ''' Import mode makes the builder collect commands for execution; otherwise the builder
        ''' writes to the output file. An existing file is deleted first unless append is set.
        ''' </summary>
        Friend Shared Function ConfigureBuilder(t As CmdTask) As Boolean
            Dim builder As IDbQueryBuilderTable = t.QueryBuilder
            If builder Is Nothing Then Return False
            Dim getCommands As Boolean = t.CommandLineParameters.Mode = CommandLineParameters.Modes.Import
            If getCommands Then builder.BuildCommands = True
            If Not String.IsNullOrEmpty(t.OutputFileName) Then
                If Not (t.OutputParameters.Append) AndAlso
                        File.Exists(t.OutputFileName) Then
                    File.Delete(t.OutputFileName)
                End If
                If Not getCommands Then
                    builder.FileName = t.OutputFileName
                    ' When no output encoding is given, the console's output encoding is used.
                    builder.Encoding = If(t.OutputEncoding, Console.OutputEncoding)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Import mode runs the collected commands on the target connection, printing server
        ''' messages unless warnings are off, and sets exit code 4 on failure.
        ''' </summary>
        Friend Shared Function FinishMake(t As CmdTask) As Boolean
            Dim p As CommandLineParameters = t.CommandLineParameters
            If p.Mode = CommandLineParameters.Modes.Import Then
                Dim action As EventHandler(Of DbInfoMessageEventArgs) = Nothing
                If Not t.CommandLineParameters.NoWarnings Then action = AddressOf DbSqlConnect.WriteMessageToConsole
                DbSqlConnect.ExecuteCommands(p.Connection.Provider, p.Connection.ConnectionString, t.QueryBuilder.Commands, action, Nothing)
                If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.Ok Then
                    Environment.ExitCode = 4
                    Return False
                End If
            ElseIf Not String.IsNullOrEmpty(t.OutputFileName) Then
                ' When there is an output file, the builder's file name is cleared and no text is
                ' written here.
                t.QueryBuilder.FileName = Nothing
            Else
                ' With no output file, the generated query text is passed to
                ' CommandLine.WriteAllText together with the empty file name.
                CommandLine.WriteAllText(t.OutputFileName, t.QueryBuilder.Query(), t.OutputEncoding)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Writes a formatted SELECT listing the columns of one object. The name is read from the
        ''' console when none is given, and exit code 2 means a blank name was entered.
        ''' </summary>
        Friend Shared Sub MakeTableSelect(queryObject As String, output As String, p As CommandLineParameters)
            If String.IsNullOrEmpty(queryObject) Then
                queryObject = Console.ReadLine()
                If String.IsNullOrWhiteSpace(queryObject) Then
                    Environment.ExitCode = 2
                    Exit Sub
                End If
            End If
            queryObject = queryObject.Trim
            SqlExec.ParseConnectionString(p.ConnectionName, p.Provider, p.ConnectionString, True)
            p.Connection = New DbObjectConnection(p.Provider.ProviderName, p.ConnectionString)
            Dim info As New DbObjectInfo
            Dim fields As New List(Of DbFieldInfo)
            Dim parameters As New List(Of DbParameterInfo)
            Dim schema As String = Nothing
            Dim name As String = Nothing
            NameParser.ParseQueryObject(queryObject, schema, name)
            If Not DatabaseLoader.LoadObject(p.Connection, schema, name, info, fields, parameters) Then Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            ' Zero loaded fields means no usable table, even when the load itself succeeded.
            If fields.Count = 0 Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.TableNotFound, queryObject))
            Dim selector As String = DbQueryBuilderCommandSelect.SelectQuery(p.Provider, info.ObjectSchema, info.ObjectName, fields, Nothing, "*", False, -1)
            ' The SELECT text is formatted and trimmed, then ends with exactly one newline.
            selector = SqlParser.FormatCommandText(selector).Trim & Environment.NewLine
            CommandLine.WriteAllText(output, selector, p.OutputEncoding)
        End Sub

        ''' <summary>
        '''  Converts IDataReader (result of the SQL-command) to the Knex insert statements
        ''' </summary>
        ''' <param name="reader">IDataReader</param>
        ''' <param name="t">command-line arguments ("--make" value)</param>
        Friend Shared Sub MakeKnex(reader As Common.DbDataReader, t As CmdTask)
            ' The whole reader is loaded into the container's array, so memory grows with the
            ' result size.
            Dim container As New DataContainer With {
                .DataReaderFunctions = New DbDataReaderAdaptiveFunctions,
                .Provider = t.CommandLineParameters.Connection.Provider
            }
            DbDataReaderToArray.ReadToArray(reader, container)
            MakeKnex(container.Arr, t)
        End Sub

        ''' <summary>
        ''' Maps each header name in the first column to its row of the array, then writes Knex text
        ''' for the shared target. A null header ends the call quietly without output.
        ''' </summary>
        Friend Shared Sub MakeKnex(arr As Object(,), t As CmdTask)
            Dim columns As New Dictionary(Of String, Integer)
            For j As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim value As String = CStr(arr(j, arr.GetLowerBound(1)))
                If value Is Nothing Then Exit Sub
                ' With duplicate header names, the later row replaces the earlier one in the map.
                columns(value) = j
            Next
            Dim p As CommandLineParameters = t.CommandLineParameters
            dbKnex.WriteKnexText(p.Connection.Provider.Server, CmdTask.ObjectInfo, CmdTask.Fields, arr, True, Nothing, True, columns, p.InsertIdentity, p.Truncate, t.OutputFileName)
        End Sub
    End Class
End Namespace
