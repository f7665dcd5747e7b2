' Turns SQL code containing prefixed parameter names into one command per row. The constructor
' scans the code once: parameters that resolve to constant text are substituted right away, and
' the rest are kept, with their original prefixed names, in QueryParameters. For each row, Query
' copies the prepared text and replaces every kept name with that row's value. FormatSqlCommandEnd
' is also used by DbQueryBuilderJsonProcedure to end code with a semicolon unless it ends with GO.
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders

    Friend Class DbQueryBuilderRowSqlCode
        Implements IDbQueryBuilderRow

        ''' <summary>
        ''' SQL code after the constant substitutions. It stays Nothing when the constructor gets
        ''' empty code.
        ''' </summary>
        Private ReadOnly PreparedCommand As String
        ''' <summary>
        ''' Per-row parameters in descending name order, which is the order Query replaces them in.
        ''' </summary>
        Private ReadOnly QueryParameters As New List(Of DbQueryBuilderParameter)

        Public Sub New(server As DbServer, commandText As String,
                       tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                       loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                       values As IDictionary(Of String, Object),
                       fields As IList(Of DbQueryBuilderParameter),
                       hasHeaders As Boolean, culture As Globalization.CultureInfo)
            If server Is Nothing Then
                Throw New ArgumentNullException(NameOf(server))
            End If
            If tableColumns Is Nothing Then
                Throw New ArgumentNullException(NameOf(tableColumns))
            End If

            Me.Culture = culture

            RowNumberOffset = If(hasHeaders, -1, 0)

            ' Empty code leaves both the prepared command and the parameter list empty.
            If String.IsNullOrEmpty(commandText) Then
                Return
            End If
            PrepareSqlCodeCommand(server, commandText, QueryParameters, tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values, fields)
            PreparedCommand = commandText
        End Sub

#Region "PrepareSqlCodeCommand"
        ''' <summary>
        '''  Prepares SQL Code for parametrized command
        ''' </summary>
        Private Shared Sub PrepareSqlCodeCommand(server As DbServer, ByRef commandText As String, parameters As IList(Of DbQueryBuilderParameter),
                                                 tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                                                 loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                                                 values As IDictionary(Of String, Object),
                                                 fields As IList(Of DbQueryBuilderParameter))

            Dim parameterNames As New List(Of String)
            SqlParser.ExtractPrefixedParameterNames(commandText, server.SqlParameterRegex, parameterNames)
            ' Sorting ascending and walking backwards replaces longer names before shorter names
            ' they start with. For example, :row2 is handled before :row.
            parameterNames.Sort()
            commandText = FormatSqlCommandEnd(commandText).TrimEnd & ControlChars.CrLf
            Dim buffer As New Text.StringBuilder(commandText)
            Dim cnt = parameterNames.Count - 1
            For i As Integer = cnt To 0 Step -1
                Dim fieldSqlName As String = parameterNames(i), o = fieldSqlName(0)
                If o = "@"c OrElse o = ":"c Then
                    fieldSqlName = fieldSqlName.Substring(1)
                End If
                Dim parameter As New DbQueryBuilderParameter(server, fieldSqlName)
                parameter.Bind(tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values)
                ' Declaration keeps the full prefixed name as written in the code, because that is
                ' the text to replace.
                parameter.Declaration = parameterNames(i)
                Select Case parameter.TableColumn
                    ' Constant text is substituted now, so it costs nothing per row.
                    Case DbQueryBuilderJsonHelper.CommonText ' virtual columns/json columns
                        buffer.Replace(parameter.Declaration, parameter.CommonSQLValue)
                    Case DbQueryBuilderJsonHelper.JsonColumns
                        ' The column-set value is built once from the fields and substituted as a
                        ' constant SQL string.
                        Dim ret = DbQueryBuilderJsonHelper.GetJsonColumns(fields)
                        parameter.Value = ret
                        parameter.CommonSQLValue = DbSqlValueHelper.FormatSqlString(ret, server)
                        buffer.Replace(parameter.Declaration, parameter.CommonSQLValue)
                    Case DbQueryBuilderJsonHelper.JsonColumnBatch, DbQueryBuilderJsonHelper.JsonColumn
                        ' Fields with no SQL name get one from JsonEncode of their name, and the
                        ' parameter stays per-row with the fields attached.
                        For Each field In fields
                            If String.IsNullOrEmpty(field.SqlName) Then
                                field.SqlName = DbQueryBuilderJsonHelper.JsonEncode(field.Name)
                            End If
                        Next
                        parameter.JsonFields = fields
                        parameters.Add(parameter)
                    Case Else
                        parameters.Add(parameter)
                End Select
            Next
            commandText = buffer.ToString
        End Sub

        ''' <summary>
        '''   Format end of SQL command (appending the semicolon if needed)
        ''' </summary>
        Friend Shared Function FormatSqlCommandEnd(command As String) As String
            If String.IsNullOrEmpty(command) Then
                Return command
            End If

            ' Trailing white space is dropped first, so "SELECT 1 " becomes "SELECT 1;".
            command = command.TrimEnd
            If command.EndsWith(";", StringComparison.Ordinal) Then
                Return command
            End If

            ' A command ending in the separate word "GO", in any letter case, gets no semicolon.
            If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso
               (command.Length = 2 OrElse Char.IsWhiteSpace(command(command.Length - 3))) Then
                ' Length = 2 covers a command that is only GO, with nothing before it. "LOGO"
                ' fails the white space test and still gets a semicolon.
                Return command
            End If

            Return command & ";"
        End Function
#End Region

        Public Function Query(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderRow.Query
            If tableData Is Nothing Then
                Throw New ArgumentNullException(NameOf(tableData))
            End If
            ' Replacements run in QueryParameters order, descending by name, so shorter names that
            ' are prefixes of others do not cut into them. The fully substituted text then goes
            ' through SqlParser.ReplaceSqlIsNull.
            Dim buffer As New Text.StringBuilder(PreparedCommand)
            Dim cnt = QueryParameters.Count - 1
            For i As Integer = 0 To cnt
                Dim parameter = QueryParameters(i)
                Dim value As String = parameter.GetSqlValue(tableData, tableRow, loadedData, loadedRow, row, InverseArray, Culture, RowNumberOffset)
                buffer.Replace(parameter.Declaration, value)
            Next
            Return SqlParser.ReplaceSqlIsNull(buffer.ToString)
        End Function

        Public Property InverseArray As Boolean Implements IDbQueryBuilderRow.InverseArray
        Public Property Culture As Globalization.CultureInfo Implements IDbQueryBuilderRow.Culture

        ''' <summary>
        ''' -1 with a header row, otherwise 0; passed to every GetSqlValue call.
        ''' </summary>
        Private ReadOnly RowNumberOffset As Integer
    End Class

End Namespace
