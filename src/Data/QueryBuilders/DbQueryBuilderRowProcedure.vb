' Builds one stored procedure call per row. The constructor binds each parameter once to table
' columns, loaded columns or fixed values. For each row, Query then asks every parameter for its
' SQL value and joins name-value pairs into the call format. Parameters of the
' DbQueryBuilderJsonHelper column-set kinds get the field list attached, and a JsonColumns
' parameter is turned into constant text at construction.
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders

    Friend Class DbQueryBuilderRowProcedure
        Implements IDbQueryBuilderRow

        ''' <summary>
        ''' Canonical procedure name, used for placeholder {0} of CommandFormat.
        ''' </summary>
        Private ReadOnly ObjectName As String
        ''' <summary>
        ''' Bound parameters in their given order. Output parameters stay in the list and are
        ''' skipped by Query.
        ''' </summary>
        Private ReadOnly QueryParameters As New List(Of DbQueryBuilderParameter)
        Private ReadOnly CommandFormat As String

        Public Sub New(server As DbServer, executeFormat As String, procedureName As String, parameters As IEnumerable(Of IDbQueryBuilderField),
                        tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                        loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                        values As IDictionary(Of String, Object),
                       fields As IList(Of DbQueryBuilderParameter),
                        hasHeaders As Boolean, culture As Globalization.CultureInfo)
            If server Is Nothing Then
                Throw New ArgumentNullException(NameOf(server))
            End If
            If executeFormat Is Nothing Then
                Throw New ArgumentNullException(NameOf(executeFormat))
            End If
            If tableColumns Is Nothing Then
                Throw New ArgumentNullException(NameOf(tableColumns))
            End If

            ObjectName = server.GetCanonicObject(procedureName)
            Me.Culture = culture

            CommandFormat = DbServer.FormatBatchCommand(executeFormat)
            ' The server's parameter name prefix, made empty for formats that contain "{CALL" in
            ' any letter case.
            Dim declarationPrefix = server.ParameterNameFormat
            Dim sqlCode = executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0
            If sqlCode Then
                declarationPrefix = ""
            End If

            ' With a header row, -1 is passed to GetSqlValue as the row number offset; otherwise
            ' 0.
            RowNumberOffset = If(hasHeaders, -1, 0)

            ' Without a parameter list, QueryParameters stays empty and Query yields the call with
            ' an empty argument list.
            If parameters Is Nothing Then
                Return
            End If
            For Each parameterField In parameters
                Dim parameter = New DbQueryBuilderParameter(server, declarationPrefix, parameterField)
                parameter.Bind(tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values)
                Select Case parameter.TableColumn
                    ' Fields with no SQL name get one from JsonEncode of their name. This writes
                    ' into the field list passed in by the caller.
                    Case DbQueryBuilderJsonHelper.JsonColumnBatch, DbQueryBuilderJsonHelper.JsonColumn
                        For Each field In fields
                            If String.IsNullOrEmpty(field.SqlName) Then
                                field.SqlName = DbQueryBuilderJsonHelper.JsonEncode(field.Name)
                            End If
                        Next
                        parameter.JsonFields = fields
                    ' The value is computed once from the fields and stored as SQL text. Switching
                    ' TableColumn to CommonText makes it the same constant for every row.
                    Case DbQueryBuilderJsonHelper.JsonColumns
                        Dim ret = DbQueryBuilderJsonHelper.GetJsonColumns(fields)
                        parameter.Value = ret
                        parameter.CommonSQLValue = DbSqlValueHelper.FormatSqlString(ret, server)
                        parameter.TableColumn = DbQueryBuilderJsonHelper.CommonText
                End Select
                QueryParameters.Add(parameter)
            Next
        End Sub

        Public Function Query(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderRow.Query
            Dim declaration As New Text.StringBuilder
            For Each parameter In QueryParameters
                If parameter.IsOutputParameter Then
                    Continue For
                End If
                ' Values are read from the given row using InverseArray, Culture and the row
                ' offset. Each value follows its SQL name directly, and the pairs are joined with
                ' ", ". The final format uses the invariant culture.
                Dim sqlValue As String = parameter.GetSqlValue(tableData, tableRow, loadedData, loadedRow, row, InverseArray, Culture, RowNumberOffset)
                If declaration.Length > 0 Then
                    declaration.Append(", ")
                End If
                declaration.Append(parameter.SqlName)
                declaration.Append(sqlValue)
            Next
            Return String.Format(Globalization.CultureInfo.InvariantCulture, CommandFormat, ObjectName, declaration.ToString)
        End Function

        Public Property InverseArray As Boolean Implements IDbQueryBuilderRow.InverseArray
        Public Property Culture As Globalization.CultureInfo Implements IDbQueryBuilderRow.Culture

        Private ReadOnly RowNumberOffset As Integer
    End Class

End Namespace
