' Runs SQL text, parsed scripts and caller-supplied command callbacks against a provider
' connection, and reports the outcome through the shared DbLastExecuteStatus fields instead of a
' return value from the core routine. The public and friend entry points all funnel into
' DbExecute. DbExecute creates and opens the connection through DbConnectionManager, splits query
' text into per-server commands with PrepareCommands, and decides whether to wrap them in a
' transaction. It then hands off to the private ExecuteCommand, which begins the transaction,
' applies the session preamble and runs either ExecuteCommands or the processor. Status fields,
' timeouts, the trace stopwatch and the connection-string caches are all Shared, so every call,
' concurrent or not, reads and writes the same state.
Imports System.Data.Common
Imports Galtario.Data.DbCore.ScriptParsers
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices

Namespace Data.DbCore
    Friend NotInheritable Class DbSqlConnect
        ''' <summary>
        ''' The private constructor prevents instances; all properties and methods of the class are
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' When enabled, each executed command text is written to Trace and the shared stopwatch is
        ''' restarted around connection creation, opening and execution.
        ''' </summary>
        Friend Shared Property TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL commands")
        ''' <summary>
        ''' One stopwatch is shared by every call path; the Trace helpers at the end of the class
        ''' restart it, read it and stop it.
        ''' </summary>
        Private Shared ReadOnly TraceStopWatch As New Stopwatch

        Private Shared _ExecutablePath As String
        ''' <summary>
        ''' The setter also pushes the value into DbSqlException, so exception processing sees the
        ''' same path; assigning _ExecutablePath directly would skip that copy.
        ''' </summary>
        Public Shared Property ExecutablePath As String
            Get
                Return _ExecutablePath
            End Get
            Set(value As String)
                _ExecutablePath = value
                DbSqlException.ExecutablePath = value
            End Set
        End Property

        ''' <summary>
        ''' Holds no local state; reads and writes go straight to DbConnectionManager.
        ''' </summary>
        Friend Shared Property KeepConnectionOpened As Boolean
            Get
                Return DbConnectionManager.KeepConnectionOpened
            End Get
            Set(value As Boolean)
                DbConnectionManager.KeepConnectionOpened = value
            End Set
        End Property
        Shared Property ConnectionTimeout As Integer = -1
        ''' <summary>
        ''' A value of -1 leaves the provider's own command timeout untouched; any other value is
        ''' applied only when the server reports IsCommandTimeoutSupported.
        ''' </summary>
        Shared Property CommandTimeout As Integer = -1
        ''' <summary>
        ''' Default used whenever a caller passes Nothing for inTransaction, both in DbExecute and
        ''' in ExecuteInTransaction.
        ''' </summary>
        Shared Property UseTransaction As Boolean = True

        ''' <summary>
        ''' The processor receives a command that is already bound to an open connection and, when
        ''' one was started, a transaction; the handler argument is Nothing when the caller gave no
        ''' infoMessageHandler.
        ''' </summary>
        Friend Delegate Sub DbCommandProcessor(Of T)(command As DbCommand, ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)
        ''' <summary>
        ''' Called once per reader-producing command, with the same context passed by reference, so
        ''' state can accumulate across the commands of a script.
        ''' </summary>
        Friend Delegate Sub DbDataReaderProcessor(Of T)(dataReader As DbDataReader, ByRef context As T)

        Friend Shared Function ExecuteReader(Of T)(provider As DbProvider, connectionString As String, query As String, processor As DbDataReaderProcessor(Of T), ByRef context As T) As Boolean
            ' No message handler is passed, and inTransaction Nothing falls back to
            ' UseTransaction.
            Return ExecuteReader(provider, connectionString, query, processor, context, Nothing, Nothing)
        End Function

        Friend Shared Function ExecuteReader(Of T)(provider As DbProvider, connectionString As String, query As String, processor As DbDataReaderProcessor(Of T), ByRef context As T, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), inTransaction As Boolean?) As Boolean
            Dim failIfZeroAffected = False
            Dim executeNoQuery = True
            DbExecute(provider, connectionString, query, Nothing, processor, context, infoMessageHandler, failIfZeroAffected, executeNoQuery, inTransaction)
            ' Success is read from the shared last status. An empty query also counts as success,
            ' because DbExecute sets Ok with the message "Empty Query".
            Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        End Function

        Public Shared Function ExecuteNonQuery(provider As DbProvider, connectionString As String, query As String) As Boolean
            Return ExecuteNonQuery(provider, connectionString, query, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' With no reader processor, any command that is not flagged non-query is still run through
        ''' ExecuteReader in ExecuteCommands, and its single-column string results are checked for
        ''' fail and skip markers.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(provider As DbProvider, connectionString As String, query As String, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), inTransaction As Boolean?) As Boolean
            Dim failIfZeroAffected = False
            Dim executeNoQuery = True
            Dim dr As Object = Nothing
            DbExecute(provider, connectionString, query, Nothing, Nothing, dr, infoMessageHandler, failIfZeroAffected, executeNoQuery, inTransaction)
            Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        End Function

        ''' <summary>
        ''' Returns False without touching the last status when there is no processor. The query is
        ''' passed as Nothing, so DbExecute skips script parsing and the transaction heuristics,
        ''' keeping inTransaction as given or as UseTransaction.
        ''' </summary>
        Friend Shared Function ExecuteCommand(Of T)(provider As DbProvider, connectionString As String, processor As DbCommandProcessor(Of T), ByRef context As T, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), inTransaction As Boolean?) As Boolean
            If processor Is Nothing Then
                Return False
            End If

            Dim failIfZeroAffected = False
            Dim executeNoQuery = True
            DbExecute(provider, connectionString, Nothing, processor, Nothing, context, infoMessageHandler, failIfZeroAffected, executeNoQuery, inTransaction)
            Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        End Function

        ''' <summary>
        ''' Works on a command whose connection is already open. It begins a ReadCommitted
        ''' transaction only if the command has none and inTransaction (or UseTransaction when
        ''' Nothing) is True.
        ''' </summary>
        Friend Shared Sub ExecuteInTransaction(command As DbCommand, inTransaction? As Boolean, func As Func(Of Boolean))
            Dim trans As DbTransaction = Nothing
            Try
                If command.Transaction Is Nothing AndAlso If(inTransaction, UseTransaction) Then
                    trans = command.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                    command.Transaction = trans
                End If
                ' A False result rolls back whatever transaction is on the command, including one
                ' the caller attached. Clearing trans keeps the Finally block from disposing it a
                ' second time.
                If Not func.Invoke Then
                    If command.Transaction IsNot Nothing Then
                        command.Transaction.Rollback()
                        command.Transaction.Dispose()
                        command.Transaction = Nothing
                        trans = Nothing
                    End If
                    Return
                End If
                ' Only a transaction started here is committed; a caller's transaction is left for
                ' its owner.
                If trans IsNot Nothing Then trans.Commit()
            Catch ex As Exception
                ' On an exception, only the transaction begun here is rolled back before
                ' rethrowing; the Finally block then disposes it and detaches it from the command.
                If trans IsNot Nothing Then trans.Rollback()
                Throw
            Finally
                If trans IsNot Nothing Then
                    trans.Dispose()
                    command.Transaction = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Every inner string is sent as its own statement on one connection, in list order. An
        ''' exception stops the remaining statements and propagates to DbExecute, which records the
        ''' status after ExecuteCommand rolls back any transaction.
        ''' </summary>
        Friend Shared Function ExecuteCommands(provider As DbProvider, connectionString As String, commands As IList(Of IList(Of String)), infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), inTransaction As Boolean?) As Boolean
            Dim dr As Object = Nothing
            Dim serverPrintCommand As String = provider.Server.ScriptPrintCommand
            Dim processor As DbCommandProcessor(Of Object) = Sub(command, ByRef context, myInfoMessageHandler)
                                                                 For Each commandList As IList(Of String) In commands
                                                                     For Each commandText As String In commandList
                                                                         If String.IsNullOrEmpty(commandText) Then Continue For
                                                                         If commandText.StartsWith(serverPrintCommand, StringComparison.Ordinal) Then
                                                                             ' The message starts one character past the print
                                                                             ' prefix, skipping a single separator. Text exactly
                                                                             ' equal to the prefix yields an empty message, and
                                                                             ' the line is never sent to the server.
                                                                             Dim message = If(commandText.Length > serverPrintCommand.Length, commandText.Substring(serverPrintCommand.Length + 1), String.Empty)
                                                                             If myInfoMessageHandler IsNot Nothing Then myInfoMessageHandler.InternalInfoMessageHandler(message)
                                                                             Continue For
                                                                         End If
                                                                         If TraceSQL.Enabled Then
                                                                             Trace.WriteLine(commandText)
                                                                         End If
                                                                         command.CommandText = commandText
                                                                         command.ExecuteNonQuery()
                                                                     Next
                                                                 Next
                                                             End Sub
            Return ExecuteCommand(provider, connectionString, processor, dr, infoMessageHandler, inTransaction)
        End Function

        ''' <summary>
        ''' The file is opened only inside the processor, after the connection is open, so a missing
        ''' file surfaces as an execution exception through DbExecute's status handling. Each
        ''' non-empty line from LineStreamReader is one statement.
        ''' </summary>
        Friend Shared Function ExecuteFromFile(provider As DbProvider, connectionString As String, fileName As String, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), inTransaction As Boolean?) As Boolean
            Dim dr As Object = Nothing
            Dim serverPrintCommand As String = provider.Server.ScriptPrintCommand
            Dim processor As DbCommandProcessor(Of Object) = Sub(command, ByRef context, myInfoMessageHandler)
                                                                 Using sr = New StreamReader(fileName)
                                                                     Dim lineReader = New LineStreamReader(sr)
                                                                     While lineReader.MoveNext()
                                                                         Dim commandText = lineReader.ReadLine()
                                                                         If String.IsNullOrEmpty(commandText) Then Continue While
                                                                         If commandText.StartsWith(serverPrintCommand, StringComparison.Ordinal) Then
                                                                             ' Unlike ExecuteCommands, the whole line, prefix
                                                                             ' included, is forwarded to the handler.
                                                                             If myInfoMessageHandler IsNot Nothing Then myInfoMessageHandler.InternalInfoMessageHandler(commandText)
                                                                             Continue While
                                                                         End If
                                                                         ' Only a line exactly equal to "GO" (case-sensitive)
                                                                         ' is skipped as a batch separator.
                                                                         If commandText.Equals("GO", StringComparison.Ordinal) Then Continue While
                                                                         If TraceSQL.Enabled Then
                                                                             Trace.WriteLine(commandText)
                                                                         End If
                                                                         command.CommandText = commandText
                                                                         command.ExecuteNonQuery()
                                                                     End While
                                                                 End Using
                                                             End Sub
            Return ExecuteCommand(provider, connectionString, processor, dr, infoMessageHandler, inTransaction)
        End Function

        ''' <summary>
        ''' Matches the EventHandler(Of DbInfoMessageEventArgs) shape, so it can be passed as
        ''' infoMessageHandler to echo server messages to the console.
        ''' </summary>
        Friend Shared Sub WriteMessageToConsole(sender As Object, e As DbInfoMessageEventArgs)
            Console.WriteLine(e.Message)
        End Sub

        ''' <summary>
        ''' encrypt and trustServerCertificate flow by reference down to
        ''' DbConnectionManager.OpenConnection, which can change them for the caller. inTransaction
        ''' is Nothing, so UseTransaction applies.
        ''' </summary>
        Friend Shared Function TestConnection(provider As DbProvider, connectionString As String, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean, force As Boolean, newConnectionTimeout As Integer, query As String) As DbExecuteStatus
            ' Without force, a string equal to the last one DbExecute accepted returns the cached
            ' status without connecting at all.
            If connectionString = _LastConnectionString And Not force Then Return DbLastExecuteStatus.LastStatus
            Dim backupConnectionTimeout = ConnectionTimeout
            ' The override is temporary; Finally restores the previous ConnectionTimeout even when
            ' DbExecute throws.
            If newConnectionTimeout <> -1 Then ConnectionTimeout = newConnectionTimeout
            Try
                Dim dr As Object = Nothing
                DbExecute(provider, connectionString, query, Nothing, Nothing, dr, Nothing, encrypt, trustServerCertificate, Nothing)
            Finally
                ConnectionTimeout = backupConnectionTimeout
            End Try
            Return DbLastExecuteStatus.LastStatus
        End Function

        ''' <summary>
        ''' Connection strings for which BeginTransaction(ReadCommitted) threw; later calls with
        ''' them go straight to the default BeginTransaction. Nothing in this class removes entries.
        ''' </summary>
        Private Shared ReadOnly ConnectionStringsWithoutReadCommitted As New HashSet(Of String)
        ''' <summary>
        ''' Set by DbExecute after the empty-input checks but before connecting, so it is updated
        ''' even when the connection then fails.
        ''' </summary>
        Private Shared _LastConnectionString As String

        Friend Shared Sub DbExecute(Of T)(provider As DbProvider,
                                                     connectionString As String,
                                                     query As String,
                                                     commandProcessor As DbCommandProcessor(Of T),
                                                     dataReaderProcessor As DbDataReaderProcessor(Of T),
                                                     ByRef context As T,
                                                     infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                                     ByRef encrypt As Boolean,
                                                     ByRef trustServerCertificate As Boolean,
                                                     inTransaction As Boolean?)

            ' Returns before _LastConnectionString is changed, so TestConnection's cache is not
            ' affected by an empty string.
            If String.IsNullOrEmpty(connectionString) Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.EmptyConnectionString
                DbLastExecuteStatus.LastMessage = "Empty Connection String"
                Return
            End If
            ' Nothing to run counts as success; no connection is created.
            If String.IsNullOrEmpty(query) AndAlso commandProcessor Is Nothing Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
                DbLastExecuteStatus.LastMessage = "Empty Query"
                Return
            End If

            ' Resets the status before the attempt so an earlier call's error cannot leak into
            ' this call's result.
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
            DbLastExecuteStatus.LastMessage = "OK"

            _LastConnectionString = connectionString
            Dim repeatExecution = True
            ' This flag allows exactly one rerun for the DbServerType.Snowflake server type when
            ' the vendor-code message checked in the Catch below appears.
            Dim checkUseReadUncommitted = provider.ServerType = DbServerType.Snowflake
            Dim checkUseSetIsolation = False

            ' Normally runs once, since every path inside ends in Return. Only the two vendor-code
            ' branches use Continue While, and each clears its flag first, so each can trigger at
            ' most one full rerun with a new connection and a freshly parsed script.
            While repeatExecution
                Try

                    Dim connection As DbConnection = Nothing
                    Try
                        Dim myInfoMessageHandler As DbInfoMessageHandler = Nothing

                        'create connection
                        Dim isQuietMode = infoMessageHandler Is Nothing
                        If TraceSQL.Enabled Then
                            TraceStopWatch.Restart()
                        End If

                        Try
                            ' The status fields are handed to the manager so it can record a
                            ' creation failure; a Nothing connection then ends the call with that
                            ' status.
                            connection = DbConnectionManager.CreateDbConnection(provider.ProviderName, connectionString, ConnectionTimeout, isQuietMode, DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                        Finally
                            If TraceSQL.Enabled Then
                                TraceStopWatch.Stop()
                            End If
                        End Try

                        If connection Is Nothing Then
                            Return
                        End If

                        'create and start command
                        If infoMessageHandler IsNot Nothing Then myInfoMessageHandler = DbInfoMessageHandler.AddInfoMessageHandler(connection, infoMessageHandler)

                        ' Resolved once here, so inTransaction.Value further down cannot be empty.
                        If inTransaction Is Nothing Then inTransaction = UseTransaction

                        'if query - is not script, if script - divide to parts
                        Dim commands As IList(Of DbExecuteCommand) = Nothing
                        ' Only text queries are parsed; with a command processor, commands stays
                        ' Nothing and the transaction choice below is skipped.
                        If commandProcessor Is Nothing Then
                            Dim server As DbServer = provider.Server
                            commands = PrepareCommands(server.ServerType, query, server.ScriptBatchTerminator, server.ScriptPrintCommand)
                            ' A script that parses to nothing returns with the Ok status set
                            ' earlier; the outer Finally still closes the connection.
                            If commands Is Nothing OrElse commands.Count = 0 Then
                                Return
                            End If

                            ' An explicit False is kept. The PostgreSQL provider types are always
                            ' transactional. A script whose first command ends in COMMIT, or
                            ' starts with BEGIN or CALL on Snowflake, runs unwrapped, and so does
                            ' a lone SELECT. Example: ["ALTER SESSION ...", "SELECT 1"] gives
                            ' False, while ["ALTER SESSION ...", "SELECT 1", "SELECT 2"] keeps
                            ' True.
                            If inTransaction = False Then
                                'do not change
                            ElseIf provider.ProviderType = DbProviderType.PostgreSqlNet OrElse provider.ProviderType = DbProviderType.PostgreSqlOdbc OrElse provider.ProviderType = DbProviderType.PostgreSqlOdbcDataDirect Then
                                'PostgreSQL supports transaction
                                inTransaction = True
                            ElseIf TransactionDisabled(provider.ServerType, commands(0).CommandText) Then
                                inTransaction = False
                            ElseIf commands.Count = 1 Then
                                If commands(0).CommandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                                    inTransaction = False
                                End If
                            ElseIf commands(0).CommandText.StartsWith("ALTER SESSION", StringComparison.OrdinalIgnoreCase) Then
                                'commands.Count >= 2
                                If TransactionDisabled(provider.ServerType, commands(1).CommandText) Then
                                    inTransaction = False
                                ElseIf commands.Count = 2 Then
                                    If commands(1).CommandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                                        inTransaction = False
                                    End If
                                    'Else do not change
                                End If
                            End If
                        End If

                        If TraceSQL.Enabled Then
                            TraceStopWatch.Restart()
                        End If

                        Try
                            ' An open failure returns with the status written by OpenConnection;
                            ' the Finally blocks still stop the stopwatch and close the
                            ' connection.
                            If Not DbConnectionManager.OpenConnection(provider.ProviderType, connection, encrypt, trustServerCertificate, DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus) Then Return
                        Finally
                            If TraceSQL.Enabled Then
                                TraceStopWatch.Stop()
                            End If
                        End Try

                        Dim command As DbCommand = Nothing
                        Try
                            command = connection.CreateCommand()
                            ' The connection is assigned only if CreateCommand left it unset, so a
                            ' command that is already bound is not reassigned.
                            If command.Connection Is Nothing Then
                                command.Connection = connection
                            End If

                            command.CommandType = CommandType.Text

                            If CommandTimeout <> -1 AndAlso provider.Server.IsCommandTimeoutSupported Then command.CommandTimeout = CommandTimeout

                            ' Any exception from here passes through the Finally below and then
                            ' reaches the outer Catch blocks that set the final status.
                            ExecuteCommand(provider, connectionString, command, commands, commandProcessor, dataReaderProcessor, context, myInfoMessageHandler, inTransaction.Value)
                            Return
                        Catch ex As Exception
                            Throw
                        Finally
                            ' After an access violation both references are dropped, so neither
                            ' Dispose nor CloseConnection is called on the objects involved in it.
                            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.AccessViolationException Then
                                command = Nothing
                                connection = Nothing
                            End If
                            If command IsNot Nothing Then command.Dispose()
                        End Try
                    Finally
                        ' Runs on every exit, including the early Returns after a failed open or
                        ' an empty parse.
                        DbConnectionManager.CloseConnection(connection)
                    End Try
                Catch ex As TargetInvocationException
                    ' Any TargetInvocationException raised inside the attempt is reported as
                    ' UnknownProviderName, and its message is not processed.
                    DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnknownProviderName
                    Return
                Catch ex As Exception
                    If checkUseReadUncommitted AndAlso ex.Message?.IndexOf("VendorCode: 390114") > 0 Then 'Unsupported Command
                        checkUseReadUncommitted = False
                        Continue While
                    End If
                    If checkUseSetIsolation AndAlso ex.Message?.IndexOf("VendorCode: 390111") > 0 Then 'SnowflakeDbException   Message: "Unsupported syntax. Try enabling compat ALLOW_SET_TRANSACTION_ISOLATION_STMT"
                        checkUseSetIsolation = False
                        Continue While
                    End If
                    ' Statuses already set to UnhandledException or AccessViolationException are
                    ' kept; every other exception is converted by ProcessException into the last
                    ' message and status.
                    If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.UnhandledException AndAlso DbLastExecuteStatus.LastStatus <> DbExecuteStatus.AccessViolationException Then
                        DbSqlException.ProcessException(ex, provider.ProviderType, False, DbLastExecuteStatus.LastMessage, DbLastExecuteStatus.LastStatus)
                    End If
                    Return
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Begins the transaction, applies the session preamble, then runs either the parsed
        ''' command list or the processor; as called from DbExecute, exactly one of commands and
        ''' commandProcessor is non-Nothing.
        ''' </summary>
        Private Shared Sub ExecuteCommand(Of T)(provider As DbProvider, connectionString As String, command As DbCommand, commands As IList(Of DbExecuteCommand), commandProcessor As DbCommandProcessor(Of T), dataReaderProcessor As DbDataReaderProcessor(Of T), ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler, inTransaction As Boolean)
            Dim trans As DbTransaction = Nothing
            Try
                ' A ReadCommitted transaction is tried first unless this connection string already
                ' failed with it. If that fails, the default BeginTransaction is tried. If that
                ' also fails, the commands run with no transaction and no error is raised.
                If inTransaction AndAlso provider.Server.IsTransactionSupported Then
                    If Not ConnectionStringsWithoutReadCommitted.Contains(connectionString) Then
                        Try
                            trans = command.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                            'OracleTransaction: Specified IsolationLevel is not supported by Oracle Databases.  Oracle uses Read Committed and Serializable Transaction Isolation Levels.
                        Catch ex As Exception
                            ConnectionStringsWithoutReadCommitted.Add(connectionString)
                            If trans IsNot Nothing Then trans.Dispose()
                            trans = Nothing
                        End Try
                    End If
                    If trans Is Nothing Then
                        Try
                            trans = command.Connection.BeginTransaction()
                        Catch ex As Exception
                            If trans IsNot Nothing Then trans.Dispose()
                            trans = Nothing
                        End Try
                    End If
                    If trans IsNot Nothing Then command.Transaction = trans
                End If

                ' The preamble is skipped only when the first parsed command is itself an ALTER
                ' SESSION; the processor path, where commands is Nothing, always gets it.
                If commands Is Nothing OrElse Not commands(0).IsAlterSession Then
                    Dim sessionPreamble As String = provider.Server.GetSessionPreamble()
                    If Not String.IsNullOrEmpty(sessionPreamble) Then
                        DbConnectHelper.PrepareCommandSession(command, sessionPreamble)
                    End If
                End If
                If commands IsNot Nothing Then ExecuteCommands(provider, connectionString, command, commands, dataReaderProcessor, context, myInfoMessageHandler)
                If commandProcessor IsNot Nothing Then ExecuteCommandProcessor(command, commandProcessor, context, myInfoMessageHandler)

                ' The commit is also reached after ExecuteCommands stops early on a skip or cancel
                ' result, so the statements already run are committed.
                If command.Transaction IsNot Nothing Then
                    command.Transaction.Commit()
                    command.Connection.Close() 'HANA
                End If
            Catch ex As Exception
                If command.Transaction IsNot Nothing Then
                    Try
                        ' Rollback errors are swallowed so the original exception is the one
                        ' rethrown.
                        command.Transaction.Rollback()
                    Catch exr As Exception
                    End Try
                End If
                Throw
            Finally
                ' The null-conditional guards against a command with no transaction;
                ' ExecuteCommands detaches the transaction after an access violation, which skips
                ' both the rollback and this Dispose.
                If command?.Transaction IsNot Nothing Then command.Transaction.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing for an empty query. Oracle scripts are parsed without the batch
        ''' terminator or print command. DBF, FoxPro, Excel, CSV and any unlisted server type use
        ''' the standard parser with a one-element array holding the double-quote character.
        ''' </summary>
        Friend Shared Function PrepareCommands(serverType As DbServerType, query As String, scriptBatchTerminator As String, scriptPrintCommand As String) As IList(Of DbExecuteCommand)
            Dim commands As IList(Of DbExecuteCommand) = Nothing
            If Not String.IsNullOrEmpty(query) Then
                Select Case serverType
                    Case DbServerType.SqlServer
                        commands = DbSqlScriptParser.ParseSqlServerScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.Oracle
                        commands = DbSqlScriptParser.ParseOracleScriptToCommands(query)
                    Case DbServerType.DB2
                        commands = DbSqlScriptParser.ParseDb2ScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.MySQL
                        commands = DbSqlScriptParser.ParseMySqlScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.PostgreSQL
                        commands = DbSqlScriptParser.ParsePostgreSqlScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.NuoDB
                        commands = DbSqlScriptParser.ParseNuoDbScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.SqlServerCE
                        commands = DbSqlScriptParser.ParseSqlServerCeScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.SQLite
                        commands = DbSqlScriptParser.ParseSQLiteScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.Snowflake
                        commands = DbSqlScriptParser.ParseSnowflakeScriptToCommands(query, scriptBatchTerminator, scriptPrintCommand)
                    Case DbServerType.DBF, DbServerType.FoxPro
                        commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
                    Case DbServerType.Excel
                        commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
                    Case DbServerType.CSV
                        commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
                    Case Else
                        commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, scriptBatchTerminator, {""""c}, scriptPrintCommand)
                End Select
            End If
            Return commands
        End Function

        ''' <summary>
        ''' The processor runs inside the trace timing window; the Finally block stops the stopwatch
        ''' even when the processor throws.
        ''' </summary>
        Private Shared Sub ExecuteCommandProcessor(Of T)(command As DbCommand, commandProcessor As DbCommandProcessor(Of T), ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)
            If TraceSQL.Enabled Then
                TraceStopWatch.Restart()
            End If
            Try
                commandProcessor(command, context, myInfoMessageHandler)
            Finally
                TraceTotalExecutionTime()
            End Try
        End Sub

        ''' <summary>
        ''' On .NET Framework this attribute lets the AccessViolationException handler below run
        ''' instead of the process being torn down.
        ''' </summary>
        <HandleProcessCorruptedStateExceptions>
        Private Shared Sub ExecuteCommands(Of T)(provider As DbProvider, connectionString As String, command As DbCommand, commands As IList(Of DbExecuteCommand), processor As DbDataReaderProcessor(Of T), ByRef context As T, myInfoMessageHandler As DbInfoMessageHandler)

            If commands Is Nothing OrElse commands.Count = 0 Then
                Return
            End If

            ' Despite its name, this receives elapsed milliseconds from the stopwatch after each
            ' command when tracing is on.
            Dim totalSeconds As Long = 0

            If TraceSQL.Enabled Then
                TraceStopWatch.Restart()
            End If
            ' backupConnectionString keeps the original string for database lookups, while
            ' currentConnectionString follows the string actually set on the connection after USE
            ' switches.
            Dim backupConnectionString = connectionString
            Dim currentConnectionString = backupConnectionString
            ' Fixed before the loop; it selects the error policy in the Catch below.
            Dim isTransaction = command.Transaction IsNot Nothing

            Try
                For i As Integer = 0 To commands.Count - 1
                    Dim command2 As DbExecuteCommand = commands(i)
                    ' Internal commands are only reported to the handler and never sent to the
                    ' server; they are dropped when there is no handler.
                    If command2.IsInternal Then
                        If myInfoMessageHandler IsNot Nothing Then
                            myInfoMessageHandler.InternalInfoMessageHandler(command2.CommandText)
                        End If
                        Continue For
                    End If
                    If command2.IsUse Then
                        ' Substring(4) removes the four-character "USE " prefix. Example: "USE
                        ' Sales ;" becomes " Sales ;", then "Sales ;" after Trim, then "Sales"
                        ' once the trailing semicolon is cut.
                        Dim useDatabase As String = command2.CommandText.Substring(4).Trim()
                        If String.IsNullOrEmpty(useDatabase) Then Continue For
                        If useDatabase(useDatabase.Length - 1) = ";"c Then
                            useDatabase = useDatabase.Substring(0, useDatabase.Length - 1).TrimEnd()
                        End If
                        ' The SQLCMD placeholder is replaced by the database named in the original
                        ' connection string, and the command text is rewritten to match.
                        If String.Equals(useDatabase, "$(SQLCMDDBNAME)", StringComparison.OrdinalIgnoreCase) Then
                            useDatabase = DbConnectHelper.GetConnectionStringDatabase(backupConnectionString)
                            command2.CommandText = "USE " & useDatabase
                        End If
                        ' For Azure databases the switch is done by changing the connection's
                        ' connection string instead of running USE; the Continue skips both
                        ' execution and trace timing for this command.
                        If DbConnectHelper.IsAzureDatabase(backupConnectionString) Then
                            Dim newConnectionString = DbConnectHelper.ReplaceConnectionStringDatabase(backupConnectionString, useDatabase)
                            If Not String.Equals(currentConnectionString, newConnectionString, StringComparison.OrdinalIgnoreCase) Then
                                currentConnectionString = newConnectionString
                                DbConnectHelper.ChangeConnectionConnectionString(command, newConnectionString)
                            End If
                            Continue For
                        End If
                    End If
                    command.CommandText = command2.CommandText
                    Select Case provider.ServerType
                        Case DbServerType.Oracle
                            DbConnectHelper.PrepareOracleCommand(command)
                    End Select
                    If TraceSQL.Enabled Then
                        Trace.WriteLine(command2.CommandText)
                    End If
                    ' Stays -1 for reader paths; only ExecuteNonQuery replaces it, and it is
                    ' passed to the trace helper.
                    Dim rows As Object = -1
                    Try
                        If command2.IsNonQuery OrElse command2.IsUse Then
                            rows = command.ExecuteNonQuery()
                        ElseIf processor Is Nothing Then
                            Using dr As IDataReader = command.ExecuteReader()
                            If dr IsNot Nothing Then
                                Do
                                    While dr.Read()
                                        ' A row with more or fewer than one column, or a null
                                        ' first column, ends reading of that result set, and the
                                        ' loop moves on to the next one.
                                        If dr.FieldCount <> 1 OrElse dr.IsDBNull(0) Then Exit While
                                        Dim value = TryCast(dr.GetValue(0), String)
                                        If DbConnectHelper.IsFailResult(value) Then
                                            Throw New ExternalException(value)
                                        End If
                                        If DbConnectHelper.IsSkipResult(value) Then Return
                                    End While
                                Loop While dr.NextResult()
                                If Not dr.IsClosed Then dr.Close()
                            End If
                            End Using
                        Else
                            Dim currentCommand As String = Nothing
                            Using dr = command.ExecuteReader()
                                ' When IsReadRefcursor returns True, the processor is not given
                                ' this reader; if it also supplied follow-up text in
                                ' currentCommand, the command is re-run with that text and the
                                ' processor gets the new reader.
                                If dr IsNot Nothing AndAlso Not DbConnectHelper.IsReadRefcursor(dr, currentCommand) Then processor(dr, context)
                            End Using
                            If currentCommand IsNot Nothing Then
                                command.CommandText = currentCommand
                                Using dr = command.ExecuteReader()
                                    processor(dr, context)
                                End Using
                            End If
                        End If
                    Catch ex As AccessViolationException
                        ' Recording this status makes DbExecute drop its command and connection
                        ' references and keep this status. Detaching the transaction stops
                        ' ExecuteCommand from rolling it back.
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.AccessViolationException
                        DbLastExecuteStatus.LastMessage = ex.Message
                        command.Transaction = Nothing
                        Throw New ExternalException(ex.Message)
                    Catch ex As Exception
                        ' A skip marker in an exception message stops the remaining commands
                        ' without propagating. With a handler the message is reported and the
                        ' status stays Ok; without one the status becomes Canceled.
                        If DbConnectHelper.IsSkipResult(ex.Message) Then
                            If myInfoMessageHandler IsNot Nothing Then
                                myInfoMessageHandler.InternalInfoMessageHandler(ex.Message)
                                Return
                            End If
                            DbLastExecuteStatus.LastStatus = DbExecuteStatus.Canceled
                            DbLastExecuteStatus.LastMessage = ex.Message
                            Return
                        End If
                        ' Outside a transaction, an error is reported to the handler and the loop
                        ' continues with the next command, or rethrown when there is no handler.
                        ' Inside a transaction it is rethrown unless the command text is
                        ' comment-only, which is ignored.
                        If Not isTransaction Then
                            If myInfoMessageHandler IsNot Nothing Then
                                myInfoMessageHandler.InternalInfoMessageHandler(ex.Message)
                            Else
                                Throw
                            End If
                        ElseIf Not DbExecuteCommand.IsCommentOnly(command2.CommandText) Then
                            Throw
                        End If
                    End Try

                    ' Reached only for commands that completed or whose error was reported or
                    ' ignored above.
                    TraceCurrentExecutionTime(totalSeconds, rows)
                Next i
            Finally
                TraceTotalExecutionTime()
            End Try
        End Sub

        ''' <summary>
        ''' True marks a command after which the script is run without a wrapping transaction;
        ''' DbExecute applies it to the first command, or to the second when the first is ALTER
        ''' SESSION.
        ''' </summary>
        Private Shared Function TransactionDisabled(serverType As DbServerType, commandText As String) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            ' Only the literal end of the text is checked, case-insensitively, so the COMMIT
            ' keyword must be the last characters of the command.
            If commandText.EndsWith("COMMIT", StringComparison.OrdinalIgnoreCase) OrElse commandText.EndsWith("COMMIT WORK", StringComparison.OrdinalIgnoreCase) OrElse
                        commandText.EndsWith("COMMIT TRANSACTION", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            If serverType = DbServerType.Snowflake AndAlso (commandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) OrElse commandText.StartsWith("CALL", StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Helpers for other callers; they share the stopwatch with the execution paths above, so
        ''' timings from overlapping calls mix.
        ''' </summary>
        Friend Shared Sub TraceRestart()
            If TraceSQL.Enabled Then
                TraceStopWatch.Restart()
            End If
        End Sub

        Friend Shared Sub TraceCommand(command As DbCommand)
            If TraceSQL.Enabled Then
                Trace.WriteLine(command.CommandText)
            End If
        End Sub

        ''' <summary>
        ''' Stores the stopwatch's elapsed milliseconds only when tracing is on; otherwise
        ''' totalElapsed is left as it was.
        ''' </summary>
        Friend Shared Sub TraceCurrentExecutionTime(ByRef totalElapsed As Long)
            If TraceSQL.Enabled Then
                totalElapsed = TraceStopWatch.ElapsedMilliseconds
            End If
        End Sub

        ''' <summary>
        ''' Same as the single-argument overload; recordsAffected does not change what is stored.
        ''' </summary>
        Friend Shared Sub TraceCurrentExecutionTime(ByRef totalElapsed As Long, recordsAffected As Object)
            If TraceSQL.Enabled Then
                totalElapsed = TraceStopWatch.ElapsedMilliseconds
            End If
        End Sub

        Friend Shared Sub TraceTotalExecutionTime()
            ' Checks IsRunning rather than TraceSQL, so the watch is stopped even if tracing was
            ' switched off after it started.
            If TraceStopWatch.IsRunning Then
                TraceStopWatch.Stop()
            End If
        End Sub
    End Class
End Namespace
