Imports System.Text

Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects

Namespace gsqlcmd
    Friend Class DatabaseLoader

        Friend Shared Function LoadObject(ByVal connection As DbObjectConnection, ByVal schema As String, ByVal name As String,
                                          ByVal objectInfo As IDbObjectInfo, ByVal fields As IList(Of DbFieldInfo),
                                          ByVal parameters As IList(Of DbParameterInfo)) As Boolean
            ' On MySQL, an empty schema is replaced by the connection's database name.
            If String.IsNullOrEmpty(schema) AndAlso connection.Provider.ServerType = DbServerType.MySQL Then
                schema = connection.Database
            End If

            Dim context As New LoaderContext() With {
                .Connection = connection, .Schema = schema, .Name = name, .Fields = fields, .Parameters = parameters}
            ' The context is passed ByRef to the callback, and the values it resolves are read
            ' back afterwards. A False result returns before objectInfo is touched.
            If Not DbSqlConnect.ExecuteCommand(Of LoaderContext)(connection.Provider, connection.ConnectionString,
                                                                 AddressOf LoadObject, context, Nothing, False) Then Return False
            ' Schema, Name and TypeName come from the catalog, so the server's spelling replaces
            ' the caller's values.
            objectInfo.SetQueryObject(context.Schema, context.Name, Nothing, context.TypeName)
            Return True
        End Function

        Private Shared Sub LoadObject(ByVal command As System.Data.Common.DbCommand, ByRef context As LoaderContext,
                                      ByVal myInfoMessageHandler As DbInfoMessageHandler)
            With context.Connection
                ' Without a query set the callback returns at once; TypeName stays Nothing, and
                ' the Fields and Parameters lists keep their previous contents.
                If .Provider.Server.Queries Is Nothing Then Return

                command.CommandType = CommandType.Text
                Dim sql = .Provider.Server.Queries
                ' Schema and name are embedded in the query text, with single quotes doubled by
                ' QuoteName, e.g. O'Brien becomes O''Brien.
                command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                    sql.GetObjectsWhereDefault(),
                                                    QuoteName(context.Schema), QuoteName(context.Name))
                Dim execution As Long = 0
                DbSqlConnect.TraceRestart()
                DbSqlConnect.TraceCommand(command)

                Using objectReader As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                    ' When no object matches, the callback returns with TypeName still Nothing and
                    ' no fields or parameters loaded.
                    If Not objectReader.Read Then Return
                    context.Schema = GetConfigString(objectReader, 0)?.TrimEnd()
                    context.Name = GetConfigString(objectReader, 1)
                    context.TypeName = GetConfigString(objectReader, 2)
                End Using
                DbSqlConnect.TraceCurrentExecutionTime(execution)

                ' The type name picks the branch: tables and views get field metadata, and every
                ' other kind gets parameter metadata.
                Dim typeKind As DbObjectTypeKind = DbObjectTypes.GetTypeKind(context.TypeName)
                Dim fields As String
                If typeKind.IsTableOrView() Then
                    fields = String.Format(Globalization.CultureInfo.InvariantCulture,
                                           sql.GetFields(),
                                           QuoteName(context.Schema), QuoteName(context.Name))
                    If .Provider.ServerType = DbServerType.SQLite Then
                        ' Cannot use information_schema because table names are adjusted to the proper case
                        command.CommandText = "PRAGMA table_info(""" & If(context.Name, String.Empty).Replace("""", """""") & """)"
                        DbSqlConnect.TraceCommand(command)
                        ' The StringBuilder carries the table name in and the generated SQL out.
                        ' That SQL then replaces every INFORMATION_SCHEMA.COLUMNS in the fields
                        ' query.
                        Dim sb = New StringBuilder(context.Name)
                        Using objectReader As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                            ExecuteDataReaderSQLiteColumns(objectReader, sb)
                        End Using
                        DbSqlConnect.TraceCurrentExecutionTime(execution)
                        fields = fields.Replace("INFORMATION_SCHEMA.COLUMNS", sb.ToString())
                    End If

                    command.CommandText = fields
                    DbSqlConnect.TraceCommand(command)
                    ' The first attempt returns on success. On SQL Server, an error whose message
                    ' names sys.columns after its first character triggers a retry with the SQL
                    ' Server 2000 fields query; any other error is rethrown.
                    Try
                        Using objectReader As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                            ExecuteDataReaderFields(objectReader, context)
                        End Using
                        DbSqlConnect.TraceCurrentExecutionTime(execution)
                        Return
                    Catch ex As Exception
                        If .Provider.ServerType = DbServerType.SqlServer AndAlso
                            ex.Message.IndexOf("sys.columns", StringComparison.OrdinalIgnoreCase) > 0 Then

                            Dim sql2000 = New DbServerQueriesSqlServer2000()
                            command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                                sql2000.GetFields(),
                                                                QuoteName(context.Schema), QuoteName(context.Name))
                        Else
                            Throw
                        End If
                    End Try

                    DbSqlConnect.TraceCommand(command)
                    Using objectReader2 As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                        ExecuteDataReaderFields(objectReader2, context)
                    End Using
                    DbSqlConnect.TraceCurrentExecutionTime(execution)

                Else
                    ' Objects that are not tables or views get their parameters from the
                    ' provider's parameters query.
                    command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                        sql.GetParameters(),
                                                        QuoteName(context.Schema), QuoteName(context.Name))
                    DbSqlConnect.TraceCommand(command)
                    Using objectReader As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                        ExecuteDataReaderParameters(objectReader, context)
                    End Using
                    DbSqlConnect.TraceCurrentExecutionTime(execution)

                End If
            End With
        End Sub

        Private Shared Sub ExecuteDataReaderFields(ByVal reader As IDataReader, ByRef context As LoaderContext)
            ' The caller's list is cleared first, so it is replaced rather than appended to. Rows
            ' are read as: schema, object name, column name, ordinal, primary key, nullable,
            ' identity, computed, default, type, max length, precision, scale.
            context.Fields.Clear()
            While reader.Read
                ' When the first query resolved no name, each row supplies the schema and name.
                If String.IsNullOrEmpty(context.Name) Then
                    context.Schema = GetConfigString(reader, 0).TrimEnd()
                    context.Name = GetConfigString(reader, 1)
                End If
                Dim field = New DbFieldInfo()
                With field
                    .Name = GetConfigString(reader, 2)
                    .OrdinalPosition = CInt(reader.GetValue(3))
                    .IsPrimaryKey = GetBoolean(reader, 4, False)
                    ' A DBNull nullable flag counts as True; the other flags count as False when
                    ' DBNull.
                    .IsNullable = GetBoolean(reader, 5, True)
                    .IsIdentity = GetBoolean(reader, 6, False)
                    .IsComputed = GetBoolean(reader, 7, False)
                    .ColumnDefault = GetConfigString(reader, 8)
                    .DataType = GetConfigString(reader, 9)
                    .MaxLength = GetNullableLong(reader, 10)
                    .Precision = GetNullableInteger(reader, 11)
                    .Scale = GetNullableInteger(reader, 12)
                    .Connection = context.Connection
                End With
                context.Fields.Add(field)
            End While
        End Sub

        ''' <summary>
        ''' Clears the caller's list, then reads rows as: schema, object name, ordinal, mode,
        ''' parameter name, type, max length, precision, scale.
        ''' </summary>
        Private Shared Sub ExecuteDataReaderParameters(ByVal reader As IDataReader, ByRef context As LoaderContext)
            context.Parameters.Clear()
            While reader.Read
                If String.IsNullOrEmpty(context.Name) Then
                    context.Schema = GetConfigString(reader, 0)?.TrimEnd()
                    context.Name = GetConfigString(reader, 1)
                End If
                Dim param = New DbParameterInfo()
                With param
                    .OrdinalPosition = CInt(reader.GetValue(2))
                    .ParameterMode = GetConfigString(reader, 3)
                    .Name = GetConfigString(reader, 4)
                    .DataType = GetConfigString(reader, 5)
                    .MaxLength = GetNullableLong(reader, 6)
                    .Precision = GetNullableInteger(reader, 7)
                    .Scale = GetNullableInteger(reader, 8)
                    .Connection = context.Connection
                End With
                context.Parameters.Add(param)
            End While
        End Sub

        ''' <summary>
        ''' The generic signature fits a context-passing callback, but the context must be a
        ''' StringBuilder, or DirectCast throws. The builder holds the table name on entry and is
        ''' cleared before the SQL is written into it.
        ''' </summary>
        Friend Shared Sub ExecuteDataReaderSQLiteColumns(Of T)(ByVal reader As IDataReader, ByRef context As T)

            Dim sb = DirectCast(CType(context, Object), StringBuilder)

            Dim tableName = sb.ToString()
            sb.Clear()

            Dim positionCorrection = 0

            While reader.Read()
                Dim ordinalPosition = reader.GetInt64(0)
                Dim columnName = reader.GetString(1)
                Dim columnType = reader.GetString(2)
                Dim defaultValue As Object =
                    If(reader.IsDBNull(4), "NULL", reader.GetValue(4))
                ' The notnull flag is inverted: 0 means nullable, which is written as 1.
                Dim IsNullable = If(CInt(reader.GetValue(3)) = 0, 1, 0)
                Dim isPrimaryKey = If(CInt(reader.GetValue(5)) = 0, 0, 1)
                Dim IsIdentity As Integer
                ' An INTEGER primary key is flagged as identity, since it is SQLite's rowid alias.
                If isPrimaryKey = 1 AndAlso String.Equals(columnType, "INTEGER", StringComparison.OrdinalIgnoreCase) Then
                    IsIdentity = 1
                Else
                    IsIdentity = 0
                End If
                Dim max = "NULL"
                Dim pre = "NULL"
                Dim scale = "NULL"

                ' String defaults are escaped and quoted, a DBNull default is written as the
                ' literal NULL, and other values are inserted as they are.
                If Not reader.IsDBNull(4) AndAlso TypeOf defaultValue Is String Then
                    defaultValue = "'" & QuoteName(CStr(defaultValue)) & "'"
                End If
                ' Counts primary key columns, so a composite key can be detected after the loop.
                positionCorrection += isPrimaryKey

                ' A type with a trailing size in parentheses is split. For example, VARCHAR(50)
                ' gives type VARCHAR with max 50; DECIMAL(10,2) gives precision 10 and scale 2
                ' with max NULL; DATETIME(3) gives precision 3. A type whose "(" is at position 0,
                ' or that lacks a closing ")", is kept whole.
                Dim typePosition = columnType.IndexOf("("c)
                If typePosition > 0 AndAlso columnType.EndsWith(")", StringComparison.Ordinal) Then
                    max = columnType.Substring(typePosition + 1, columnType.Length - typePosition - 2)
                    columnType = columnType.Substring(0, typePosition)

                    typePosition = max.IndexOf(","c)
                    If typePosition > 0 Then
                        pre = max.Substring(0, typePosition)
                        scale = max.Substring(typePosition + 1)
                        max = "NULL"
                    ElseIf columnType.IndexOf("date", StringComparison.OrdinalIgnoreCase) >= 0 OrElse columnType.IndexOf("time", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        pre = max
                        max = "NULL"
                    End If
                End If

                ' The first row opens the derived table with "(" and later rows are joined with
                ' UNION ALL, one SELECT per line. An empty result leaves the builder empty.
                If sb.Length = 0 Then
                    sb.Append("(")
                Else
                    sb.Append("    UNION ALL ")
                End If
                ' Table and column names are escaped, while the ordinal, default, flags and size
                ' values are inserted as literal SQL.
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                          "SELECT '{0}' AS TABLE_NAME, '{1}' AS COLUMN_NAME, {2} AS ORDINAL_POSITION, {3} AS COLUMN_DEFAULT, {4} AS IS_NULLABLE, {5} AS IS_IDENTITY, '{6}' AS DATA_TYPE, {7} AS CHARACTER_MAXIMUM_LENGTH, {8} AS PRECISION, {9} AS SCALE, {10} AS IS_PRIMARY_KEY",
                          QuoteName(tableName), QuoteName(columnName), ordinalPosition, defaultValue, IsNullable, IsIdentity, columnType, max, pre, scale, isPrimaryKey)
                sb.AppendLine()
            End While
            If sb.Length > 0 Then
                sb.Append("    )")
            End If
            ' With more than one primary key column, no column can be the rowid alias, so every
            ' identity flag is reset to 0.
            If positionCorrection > 1 Then sb.Replace("1 AS IS_IDENTITY", "0 AS IS_IDENTITY")
        End Sub

        ''' <summary>
        ''' Doubles single quotes for use inside SQL string literals; null or empty input is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function QuoteName(ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return name
            Return name.Replace("'", "''")
        End Function

        Private Shared Function GetConfigString(ByVal reader As IDataReader, ByVal ordinal As Integer) As String
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return reader.GetString(ordinal)
        End Function

        Friend Shared Function GetNullableInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer?
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return CInt(reader.GetValue(ordinal))
        End Function

        Friend Shared Function GetNullableLong(ByVal reader As IDataReader, ByVal ordinal As Integer) As Long?
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return CLng(reader.GetValue(ordinal))
        End Function

        Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer,
                                          ByVal defaultValue As Boolean) As Boolean
            ' DBNull returns the given default. Strings TRUE, YES, Y and 1 are True, compared
            ' case-insensitively; Booleans pass through. Any other value is True only when its
            ' text is "1", e.g. an Int32 1 is True and 2 is False.
            If reader.IsDBNull(ordinal) Then Return defaultValue
            Dim value As Object = reader.GetValue(ordinal)
            If TypeOf value Is String Then
                Select Case CStr(value).ToUpperInvariant()
                    Case "TRUE", "YES", "Y", "1"
                        Return True
                End Select
            ElseIf TypeOf value Is Boolean Then
                Return CBool(value)
            Else
                If value.ToString() = "1" Then
                    Return True
                End If
            End If
            Return False
        End Function
        ''' <summary>
        ''' Carries the inputs and results between LoadObject and its callback. Fields and
        ''' Parameters are the caller's own lists, which are filled in place.
        ''' </summary>
        Private Class LoaderContext

            Public Connection As DbObjectConnection
            Public Schema As String
            Public Name As String
            Public TypeName As String
            Public Fields As IList(Of DbFieldInfo)
            Public Parameters As IList(Of DbParameterInfo)

        End Class
    End Class
End Namespace
