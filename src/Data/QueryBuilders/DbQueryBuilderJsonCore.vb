' Produces the JSON pieces of an edit payload: an action preamble naming the columns, one JSON row
' per data row for insert, update or delete, and the closing brackets. Callers emit a preamble,
' then rows separated by GetRowEnd, then GetActionEpilog. Each row string passes through an
' escaping function chosen by server type, so that it can sit inside a SQL string literal. When
' jsonColumns has entries, grouped fields are serialized as a nested cells array that holds only
' the groups whose value changed.
Imports Galtario.Data.DbCore
Imports System.Text
Imports System.Globalization

Namespace Data.QueryBuilders

    ''' <summary>
    ''' Provides the methods for generating the update commands using JSON syntax
    ''' </summary>
    Friend Class DbQueryBuilderJsonCore
        Friend ReadOnly Server As DbServer
        Friend ReadOnly Culture As CultureInfo
        Private ReadOnly InsertFields As IList(Of DbQueryBuilderParameter)
        ''' <summary>
        ''' Set only when jsonColumns has entries; a non-Nothing value switches insert and update
        ''' rows to the nested cells format built by GetQuery.
        ''' </summary>
        Private ReadOnly ValueFields As IList(Of IList(Of DbQueryBuilderParameter))
        Private ReadOnly DeleteFields As IList(Of DbQueryBuilderParameter)
        Private ReadOnly InsertActionName As String
        Friend ReadOnly InsertColumns As String
        Friend ReadOnly DeleteColumns As String
        ''' <summary>
        ''' Is -1 when the data has a header row and 0 otherwise; it is passed to the helper with
        ''' every row.
        ''' </summary>
        Private ReadOnly RowNumberOffset As Integer
        Friend SerializeRowAsObject As Boolean
        ''' <summary>
        ''' When True, the data arrays are indexed column first, as (column, row).
        ''' </summary>
        Friend InverseArray As Boolean
        Private ReadOnly LineBreak As String
        Private ReadOnly RowEnd As String
        Private ConvertToOutputString As Func(Of String, String)

        Friend Sub New(server As DbServer,
                       tableFields As IList(Of DbQueryBuilderParameter),
                       loadedFields As IList(Of DbQueryBuilderParameter),
                       hasHeaders As Boolean,
                       jsonColumns As IDictionary(Of String, IList(Of DbQueryBuilderParameter)),
                       commonParameterNames As ISet(Of String),
                       insertActionName As String,
                       serializeRowAsObject As Boolean,
                       isSqlCode As Boolean,
                       culture As CultureInfo)

            Me.Server = server
            Me.Culture = culture
            Me.InsertActionName = insertActionName
            Me.SerializeRowAsObject = serializeRowAsObject
            Me.RowNumberOffset = If(hasHeaders, -1, 0)
            ' On all other servers LineBreak stays Nothing, and RowEnd is then just a comma.
            If server.IsSqlDB Then
                'Inserts breaklines not to exceed the max length specified by the DB client
                Me.LineBreak = vbLf
            End If
            Me.RowEnd = Me.LineBreak & ","

            If jsonColumns Is Nothing OrElse jsonColumns.Count = 0 Then
                Me.InsertFields = tableFields
                Me.InsertColumns = DbQueryBuilderJsonHelper.GetJsonColumns(Me.InsertFields)
            Else
                Me.InsertFields = New List(Of DbQueryBuilderParameter)
                Me.ValueFields = New List(Of IList(Of DbQueryBuilderParameter))
                Me.GenerateDynamicCommands(tableFields, jsonColumns)
                ' Only the first jsonColumns group supplies column names. The last character of
                ' the first list and the first character of the second are dropped to join them,
                ' and each ," in the second gains a cells. prefix, so lists ["a"] and ["c","d"]
                ' give ["a","cells.c","cells.d"].
                Dim insertColumns1 As String = DbQueryBuilderJsonHelper.GetJsonColumns(Me.InsertFields)
                Dim insertColumns2 As String = DbQueryBuilderJsonHelper.GetJsonColumns(Me.ValueFields.Item(0))
                Me.InsertColumns = insertColumns1.Substring(0, insertColumns1.Length - 1) &
                    ("," & insertColumns2.Substring(1)).Replace(",""", ",""cells.")
            End If

            Me.DeleteFields = New List(Of DbQueryBuilderParameter)
            ' Delete rows carry only the loaded fields whose names are in commonParameterNames, so
            ' that set must be non-Nothing whenever loadedFields is given.
            If loadedFields IsNot Nothing Then
                For Each fld As DbQueryBuilderParameter In loadedFields
                    If commonParameterNames.Contains(fld.Name) Then
                        Me.DeleteFields.Add(fld)
                    End If
                Next
            End If
            Me.DeleteColumns = DbQueryBuilderJsonHelper.GetJsonColumns(Me.DeleteFields)
            Me.SetConvertFunction(server, isSqlCode)
        End Sub

        ''' <summary>
        ''' Fields named by a jsonColumns key leave the flat insert list, and each jsonColumns entry
        ''' becomes its own group, copied into a new list in dictionary order.
        ''' </summary>
        Private Sub GenerateDynamicCommands(tableFields As IList(Of DbQueryBuilderParameter), jsonColumns As IDictionary(Of String, IList(Of DbQueryBuilderParameter)))
            'Generates all the parameters
            Dim param As DbQueryBuilderParameter
            For Each param In tableFields
                If jsonColumns.ContainsKey(param.Name) = False Then
                    Me.InsertFields.Add(param)
                End If
            Next

            For Each p As KeyValuePair(Of String, IList(Of DbQueryBuilderParameter)) In jsonColumns
                Dim lst As New List(Of DbQueryBuilderParameter)
                For Each param In p.Value
                    lst.Add(param)
                Next
                Me.ValueFields.Add(lst)
            Next
        End Sub

        Friend Function GetInsertPreamble() As String
            Return Me.GetActionPreamble(Me.InsertActionName, Me.InsertColumns)
        End Function

        Friend Function GetUpdatePreamble() As String
            Return Me.GetActionPreamble("update", Me.InsertColumns)
        End Function

        Friend Function GetDeletePreamble() As String
            Return Me.GetActionPreamble("delete", Me.DeleteColumns)
        End Function

        Friend Function GetRowEnd() As String
            Return Me.RowEnd
        End Function

        ''' <summary>
        ''' For action insert and columns ["a"], this yields
        ''' "insert":{"action":"insert","columns":["a"],"rows":[ with a line break before the
        ''' bracket on SQL databases; empty columns omit the columns member.
        ''' </summary>
        Friend Function GetActionPreamble(edit_action As String, columns As String) As String
            Dim sb As New StringBuilder
            sb.AppendFormat(CultureInfo.InvariantCulture, """{0}"":{{""action"":""{0}""", edit_action)
            If String.IsNullOrEmpty(columns) = False Then
                sb.AppendFormat(CultureInfo.InvariantCulture, ",""columns"":{0}", columns)
            End If
            sb.Append(",""rows"":")
            sb.Append(Me.LineBreak)
            sb.Append("["c)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Closes the rows array and the action object opened by GetActionPreamble.
        ''' </summary>
        Friend Shared Function GetActionEpilog() As String
            Return "]}"
        End Function

        Friend Sub SetConvertFunction(server As DbServer, isSqlCode As Boolean)
            Me.ConvertToOutputString = Me.GetConvertFunction(server, isSqlCode)
        End Sub

        ''' <summary>
        ''' MySQL and Snowflake double backslashes as well as single quotes, OData output is left as
        ''' is, and every other server only doubles single quotes.
        ''' </summary>
        Friend Function GetConvertFunction(server As DbServer, isSqlCode As Boolean) As Func(Of String, String)
            Select Case server.ServerType
                Case DbServerType.MySQL
                    Return AddressOf Me.ConvertToOutputMySqlString
                Case DbServerType.Snowflake
                    If isSqlCode Then
                        Return AddressOf Me.ConvertToOutputSnowflakeCodeString
                    Else
                        Return AddressOf Me.ConvertToOutputSnowflakeString
                    End If
                Case DbServerType.OData
                    Return AddressOf Me.ConvertToOutputJsonString
                Case Else
                    Return AddressOf Me.ConvertToOutputSqlString
            End Select
        End Function

        <DebuggerStepThrough()>
        Private Function ConvertToOutputJsonString(value As String) As String
            Return value
        End Function

        <DebuggerStepThrough()>
        Private Function ConvertToOutputSqlString(value As String) As String
            value = value.Replace("'", "''")
            Return value
        End Function

        <DebuggerStepThrough()>
        Private Function ConvertToOutputMySqlString(value As String) As String
            value = value.Replace("'", "''")
            value = value.Replace("\", "\\")
            Return value
        End Function

        <DebuggerStepThrough()>
        Private Function ConvertToOutputSnowflakeString(value As String) As String
            value = value.Replace("'", "''")
            value = value.Replace("\", "\\")
            Return value
        End Function

        <DebuggerStepThrough()>
        Private Function ConvertToOutputSnowflakeCodeString(value As String) As String
            value = value.Replace("'", "''")
            value = value.Replace("\", "\\\\").Replace("'", "''")
            Return value
        End Function

        ''' <summary>
        ''' Rows use the flat field list unless value groups exist. An insert passes no loaded data,
        ''' so every group whose table value is not Nothing ends up in cells.
        ''' </summary>
        Public Function GetInsertQuery(tableData As Object(,), tableRow As Integer, row As Integer) As String
            If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
            Dim value As String
            If Me.ValueFields IsNot Nothing Then
                value = Me.GetQuery(tableData, tableRow, Nothing, 0, row)
            Else
                value = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, Nothing, 0, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
            End If
            Return Me.ConvertToOutputString.Invoke(value)
        End Function

        Public Function GetUpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String
            If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
            Dim value As String
            If Me.ValueFields IsNot Nothing Then
                value = Me.GetQuery(tableData, tableRow, loadedData, loadedRow, row)
            Else
                value = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
            End If
            Return Me.ConvertToOutputString.Invoke(value)
        End Function

        ''' <summary>
        ''' Deletes serialize the loaded row only, using DeleteFields.
        ''' </summary>
        Public Function GetDeleteQuery(loadedData As Object(,), loadedRow As Integer, row As Integer) As String
            If loadedData Is Nothing Then Throw New ArgumentNullException(NameOf(loadedData))
            Dim value As String = DbQueryBuilderJsonHelper.GetJsonValues(loadedData, loadedRow, Nothing, 0, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.DeleteFields, Me.SerializeRowAsObject)
            Return Me.ConvertToOutputString.Invoke(value)
        End Function

        ''' <summary>
        ''' Splices a nested array into the flat row JSON just before its last character. Row JSON
        ''' ["1","x"] with no changed group gives ["1","x",[]], and with one changed group G gives
        ''' ["1","x",[G]]; with SerializeRowAsObject, "cells": precedes the array.
        ''' </summary>
        Friend Function GetQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer) As String
            Dim value1 As String = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, Me.InsertFields, Me.SerializeRowAsObject)
            Dim sq1 As New StringBuilder
            sq1.Append(value1.Substring(0, value1.Length - 1))
            sq1.Append(","c)
            If Me.SerializeRowAsObject Then sq1.Append("""cells"":")
            Dim ch As Char = "["c
            Dim loadedValue As Object = Nothing
            Dim param As DbQueryBuilderParameter
            For Each pf As IList(Of DbQueryBuilderParameter) In Me.ValueFields
                ' A group counts as changed when the table value of its last parameter differs
                ' from the loaded value by Object.Equals. Without loaded data, or with a loaded
                ' column of zero or less, the comparison is against Nothing.
                param = pf.Item(pf.Count - 1)
                If loadedData Is Nothing Then
                ElseIf param.LoadedColumn > 0 Then
                    loadedValue = If(Me.InverseArray, loadedData(param.LoadedColumn, loadedRow), loadedData(loadedRow, param.LoadedColumn))
                Else
                    loadedValue = Nothing
                End If
                Dim tableValue As Object = If(Me.InverseArray, tableData(param.TableColumn, tableRow), tableData(tableRow, param.TableColumn))
                If Object.Equals(tableValue, loadedValue) Then
                    'Nothing to serialize
                Else
                    Dim value2 As String = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset, pf, Me.SerializeRowAsObject)
                    sq1.Append(ch)
                    sq1.Append(value2)
                    ch = ","c
                End If
            Next
            ' If no group changed, ch is still [, so it is appended here to produce an empty
            ' array.
            If ch = "["c Then sq1.Append(ch)
            sq1.Append("]"c)
            sq1.Append(value1(value1.Length - 1))
            Return sq1.ToString
        End Function

        ''' <summary>
        ''' Binds the parameter to the column maps and then renders its value; the ByRef rowAsObject
        ''' is written only for table columns -9, -8 and -7.
        ''' </summary>
        Friend Shared Function GetValue(
                                server As DbServer,
                                isSqlCode As Boolean,
                                p As DbQueryBuilderParameter,
                                tableColumns As IDictionary(Of String, Integer),
                                tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                                loadedColumns As IDictionary(Of String, Integer),
                                loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                                values As IDictionary(Of String, Object),
                                ByRef rowAsObject As Boolean) As String

            p.Bind(tableColumns, tableColumnTypes, loadedColumns, loadedColumnTypes, values)
            Dim value As Object = Nothing
            Select Case p.TableColumn
                Case -9, -8, -7
                    ' -8 and -9 set rowAsObject to True, and -7 sets it to False. The table name
                    ' comes from the values key savetodb::table_name and is JSON-encoded and
                    ' escaped; the template, with its ===xxx=== placeholder, is then passed to the
                    ' parameter's output function.
                    rowAsObject = (p.TableColumn = -8 OrElse p.TableColumn = -9)
                    If values.TryGetValue("savetodb::table_name", value) = False Then value = Nothing
                    Dim tableName As String = DbQueryBuilderJsonHelper.JsonEncode(CStr(value))
                    tableName = DbQueryBuilderJsonCore.QuoteSpecialCharacter(server, tableName, isSqlCode)
                    Dim template As String = "{""table_name"":" & tableName & ",""actions"":{===xxx===}}"
                    value = p.GetOutputValue.Invoke(template, Nothing)
                Case -1
                    value = p.CommonSQLValue
                Case Else
                    value = p.GetOutputValue.Invoke(Nothing, Nothing)      'Gets the value converted
            End Select
            Return CStr(value)
        End Function

        ''' <summary>
        ''' Unlike the row converters, this does not double quotes for MySQL or for plain Snowflake;
        ''' Snowflake code quadruples backslashes and doubles quotes once, and other servers get the
        ''' value unchanged.
        ''' </summary>
        Private Shared Function QuoteSpecialCharacter(server As DbServer, value As String, isSqlCode As Boolean) As String
            Select Case server.ServerType
                Case DbServerType.MySQL
                    value = value.Replace("\", "\\")
                Case DbServerType.Snowflake
                    If isSqlCode Then
                        value = value.Replace("\", "\\\\").Replace("'", "''")
                    Else
                        value = value.Replace("\", "\\")
                    End If
            End Select
            Return value
        End Function

    End Class

End Namespace
