' Runs SQL through an ADO.NET provider connection, sending every public entry point into one
' private Execute routine. ExecuteNonQuery, ExecuteScalar, ExecuteReader and ExecuteCommand check
' their arguments and differ only in the callback they pass on: none for a plain non-query, a
' command callback for scalars and custom work, or a data reader callback. Execute creates the
' connection on first use and opens it. It can wrap the work in a ReadCommitted transaction, then
' commits or rolls back and closes the connection again, keeping the connection object in a field
' for the next call. Results come back as a Boolean plus LastMessage and LastStatus, which each
' Execute call resets, so callers must read them before the next call.
Imports System.Data.Common

Namespace Data.DbCore
    Friend Class DbConnect

        ''' <summary>
        ''' Callbacks receive the prepared command or the open reader; context is ByRef so the
        ''' callback can write a result back into the caller's variable, as ExecuteScalarProcessor
        ''' does.
        ''' </summary>
        Friend Delegate Sub DbCommandProcessor(Of T)(ByVal command As DbCommand, ByRef context As T)
        Friend Delegate Sub DbDataReaderProcessor(Of T)(ByVal dataReader As DbDataReader, ByRef context As T)

        ''' <summary>
        ''' Created on first use by Execute and reused afterwards; it is closed after every call and
        ''' set to Nothing only when opening fails, so the next call builds a new one.
        ''' </summary>
        Private Connection As DbConnection

        Friend Property ConnectionName As String

        Friend ReadOnly Property ProviderName As String
        Friend ReadOnly Property ConnectionString As String

        ''' <summary>
        ''' Execute resets both at its start, so they describe only the most recent call that
        ''' reached Execute.
        ''' </summary>
        Friend Property LastMessage As String
        Friend Property LastStatus As DbExecuteStatus

        ''' <summary>
        ''' Shared by all instances; -1 means no value is applied. CommandTimeout is copied to each
        ''' command only when it is not -1 and the instance supports command timeouts.
        ''' </summary>
        Friend Shared Property ConnectionTimeout As Integer = -1
        Friend Shared Property CommandTimeout As Integer = -1
        ''' <summary>
        ''' Set in the constructor: False for an empty provider name or any name beginning with
        ''' System.Data.SqlServerCe (case-insensitive), True otherwise.
        ''' </summary>
        Friend Property IsCommandTimeoutSupported As Boolean

        Friend Property ParameterNameFormat As String
        Friend Tracer As DbConnectTrace

        Friend Sub New(ByVal providerName As String, ByVal connectionString As String)
            Me._ProviderName = providerName
            Me._ConnectionString = connectionString
            Me.IsCommandTimeoutSupported = (Not String.IsNullOrEmpty(providerName) AndAlso Not providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase))
            Me.ParameterNameFormat = DbConnectHelper.GetParameterNameFormat(providerName)
            Me.Tracer = New DbConnectTrace()
        End Sub

        Friend Sub New(ByVal providerName As String, ByVal connectionString As String, ByVal connectionName As String)
            MyClass.New(providerName, connectionString)

            Me.ConnectionName = connectionName
        End Sub

#Region "Execute Command/Query with DataReader Processor"

        Public Overrides Function ToString() As String
            Return Me.ProviderName & ";" & Me.ConnectionString
        End Function

        ''' <summary>
        ''' Returns only success or failure; no rows-affected count is passed back. An empty command
        ''' text returns False before Execute runs, so LastMessage still holds the previous call's
        ''' text.
        ''' </summary>
        Friend Function ExecuteNonQuery(ByVal commandText As String, ByVal useTransaction As Boolean) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            Dim context As Object = Nothing
            Return Me.Execute(Of Object)(Nothing, context, commandText, useTransaction, Nothing, Nothing)
        End Function

        Friend Function ExecuteNonQuery(ByVal commandText As String, ByVal useTransaction As Boolean, ByVal parameters As IEnumerable(Of DbParameter)) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            Dim context As Object = Nothing
            Return Me.Execute(Of Object)(Nothing, context, commandText, useTransaction, Nothing, parameters)
        End Function

        ''' <summary>
        ''' On success context holds whatever DbCommand.ExecuteScalar returned; this path never uses
        ''' a transaction.
        ''' </summary>
        Friend Function ExecuteScalar(ByVal commandText As String, ByRef context As Object) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            Return Me.Execute(Of Object)(AddressOf Me.ExecuteScalarProcessor(Of Object), context, commandText, False, Nothing, Nothing)
        End Function

        Friend Function ExecuteScalar(ByVal commandText As String, ByRef context As Object, ByVal parameters As IEnumerable(Of DbParameter)) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            Return Me.Execute(Of Object)(AddressOf Me.ExecuteScalarProcessor(Of Object), context, commandText, False, Nothing, parameters)
        End Function

        ''' <summary>
        ''' Runs as the command callback, so the command is already prepared and the connection open
        ''' when it executes.
        ''' </summary>
        Private Sub ExecuteScalarProcessor(Of T)(ByVal command As DbCommand, ByRef context As T)
            Me.Tracer.StartTrace(command)
            context = command.ExecuteScalar
        End Sub

        ''' <summary>
        ''' A missing processor or empty text returns False before Execute, leaving LastMessage and
        ''' LastStatus from the previous call.
        ''' </summary>
        Friend Function ExecuteReader(Of T)(ByVal commandText As String, ByVal useTransaction As Boolean, ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            If processor Is Nothing Then
                Return False
            End If
            Return Me.Execute(Of T)(Nothing, context, commandText, useTransaction, processor, Nothing)
        End Function

        Friend Function ExecuteReader(Of T)(ByVal commandText As String, ByVal useTransaction As Boolean, ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T, ByVal parameters As IEnumerable(Of DbParameter)) As Boolean
            If String.IsNullOrEmpty(commandText) Then
                Return False
            End If
            If processor Is Nothing Then
                Return False
            End If
            Return Me.Execute(Of T)(Nothing, context, commandText, useTransaction, processor, parameters)
        End Function

#End Region

#Region "Execute Command or Query"

        ''' <summary>
        ''' Unlike the other entry points this does not reject an empty command text; it is passed
        ''' on to PrepareCommand unchanged.
        ''' </summary>
        Friend Function ExecuteCommand(Of T)(ByVal commandText As String, ByVal useTransaction As Boolean, ByVal processor As DbCommandProcessor(Of T), ByRef context As T) As Boolean
            If processor Is Nothing Then
                Return False
            End If
            Return Me.Execute(Of T)(processor, context, commandText, useTransaction, Nothing, Nothing)
        End Function

        Friend Function ExecuteCommand(Of T)(ByVal commandText As String, ByVal useTransaction As Boolean, ByVal processor As DbCommandProcessor(Of T), ByRef context As T, ByVal parameters As IEnumerable(Of DbParameter)) As Boolean
            If processor Is Nothing Then
                Return False
            End If
            Return Me.Execute(Of T)(processor, context, commandText, useTransaction, Nothing, parameters)
        End Function

        ''' <summary>
        ''' The callbacks are checked in order: a command processor wins over a data reader
        ''' processor, and with neither the command runs through ExecuteNonQuery. Returns True only
        ''' when the work and any commit finish without an exception.
        ''' </summary>
        Private Function Execute(Of T)(ByVal processor As DbCommandProcessor(Of T), ByRef context As T, ByVal commandText As String, ByVal useTransaction As Boolean, ByVal dataReaderProcessor As DbDataReaderProcessor(Of T), ByVal parameters As IEnumerable(Of DbParameter)) As Boolean
            Me.LastMessage = Nothing
            Me.LastStatus = DbExecuteStatus.Ok

            Dim dbCommand As DbCommand = Nothing
            Try
                Me.Tracer.StartTrace(System.Environment.NewLine & "Opening connection")
                If Me.Connection Is Nothing Then
                    ' The helper receives LastMessage and LastStatus by reference and may record a
                    ' failure there; a Nothing result ends the call with False.
                    Me.Connection = DbConnectHelper.CreateDbConnection(Me.ProviderName, Me.ConnectionString, DbConnect.ConnectionTimeout, Me.LastMessage, Me.LastStatus)
                End If
                If Me.Connection Is Nothing Then
                    Return False
                End If

                dbCommand = Me.Connection.CreateCommand
                dbCommand.Connection = Me.Connection

                Try
                    If Me.Connection.State = ConnectionState.Closed Then
                        Me.Connection.Open()
                    End If
                Catch exConnectOpen As Exception
                    ' Disposing and dropping a connection that failed to open makes the next call
                    ' create a fresh one instead of reusing the failed object.
                    If Me.Connection IsNot Nothing Then
                        Me.Connection.Dispose()
                    End If
                    Me.Connection = Nothing
                    Me.LastMessage = String.Format(Globalization.CultureInfo.InvariantCulture, "Connection opening Exception: {0}", exConnectOpen.Message)
                    Return False
                End Try

                If DbConnect.CommandTimeout <> -1 AndAlso Me.IsCommandTimeoutSupported Then
                    dbCommand.CommandTimeout = DbConnect.CommandTimeout
                End If

                Me.Tracer.FinishTrace(Nothing) 'write connection time

                Try
                    If useTransaction Then
                        ' The transaction is attached to the command, so the commit, rollback and
                        ' dispose steps below reach it through dbCommand.Transaction.
                        dbCommand.Transaction = Me.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                    End If

                    DbConnectHelper.PrepareCommand(dbCommand, commandText, parameters)

                    Me.Tracer.StartTrace(dbCommand)

                    If processor IsNot Nothing Then 'CUSTOM PROCESSOR
                        processor(dbCommand, context)
                    ElseIf dataReaderProcessor IsNot Nothing Then 'DATAREADER PROCESSOR
                        Dim dataReader As DbDataReader = Nothing
                        Try
                            dataReader = dbCommand.ExecuteReader(CommandBehavior.Default)
                            DbConnectHelper.FetchRefCursor(dbCommand, dataReader)
                            dataReaderProcessor(dataReader, context)

                        Finally
                            ' The reader is closed even if the callback throws, so the commit and
                            ' the connection close below never run while a reader is still open.
                            If dataReader IsNot Nothing Then
                                dataReader.Close()
                            End If
                        End Try
                    Else 'DEFAULT acions for nonquery and otherwice
                        dbCommand.ExecuteNonQuery()
                    End If

                    If dbCommand.Transaction IsNot Nothing Then
                        dbCommand.Transaction.Commit()
                    End If
                    Return True

                Catch ex As Exception
                    ' Appends to any text already recorded for this call and trims, so with an
                    ' empty LastMessage the result has no leading space.
                    Me.LastMessage = (Me.LastMessage & " " & FormatExecuteException(ex, dbCommand)).Trim
                    ' Rolls back only when a transaction was begun; an exception thrown by
                    ' Rollback itself reaches the outer Catch.
                    If dbCommand.Transaction IsNot Nothing Then
                        dbCommand.Transaction.Rollback()
                    End If
                    Return False
                Finally
                    Me.Tracer.FinishTrace(dbCommand)
                    ' Runs on success and failure alike, after Commit or Rollback, so the trace
                    ' always ends and the transaction is always released.
                    If dbCommand.Transaction IsNot Nothing Then
                        dbCommand.Transaction.Dispose()
                    End If
                End Try

            Catch ex As Exception
                ' Catches failures outside the inner block, such as creating the command or an
                ' exception from Rollback, and adds them to any earlier text.
                Me.LastMessage = (Me.LastMessage & " " & String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)).Trim
                Return False

            Finally
                If dbCommand IsNot Nothing Then
                    dbCommand.Dispose()
                End If
                ' Closing on every path keeps the connection closed between calls, while the
                ' object itself stays cached in the field.
                If Me.Connection IsNot Nothing AndAlso Me.Connection.State <> ConnectionState.Closed Then
                    Me.Connection.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Adds a second line with the command text and parameters only when a command with
        ''' non-empty text is available.
        ''' </summary>
        Friend Shared Function FormatExecuteException(ByVal ex As Exception, ByVal command As DbCommand) As String
            If command IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.CommandText) Then
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message) & Environment.NewLine & _
                       String.Format(Globalization.CultureInfo.InvariantCulture, "CommandText: {0}", GetLogCommandText(command))
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)
            End If
        End Function

        Friend Shared Function GetLogCommandText(ByVal command As DbCommand) As String
            If command Is Nothing Then
                Return Nothing
            End If
            If command.Parameters.Count = 0 Then
                Return command.CommandText
            End If

            Dim sb As New System.Text.StringBuilder
            For Each param As DbParameter In command.Parameters
                sb.AppendLine()
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} ({1}) = {2}", param.ParameterName, param.DbType, If(IsDBNull(param.Value), "NULL", param.Value))
            Next
            Return command.CommandText & sb.ToString
        End Function

#End Region

    End Class
End Namespace
