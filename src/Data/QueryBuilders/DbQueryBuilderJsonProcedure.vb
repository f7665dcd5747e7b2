' Collects insert, update and delete rows for one stored procedure call or one parameterized SQL
' command, and joins them into a single command text. Rows are kept in three
' DbQueryBuilderTableBase buffers, and DbQueryBuilderJsonCore formats the rows and the preambles,
' separators and epilog around them. The constructor writes the session preamble and the start of
' the command into the insert buffer before any row. Close merges the update and delete text into
' the insert buffer, so Query and Commands read only that buffer. When the text since the last
' flush would pass MaxLength, Flush ends the current command and opens another in the same insert
' buffer.
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper
Imports System.Text

Namespace Data.QueryBuilders

    Friend Class DbQueryBuilderJsonProcedure
        Implements IDbQueryBuilderTable

        ''' <summary>
        ''' Formats each row and the text around it. It is created once and shares its server with
        ''' the update and delete buffers.
        ''' </summary>
        Private ReadOnly Builder As DbQueryBuilderJsonCore
        ''' <summary>
        ''' Set by the first Close. From then on, Close and Flush do nothing, and Commands may fill
        ''' its list.
        ''' </summary>
        Private Closed As Boolean

        ''' <summary>
        ''' Command text that comes before the rows. It is written once after the session preamble
        ''' and again after each Flush.
        ''' </summary>
        Private ReadOnly CommandStart As String
        ''' <summary>
        ''' Text after the "===xxx===" marker of the prepared command, which MergeBuilders appends
        ''' after the rows. It stays Nothing when the marker is absent or sits at position 0.
        ''' </summary>
        Private ReadOnly CommandEnd As String

        Private ReadOnly InsertBuilder As DbQueryBuilderTableBase
        ''' <summary>
        ''' The update and delete buffers are replaced on each Flush, so they are not ReadOnly.
        ''' </summary>
        Private UpdateBuilder As DbQueryBuilderTableBase
        Private DeleteBuilder As DbQueryBuilderTableBase
        Private ReadOnly SessionPreamble As String
        Private Const LineBreak As Char = ControlChars.Lf
        ''' <summary>
        ''' Insert row count and total length at the last Flush. They are subtracted so that the
        ''' size checks and first-row checks look only at the current command.
        ''' </summary>
        Private FlushedCount As Integer
        Private FlushedLength As Long

        ''' <summary>
        ''' Limit, in characters, for one command: 10 * 1024 * 1024 = 10,485,760. It is shared, so a
        ''' change affects every instance.
        ''' </summary>
        Friend Shared Property MaxLength As Integer = 10 * 1024 * 1024

        Friend Sub New(server As DbServer, executeFormat As String, procedureName As String, parameters As IEnumerable(Of IDbQueryBuilderField),
                       tableColumns As IDictionary(Of String, Integer),
                       tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                       loadedColumns As IDictionary(Of String, Integer),
                       loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                       values As IDictionary(Of String, Object),
                       tableFields As IList(Of DbQueryBuilderParameter),
                       loadedFields As IList(Of DbQueryBuilderParameter),
                       hasHeaders As Boolean,
                       jsonColumns As IDictionary(Of String, IList(Of DbQueryBuilderParameter)), culture As Globalization.CultureInfo)
            ' The action comes from the "savetodb::edit_action" entry, lowercased with the
            ' invariant culture. A missing or Nothing entry, or a Nothing values dictionary
            ' (through ?.), gives "insert".
            Dim editAction As Object = Nothing
            Dim sqlAction As String
            If values?.TryGetValue("savetodb::edit_action", editAction) AndAlso editAction IsNot Nothing Then
                sqlAction = CStr(editAction).ToLowerInvariant
            Else
                sqlAction = "insert"
            End If

            Dim commonNames As New HashSet(Of String)
            ' commandText starts as the formatted execute format. The SQL code path rewrites it in
            ' place, while the procedure path reads it as the format and then overwrites it
            ' through ByRef.
            Dim commandText As String = DbServer.FormatBatchCommand(executeFormat)
            Dim serializeRowAsObject As Boolean
            Dim noParameters = parameters Is Nothing
            ' With no parameter list, the execute format is SQL code whose prefixed names get
            ' substituted; otherwise it is a call format filled with the procedure name and the
            ' arguments. Both paths collect column-bound source names in commonNames and set
            ' serializeRowAsObject.
            If noParameters Then
                PrepareSqlCodeCommand(server, tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes,
                                               values, commonNames, commandText, serializeRowAsObject)
            Else
                PrepareProcedureCommand(server, commandText, procedureName, parameters,
                                               tableColumns, tableColumnTypes,
                                               loadedColumns, loadedColumnTypes,
                                               values, commonNames, commandText, serializeRowAsObject)
            End If
            Builder = New DbQueryBuilderJsonCore(server, tableFields, loadedFields, hasHeaders, jsonColumns, commonNames, sqlAction, serializeRowAsObject, noParameters, culture)
            InsertBuilder = New DbQueryBuilderTableBase(server, Nothing, Nothing, Nothing, Nothing)
            InsertBuilder.ScriptGroupTerminator = Nothing
            CommandStart = commandText
            ' The marker is nine characters long, hence pos + 9. The pos > 0 test leaves a marker
            ' at the very start unsplit.
            Dim pos = CommandStart.IndexOf("===xxx===", StringComparison.Ordinal)
            If pos > 0 Then
                CommandEnd = CommandStart.Substring(pos + 9)
                CommandStart = CommandStart.Substring(0, pos)
            End If

            SessionPreamble = DbServer.FormatBatchCommand(server.GetSessionPreamble)
            ' The preamble must be written first: Commands removes it from the front of the insert
            ' text by its length.
            InsertBuilder.AppendDirective(SessionPreamble)
            InsertBuilder.AppendDirective(CommandStart)

            CreateUpdateDeleteBuilders()
        End Sub

#Region "Update/DeleteBuilder"
        ''' <summary>
        ''' Creates empty update and delete buffers on the same server, with no group terminator. It
        ''' is called by the constructor, and by Flush after the old buffers have been merged and
        ''' disposed.
        ''' </summary>
        Private Sub CreateUpdateDeleteBuilders()
            UpdateBuilder = New DbQueryBuilderTableBase(Builder.Server, Nothing, Nothing, Nothing, Nothing)
            DeleteBuilder = New DbQueryBuilderTableBase(Builder.Server, Nothing, Nothing, Nothing, Nothing)
            UpdateBuilder.ScriptGroupTerminator = Nothing
            DeleteBuilder.ScriptGroupTerminator = Nothing
        End Sub
#End Region

#Region "Command preparation"
        ''' <summary>
        ''' Builds the call text once. Each non-output parameter contributes its SQL name followed
        ''' directly by its value, and the pairs are joined with ", ", as in "name1value1,
        ''' name2value2". That list fills placeholder {1} of executeFormat, and the canonical
        ''' procedure name fills {0}. For formats containing "{CALL" in any letter case, the name
        ''' prefix is empty.
        ''' </summary>
        Private Shared Sub PrepareProcedureCommand(server As DbServer, executeFormat As String, procedureName As String, parameters As IEnumerable(Of IDbQueryBuilderField),
                                                   tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                                                   loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                                                   values As IDictionary(Of String, Object), commonParameterNames As ICollection(Of String),
                                                   ByRef commandText As String, ByRef serializeRowAsObject As Boolean)

            Dim declarationPrefix = server.ParameterNameFormat
            Dim sqlCode = executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0
            If sqlCode Then
                declarationPrefix = ""
            End If
            Dim declaration As New StringBuilder
            For Each field In parameters
                If field.IsOutputParameter Then
                    Continue For
                End If
                Dim parameter = New DbQueryBuilderParameter(server, declarationPrefix, field)
                Dim sqlValue As Object = DbQueryBuilderJsonCore.GetValue(server, False, parameter, tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values, serializeRowAsObject)
                ' Parameters bound to a table column (TableColumn > 0) are recorded in
                ' commonParameterNames, which the constructor hands to DbQueryBuilderJsonCore.
                If parameter.TableColumn > 0 Then
                    commonParameterNames.Add(parameter.SourceName)
                End If
                If declaration.Length > 0 Then
                    declaration.Append(", ")
                End If
                declaration.Append(parameter.SqlName)
                declaration.Append(sqlValue)
            Next
            commandText = String.Format(Globalization.CultureInfo.InvariantCulture, executeFormat, server.GetCanonicObject(procedureName), declaration.ToString)

        End Sub

        Friend Shared Sub PrepareSqlCodeCommand(server As DbServer,
                                            tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                                             loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                                             values As IDictionary(Of String, Object), commonParameterNames As ICollection(Of String),
                                             ByRef commandText As String, ByRef serializeRowAsObject As Boolean)

            Dim parameterNames As New List(Of String)
            SqlParser.ExtractPrefixedParameterNames(commandText, server.SqlParameterRegex, parameterNames)
            parameterNames.Sort()
            ' The code gets a semicolon where FormatSqlCommandEnd adds one, then a CRLF, so the
            ' row text appended after it starts on a new line.
            commandText = DbQueryBuilderRowSqlCode.FormatSqlCommandEnd(commandText).TrimEnd & ControlChars.CrLf
            Dim buffer As New StringBuilder(commandText)
            Dim cnt = parameterNames.Count - 1
            For i = cnt To 0 Step -1
                Dim fieldSqlName As String = parameterNames(i), o = fieldSqlName(0)
                ' A leading @ or : is dropped to get the lookup name; the full prefixed name is
                ' still the text that gets replaced.
                If o = "@"c OrElse o = ":"c Then
                    fieldSqlName = fieldSqlName.Substring(1)
                End If
                Dim param As New DbQueryBuilderParameter(server, fieldSqlName)
                Dim sqlValue = DbQueryBuilderJsonCore.GetValue(server, True, param, tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values, serializeRowAsObject)
                If param.TableColumn > 0 Then
                    commonParameterNames.Add(param.SourceName)
                End If
                buffer.Replace(parameterNames(i), sqlValue)
            Next
            commandText = buffer.ToString
        End Sub
#End Region

#Region "IDbQueryBuilder"
#Region "Base"
        Public Property TotalCount As Integer Implements IDbQueryBuilderTable.TotalCount
            Get
                ' After a merge, the update and delete counts have moved into the insert count, so
                ' this sum stays the same. The value is derived, which is why the setter throws.
                Return Me.InsertBuilder.TotalCount + Me.UpdateBuilder.TotalCount + Me.DeleteBuilder.TotalCount
            End Get
            Set
                Throw New NotSupportedException()
            End Set
        End Property

        Public ReadOnly Property Length As Long Implements IDbQueryBuilderTable.Length
            Get
                ' Combined length of all three buffers. The size checks subtract FlushedLength
                ' from it.
                Return InsertBuilder.Length + UpdateBuilder.Length + DeleteBuilder.Length
            End Get
        End Property

        Public Property FileName As String Implements IDbQueryBuilderTable.FileName
            Get
                Return InsertBuilder.FileName
            End Get
            Set
                ' An empty name keeps all three buffers in memory. A non-empty name sends insert
                ' output to that file and update and delete output to new temporary files, which
                ' MergeBuilders copies into the insert output.
                If String.IsNullOrEmpty(Value) Then
                    InsertBuilder.FileName = Value
                    UpdateBuilder.FileName = Value
                    DeleteBuilder.FileName = Value
                Else
                    InsertBuilder.FileName = Value
                    UpdateBuilder.FileName = IO.Path.GetTempFileName
                    DeleteBuilder.FileName = IO.Path.GetTempFileName
                End If
            End Set
        End Property

        Public Property Encoding As Encoding Implements IDbQueryBuilderTable.Encoding
            Get
                Return InsertBuilder.Encoding
            End Get
            Set
                InsertBuilder.Encoding = Value
                ' Code page 65001 is UTF-8. The update and delete buffers get UTF-8 without a byte
                ' order mark, because their output is appended into the middle of the insert
                ' output.
                If Value IsNot Nothing AndAlso Value.CodePage = 65001 Then
                    Value = New UTF8Encoding(False)
                End If
                UpdateBuilder.Encoding = Value
                DeleteBuilder.Encoding = Value
            End Set
        End Property

        Public Property InverseArray As Boolean Implements IDbQueryBuilderTable.InverseArray
            Get
                Return InsertBuilder.InverseArray
            End Get
            Set
                ' The flag is pushed to the row formatter as well as to the three buffers.
                Builder.InverseArray = Value
                InsertBuilder.InverseArray = Value
                UpdateBuilder.InverseArray = Value
                DeleteBuilder.InverseArray = Value
            End Set
        End Property

        Public Property GroupSize As Integer Implements IDbQueryBuilderTable.GroupSize
            Get
                Return InsertBuilder.GroupSize
            End Get
            Set
                InsertBuilder.GroupSize = Value
                UpdateBuilder.GroupSize = Value
                DeleteBuilder.GroupSize = Value
            End Set
        End Property

        Public Property MaxMemoryLines As Integer Implements IDbQueryBuilderTable.MaxMemoryLines
            Get
                Return InsertBuilder.MaxMemoryLines
            End Get
            Set
                InsertBuilder.MaxMemoryLines = Value
                UpdateBuilder.MaxMemoryLines = Value
                DeleteBuilder.MaxMemoryLines = Value
            End Set
        End Property

        Public Property GetQuerySupported As Boolean Implements IDbQueryBuilderTable.GetQuerySupported

        Public Function HasData() As Boolean Implements IDbQueryBuilderTable.HasData
            Return InsertBuilder.TotalCount > 0 OrElse UpdateBuilder.TotalCount > 0 OrElse DeleteBuilder.TotalCount > 0
        End Function

        Public Function Query() As String Implements IDbQueryBuilderTable.Query
            ' Closing first merges the update and delete text, so the returned insert text is the
            ' complete output.
            Me.Close()
            Return InsertBuilder.Query
        End Function

        Public Sub Close() Implements IDbQueryBuilderTable.Close
            ' Closed makes this run once, however many of Query, Commands or direct calls close
            ' the builder.
            If Closed Then Return
            Me.Closed = True
            MergeBuilders()
            InsertBuilder.Close()
        End Sub

        ''' <summary>
        ''' Appends the epilog to each non-empty buffer, then moves the update and delete text into
        ''' the insert buffer, giving the order insert, update, delete, then CommandEnd. Separators
        ''' are decided from the end: delete gets none, and each earlier non-empty block gets LF and
        ''' "," after its epilog. With all three blocks present, insert and update end in epilog +
        ''' LF + ",", and delete ends in the epilog alone.
        ''' </summary>
        Private Sub MergeBuilders()
            Dim actionEpilog As String = LineBreak & DbQueryBuilderJsonCore.GetActionEpilog()
            Dim separator As String = ""
            If Me.DeleteBuilder.TotalCount > 0 Then
                Me.DeleteBuilder.AppendDirective(actionEpilog & separator)
                separator = LineBreak & ","
            End If
            If Me.UpdateBuilder.TotalCount > 0 Then
                Me.UpdateBuilder.AppendDirective(actionEpilog & separator)
                separator = LineBreak & ","
            End If
            ' Only insert rows added since the last Flush count here; earlier rows already belong
            ' to a finished command.
            If Me.InsertBuilder.TotalCount - FlushedCount > 0 Then
                Me.InsertBuilder.AppendDirective(actionEpilog & separator)
            End If
            Me.UpdateBuilder.Close()
            Me.DeleteBuilder.Close()
            ' When no buffer uses a file, the update and delete text is appended as strings.
            ' Otherwise the insert buffer switches to stream output, and each file-backed buffer's
            ' file is copied into it.
            If String.IsNullOrEmpty(InsertBuilder.FileName) AndAlso
               String.IsNullOrEmpty(UpdateBuilder.FileName) AndAlso
               String.IsNullOrEmpty(DeleteBuilder.FileName) Then
                InsertBuilder.AppendDirective(UpdateBuilder.Query)
                InsertBuilder.AppendDirective(DeleteBuilder.Query)
            Else
                InsertBuilder.ConvertToStream()
                If String.IsNullOrEmpty(UpdateBuilder.FileName) Then
                    InsertBuilder.AppendDirective(UpdateBuilder.Query)
                Else
                    Using s As New IO.FileStream(UpdateBuilder.FileName, IO.FileMode.Open)
                        InsertBuilder.Append(s)
                    End Using
                End If
                If String.IsNullOrEmpty(DeleteBuilder.FileName) Then
                    InsertBuilder.AppendDirective(DeleteBuilder.Query)
                Else
                    Using s As New IO.FileStream(DeleteBuilder.FileName, IO.FileMode.Open)
                        InsertBuilder.Append(s)
                    End Using
                End If
            End If
            InsertBuilder.AppendDirective(CommandEnd)
            ' The counts move into the insert buffer, so TotalCount is unchanged while the update
            ' and delete counts restart at zero.
            Me.InsertBuilder.TotalCount += Me.UpdateBuilder.TotalCount + Me.DeleteBuilder.TotalCount
            Me.UpdateBuilder.TotalCount = 0
            Me.DeleteBuilder.TotalCount = 0
        End Sub

        Friend Sub AppendDirective(value As String)
            If String.IsNullOrEmpty(value) Then
                Return
            End If
        End Sub

        Private Sub IDbQueryBuilderTable_AppendDirective(value As String) Implements IDbQueryBuilderTable.AppendDirective
            AppendDirective(value)
        End Sub

        ''' <summary>
        ''' Ends the current command and starts a new one in the same insert buffer. MergeBuilders
        ''' closes the command with CommandEnd, and fresh update and delete buffers replace the
        ''' disposed ones. The insert count and length are then saved as the new baseline. Only
        ''' CommandStart opens the next command; the session preamble is not repeated.
        ''' </summary>
        Private Sub Flush()
            If Closed Then
                Return
            End If
            MergeBuilders()
            Me.UpdateBuilder.Dispose()
            Me.DeleteBuilder.Dispose()
            CreateUpdateDeleteBuilders()
            FlushedCount = InsertBuilder.TotalCount
            FlushedLength = InsertBuilder.Length
            InsertBuilder.AppendDirective(CommandStart)
        End Sub

#End Region

        Public Property BuildCommands As Boolean Implements IDbQueryBuilderTable.BuildCommands

        Public ReadOnly Property Commands As IList(Of IList(Of String)) Implements IDbQueryBuilderTable.Commands
            Get
                ' The list is created lazily with one inner command list. It is filled only after
                ' Close and only while still empty, so repeated reads return the same content.
                If _Commands Is Nothing Then
                    _Commands = New List(Of IList(Of String))({New List(Of String)})
                End If
                If Closed AndAlso _Commands(0).Count <= 0 Then
                    If Not String.IsNullOrEmpty(SessionPreamble) AndAlso
                         Not Builder.Server.IsMultiCommandsSupported Then
                        ' Initialize session preamble (if needed) as an additional command before the real one
                        _Commands(0).Add(SessionPreamble)
                        ' This Substring works because the constructor writes SessionPreamble as
                        ' the very first text of the insert buffer.
                        _Commands(0).Add(InsertBuilder.Query.Substring(SessionPreamble.Length))
                    Else
                        _Commands(0).Add(InsertBuilder.Query)
                    End If
                End If
                Return _Commands
            End Get
        End Property
        Private _Commands As List(Of IList(Of String))

        Public Overridable Function GetInsertQuery(tableData As Object(,), tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetInsertQuery
            Throw New NotImplementedException()
        End Function

        Public Overridable Function GetUpdateQuery(tableData As Object(,), tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotImplementedException()
        End Function

        Public Overridable Function GetUpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotImplementedException()
        End Function

        Public Overridable Function GetDeleteQuery(loadedData As Object(,), loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetDeleteQuery
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Insert"
        Public Sub InsertQuery(tableData As Object(,), tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.InsertQuery
            Dim sqlValueString As String = Builder.GetInsertQuery(tableData, tableRow, row)
            ' The size check covers all three buffers since the last flush. For example,
            ' 10,485,000 characters plus a 1,000-character row gives 10,486,000 > 10,485,760, so
            ' the builder flushes and the row opens a new command with the insert preamble.
            ' TotalCount > 0 stops a single oversized row from flushing an empty command.
            If Length - FlushedLength + sqlValueString.Length > MaxLength AndAlso TotalCount > 0 Then
                Flush()
                InsertBuilder.AppendDirective(Builder.GetInsertPreamble())
            Else
                ' The first insert row of the current command gets the preamble; later rows get
                ' the row separator.
                If InsertBuilder.TotalCount - FlushedCount = 0 Then
                    InsertBuilder.AppendDirective(Builder.GetInsertPreamble())
                Else
                    InsertBuilder.AppendDirective(Builder.GetRowEnd())
                End If
            End If
            InsertBuilder.AppendCommand(sqlValueString)
        End Sub
#End Region

#Region "Update"

        Public Sub UpdateQuery(tableData As Object(,), tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            ' Forwards with no loaded row data.
            UpdateQuery(tableData, tableRow, Nothing, Nothing, row)
        End Sub

        Public Sub UpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            Dim sqlValueString As String = Builder.GetUpdateQuery(tableData, tableRow, loadedData, loadedRow, row)
            If Length - FlushedLength + sqlValueString.Length > MaxLength AndAlso TotalCount > 0 Then
                Flush()
            End If
            ' After a Flush, the new update buffer has a count of 0, so the next row gets the
            ' update preamble again.
            If UpdateBuilder.TotalCount = 0 Then
                UpdateBuilder.AppendDirective(Builder.GetUpdatePreamble())
            Else
                UpdateBuilder.AppendDirective(Builder.GetRowEnd())
            End If
            UpdateBuilder.AppendCommand(sqlValueString)
        End Sub
#End Region

#Region "Delete"
        Public Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.DeleteQuery
            Dim sqlValueString As String = Builder.GetDeleteQuery(loadedData, loadedRow, row)
            If Length - FlushedLength + sqlValueString.Length > MaxLength AndAlso TotalCount > 0 Then
                Flush()
            End If
            ' Same as for updates: a new or just-flushed delete buffer starts with the delete
            ' preamble.
            If DeleteBuilder.TotalCount = 0 Then
                DeleteBuilder.AppendDirective(Builder.GetDeletePreamble())
            Else
                DeleteBuilder.AppendDirective(Builder.GetRowEnd())
            End If
            DeleteBuilder.AppendCommand(sqlValueString)
        End Sub
#End Region

#Region "Dispose"
        Public Sub Dispose() Implements IDbQueryBuilderTable.Dispose
            ' Each buffer is disposed only if it exists.
            If InsertBuilder IsNot Nothing Then
                Me.InsertBuilder.Dispose()
            End If
            If UpdateBuilder IsNot Nothing Then
                Me.UpdateBuilder.Dispose()
            End If
            If Me.DeleteBuilder IsNot Nothing Then
                Me.DeleteBuilder.Dispose()
            End If
        End Sub
#End Region

    End Class

End Namespace
