' Builds the text of a DDL script that creates one table, in the dialect of the database engine
' being targeted, and returns it without running anything. One dispatcher picks a generator by
' server type. Each generator walks the field descriptions and writes one column line per named
' field. It also collects the primary-key field names into a second builder, which becomes the
' closing key clause. Flags control the optional preamble (CREATE SCHEMA, then DROP TABLE) and
' whether progress lines and separators are written. Some engines get follow-up statements after
' the table that fill in generated key values: a SQL Server default constraint, an Oracle sequence
' and trigger, or a MySQL trigger.
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders
    ''' <summary>
    ''' The class cannot be inherited, and its private constructor means it cannot be created
    ''' either, so it is only used through its shared functions.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderCreateTable
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Forwards to the generator for the server's engine and always passes False for
        ''' isTableOnly, so every script from this entry point may include schema creation, a drop
        ''' of the old table, and progress lines. The seed only reaches the SQL Server CE, Oracle
        ''' and DB2 generators; the other engines start generated values on their own terms.
        ''' </summary>
        Public Shared Function GenerateCreateTableSql(ByVal server As DbServer, schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String
            Select Case server.ServerType
                Case DbServerType.SqlServer
                    Return DbQueryBuilderCreateTable.GenerateCreateTableSqlServer(schema, name, isNewSchema, isNewTable, False, fields)

                Case DbServerType.SqlServerCE
                    Return DbQueryBuilderCreateTable.GenerateCreateTableSqlServerCE(name, isNewTable, False, fields, seed)

                Case DbServerType.Oracle
                    Return DbQueryBuilderCreateTable.GenerateCreateTableOracle(schema, name, isNewTable, False, fields, seed)

                Case DbServerType.DB2
                    Return DbQueryBuilderCreateTable.GenerateCreateTableDB2(schema, name, isNewSchema, isNewTable, False, fields, seed)

                Case DbServerType.MySQL
                    Return DbQueryBuilderCreateTable.GenerateCreateTableMySql(schema, name, isNewSchema, isNewTable, False, fields)

                Case DbServerType.NuoDB
                    Return DbQueryBuilderCreateTable.GenerateCreateTableNuoDB(schema, name, isNewSchema, isNewTable, False, fields)

                Case DbServerType.PostgreSQL
                    Return DbQueryBuilderCreateTable.GenerateCreateTablePostgreSQL(schema, name, isNewSchema, isNewTable, False, fields)

                Case DbServerType.Snowflake
                    Return DbQueryBuilderCreateTable.GenerateCreateTableSnowflake(schema, name, isNewSchema, isNewTable, False, fields)

                Case DbServerType.SQLite
                    Return DbQueryBuilderCreateTable.GenerateCreateTableSqlite(name, isNewTable, False, fields)

                ' These file-based and service-based server types are listed separately, but they
                ' throw the same NotImplementedException as any unlisted type, with the type's
                ' name in the message.
                Case DbServerType.OData, DbServerType.Text, DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel, DbServerType.CSV
                    Throw New NotImplementedException(String.Format(Globalization.CultureInfo.InvariantCulture, "Creating {0} tables not supported", server.ServerType.ToString))

                Case Else
                    Throw New NotImplementedException(String.Format(Globalization.CultureInfo.InvariantCulture, "Creating {0} tables not supported", server.ServerType.ToString))
            End Select
        End Function

        ''' <summary>
        ''' Writes a T-SQL script. In full mode, statements are split into batches by GO lines and
        ''' followed by print messages. In table-only mode (isTableOnly True), only the CREATE TABLE
        ''' statement and an optional ALTER TABLE are returned, with no separators.
        ''' </summary>
        Public Shared Function GenerateCreateTableSqlServer(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            ' The schema prefix includes its trailing dot, for example "[dbo].", so that format
            ' strings can write {0}[{1}]. With no schema, tbl is Nothing, which String.Format
            ' writes as empty text, leaving just "[Orders]".
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = "[" & schema & "]."

            ' CREATE SCHEMA is written only when a schema name is also given. It is followed by GO
            ' because SQL Server requires CREATE SCHEMA to be the only statement in its batch.
            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA [{0}];", schema))
                    sb.AppendLine("GO")
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Schema [{0}] created';", schema))
                    sb.AppendLine("GO")
                End If
            End If

            ' When the table is not new, the existing table is dropped first so that the CREATE
            ' below does not fail. No existence check is written, so the DROP expects the table to
            ' be present.
            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}[{1}];", tbl, name))
                sb.AppendLine("GO")
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Table {0}[{1}] dropped';", tbl, name))
                sb.AppendLine("GO")
            End If

            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}[{1}] (", tbl, name))
            Dim createUuidFieldQuery As String = Nothing
            Dim countPK As Integer = 0
            ' Fields with a null or empty FieldName are skipped entirely, both as columns and as
            ' key members. Every column line ends in a comma, which is valid because the key
            ' constraint line always follows.
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    ' The branches are checked in this order, so a field flagged as identity is
                    ' never also written as ROWGUIDCOL. Only identity, row-guid and primary-key
                    ' fields are written as NOT NULL; all other fields are explicitly NULL.
                    If fld.IsIdentity Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} IDENTITY(1,1) NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} ROWGUIDCOL NOT NULL,", fld.FieldName, fld.DataType))
                        ' Builds the default-constraint statement that fills a row-guid column
                        ' with newid(). The constraint name is "DF_" + table + "_" + schema + "_"
                        ' + the field with its brackets removed, for example DF_Orders_dbo_RowId.
                        ' With no schema, the name has a double underscore: DF_Orders__RowId. A
                        ' later row-guid field replaces this string, so only the last one gets a
                        ' default.
                        createUuidFieldQuery = String.Format(Globalization.CultureInfo.InvariantCulture, "ALTER TABLE {3}[{1}] ADD CONSTRAINT [DF_{1}_{0}_{2}] DEFAULT (newid()) FOR [{2}];", schema, name, fld.FieldName.Replace("[", "").Replace("]", ""), tbl)
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", fld.FieldName, fld.DataType))
                    End If
                    ' Key membership is checked apart from the column branch above, so an identity
                    ' or row-guid field that is also a primary key both gets its special column
                    ' line and joins the key list.
                    If fld.IsPrimaryKey Then
                        countPK += 1
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", fld.FieldName))
                    End If
                End If
            Next
            ' The key constraint is named "PK_" + table, plus "_" + schema when a schema is given,
            ' for example PK_Orders_dbo. The underscore argument is Nothing when there is no
            ' schema, so the name is simply PK_Orders.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{1}{3}{0}] PRIMARY KEY ({2})", schema, name, pk.ToString.TrimStart, If(String.IsNullOrEmpty(schema), Nothing, "_")))
            sb.AppendLine(");")
            ' The default constraint can only be added after the table exists, so in full mode it
            ' gets its own batch after the CREATE TABLE batch. In table-only mode it is appended
            ' directly after the statement.
            If isTableOnly = False Then
                sb.AppendLine("GO")
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                    sb.AppendLine("GO")
                End If
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Table {0}[{1}] created';", tbl, name))
                sb.AppendLine("GO")
            Else
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' SQL Server CE has no schemas, so only the bare bracketed table name is used. Progress
        ''' messages are written as "--" comment lines instead of print statements.
        ''' </summary>
        Public Shared Function GenerateCreateTableSqlServerCE(ByVal name As String, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo), ByVal seed As Integer) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            ' The blank lines around the DROP statement and the comment line stand in for the GO
            ' separators used by the full SQL Server script.
            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE [{0}];", name))
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] dropped;", name))
                sb.AppendLine()
            End If
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE [{0}](", name))
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' Unlike the SQL Server generator, the identity starts at the caller's
                        ' seed. For example, a seed of 1000 gives IDENTITY(1000,1), so the first
                        ' row gets 1000 and each later row adds 1. Row-guid columns get no default
                        ' here.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} IDENTITY({2},1) NOT NULL,", fld.FieldName, fld.DataType, seed))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} ROWGUIDCOL NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", fld.FieldName))
                    End If
                End If
            Next
            ' The key constraint is always named PK_ plus the table name; the schema plays no part
            ' on this engine.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{0}] PRIMARY KEY ({1})", name, pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] created;", name))
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes an Oracle script whose progress lines use the SQL*Plus prompt command. An
        ''' identity field is written as a plain NOT NULL column. Its values come from a sequence
        ''' and a before-insert trigger that are added after the table in full mode; in table-only
        ''' mode, neither is written.
        ''' </summary>
        Public Shared Function GenerateCreateTableOracle(ByVal schema As String, ByVal name As String, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo), ByVal seed As Integer) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim idfield As String = String.Empty
            Dim tbl As String
            ' Oracle identifiers are quoted with double quotes, for example "SALES"., which keeps
            ' their case exactly as given.
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = """" & schema & """."
            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", tbl, name))
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Table {0}""{1}"" dropped", tbl, name))
                sb.AppendLine()
            End If
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", tbl, name))
            ' multiPk is set only when an identity field is seen, and it controls whether the
            ' sequence is created. uuidPk marks a row-guid field. idfield holds the name of the
            ' last identity or row-guid field, and this name is used in the sequence and trigger
            ' names.
            Dim multiPk As Boolean = False
            Dim uuidPk As Boolean = False
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    ' No identity clause is written in the column itself; the sequence and trigger
                    ' emitted further down supply the value.
                    If fld.IsIdentity Then
                        multiPk = True
                        idfield = fld.FieldName
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        uuidPk = True
                        idfield = fld.FieldName
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", fld.FieldName))
                    End If
                End If
            Next
            ' Ordinary columns get no NULL keyword because Oracle columns allow nulls by default.
            ' The key constraint is named PK_ plus the table name.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT ""PK_{0}"" PRIMARY KEY ({1})", name, pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Table {0}""{1}"" created", tbl, name))
                ' The sequence is named SQ_<table>_<field> and starts at the seed. For example,
                ' table ORDERS, field ID and seed 1 give "SQ_ORDERS_ID" START WITH 1.
                If multiPk Then
                    ' When the table is being replaced, its old sequence is dropped first so that
                    ' the CREATE SEQUENCE below does not collide with it.
                    If isNewTable = False Then
                        sb.AppendLine()
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP SEQUENCE {0}""SQ_{1}_{2}"";", tbl, name, idfield))
                        sb.AppendLine()
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Sequence {0}""SQ_{1}_{2}"" dropped", tbl, name, idfield))
                    End If
                    sb.AppendLine()
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SEQUENCE {0}""SQ_{1}_{2}"" START WITH {3};", tbl, name, idfield, seed))
                    sb.AppendLine()
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Sequence {0}""SQ_{1}_{2}"" created", tbl, name, idfield))
                End If
                ' One before-insert trigger, TR_<table>_<field>, covers either kind of generated
                ' key. It assigns a value only when the inserted value is NULL, so an explicit
                ' value from the caller is kept.
                If multiPk OrElse uuidPk Then
                    sb.AppendLine()
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE OR REPLACE TRIGGER {0}""TR_{1}_{2}""", tbl, name, idfield))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "BEFORE INSERT ON {0}""{1}""", tbl, name))
                    sb.AppendLine("FOR EACH ROW")
                    sb.AppendLine("BEGIN")
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  IF :new.""{0}"" IS NULL THEN", idfield))
                    If multiPk Then
                        ' The sequence is referenced here without the schema prefix, so it is
                        ' resolved in the schema the trigger runs under.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    SELECT ""SQ_{0}_{1}"".NEXTVAL INTO :new.""{1}"" FROM dual;", name, idfield))
                    Else
                        ' A row-guid key is filled from SYS_GUID(), which Oracle provides.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    SELECT SYS_GUID() INTO :new.""{0}"" FROM dual;", idfield))
                    End If
                    sb.AppendLine("  END IF;")
                    sb.AppendLine("END;")
                    ' The slash on its own line ends the PL/SQL trigger body in SQL*Plus-style
                    ' scripts. Without it, the trigger body would not be run as a separate unit.
                    sb.AppendLine("/")
                    sb.AppendLine()
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Trigger {0}""TR_{1}_{2}"" created", tbl, name, idfield))
                    sb.AppendLine()
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes a DB2 script with double-quoted identifiers and echo lines for progress. The seed
        ''' is used as the start value of a generated identity column.
        ''' </summary>
        Public Shared Function GenerateCreateTableDB2(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo), ByVal seed As Integer) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = """" & schema & """."

            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Schema {0} created", schema))
                    sb.AppendLine()
                End If
            End If

            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", tbl, name))
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Table {0}""{1}"" dropped", tbl, name))
                sb.AppendLine()
            End If

            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", tbl, name))
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' GENERATED BY DEFAULT lets an insert supply its own value; otherwise the
                        ' value counts up from the seed in steps of 1. For example, seed 100 gives
                        ' 100, 101, 102. Row-guid fields get no generated value on this engine.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL GENERATED BY DEFAULT AS IDENTITY (START WITH {2}, INCREMENT BY 1),", fld.FieldName, fld.DataType, seed))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", fld.FieldName))
                    End If
                End If
            Next
            ' The closing line names the key PK_ plus the table, with no schema part. Ordinary
            ' columns are left without NULL, so they take DB2's default of allowing nulls.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT ""PK_{0}"" PRIMARY KEY ({1})", name, pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Table {0}""{1}"" created", tbl, name))
                sb.AppendLine()
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes a MySQL script using backtick quoting, with progress written as "--" comment
        ''' lines. The schema is used as the database qualifier, for example `shop`.`orders`.
        ''' </summary>
        Public Shared Function GenerateCreateTableMySql(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = "`" & schema & "`."
            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA `{0}`;", schema))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
                    sb.AppendLine()
                End If
            End If

            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}`{1}`;", tbl, name))
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}`{1}` dropped;", tbl, name))
                sb.AppendLine()
            End If

            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}`{1}` (", tbl, name))
            Dim createUuidFieldQuery As String = Nothing
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' AUTO_INCREMENT takes no seed here, so numbering starts from the server's
                        ' own starting value.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL AUTO_INCREMENT,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        'one record can have only 1 field of type AUTO_INCREMENT
                        createUuidFieldQuery = vbNewLine & String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TRIGGER {0}`before_insert_{1}` BEFORE INSERT ON {0}`{1}` FOR EACH ROW IF ASCII(new.`{2}`)=0 THEN SET new.`{2}` = uuid(); END IF;", tbl, name, fld.FieldName) & vbNewLine & vbNewLine & String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Trigger {0}`before_insert_{1}` created;", tbl, name)
                        ' The trigger text built just above is only held in createUuidFieldQuery
                        ' at this point. It is written after the table in full mode, and only the
                        ' last row-guid field's trigger is kept.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1},", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "`{0}`", fld.FieldName))
                    End If
                End If
            Next
            ' MySQL's key clause is left unnamed, unlike the named constraints of the other
            ' engines.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}`{1}` created;", tbl, name))
                ' A trigger can only reference a table that exists, so it follows the CREATE TABLE
                ' statement. It fires when ASCII of the incoming value is 0, which MySQL returns
                ' for an empty string, and in that case sets the column to uuid().
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                End If
                sb.AppendLine()
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes a NuoDB script with double-quoted identifiers and "--" progress comments. Only
        ''' identity fields get a generated value; row-guid fields are written as plain NOT NULL
        ''' columns.
        ''' </summary>
        Public Shared Function GenerateCreateTableNuoDB(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = """" & schema & """."
            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
                    sb.AppendLine()
                End If
            End If

            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", tbl, name))
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped;", tbl, name))
                sb.AppendLine()
            End If

            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", tbl, name))
            Dim createUuidFieldQuery As String = Nothing
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' GENERATED ALWAYS means the database supplies every value for this column
                        ' and starts at its own value, since no seed is passed to this generator.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL GENERATED ALWAYS AS IDENTITY,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", fld.FieldName))
                    End If
                End If
            Next
            ' The key clause is unnamed, and it lists the flagged primary-key fields in the order
            ' they appear in fields.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print {0}""{1}"" created;", tbl, name))
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                End If
                sb.AppendLine()
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes a PostgreSQL script in which the schema, drop and create statements are all
        ''' guarded with IF EXISTS or IF NOT EXISTS. Rerunning it therefore does not fail just
        ''' because an object is present or missing.
        ''' </summary>
        Public Shared Function GenerateCreateTablePostgreSQL(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = """" & schema & """."
            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    ' With IF NOT EXISTS, an existing schema is left as it is instead of raising
                    ' an error.
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA IF NOT EXISTS ""{0}"";", schema))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
                    sb.AppendLine()
                End If
            End If

            If isTableOnly = False AndAlso isNewTable = False Then
                ' IF EXISTS lets the drop succeed even when the table does not exist yet.
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE IF EXISTS {0}""{1}"";", tbl, name))
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped;", tbl, name))
                sb.AppendLine()
            End If

            ' Because of IF NOT EXISTS, if a table with this name still exists, for example in
            ' table-only mode where no drop is written, the statement leaves that table unchanged.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE IF NOT EXISTS {0}""{1}"" (", tbl, name))
            Dim createUuidFieldQuery As String = Nothing
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' Identity, row-guid and primary-key fields all produce the same NOT NULL
                        ' line here. No generation clause is added, so any generated value has to
                        ' come from the DataType text supplied with the field.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", fld.FieldName, fld.DataType))
                    End If
                    If fld.IsPrimaryKey Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", fld.FieldName))
                    End If
                End If
            Next
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" created;", tbl, name))
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                End If
                sb.AppendLine()
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes an SQLite script with bracket quoting and no schema support. It makes two passes
        ''' over fields: the first counts and collects the primary keys, and the second writes the
        ''' columns. The key count decides whether the key is declared inline on a column or as a
        ''' table constraint.
        ''' </summary>
        Public Shared Function GenerateCreateTableSqlite(ByVal name As String, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            'https://sqlite.org/autoinc.html
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE [{0}];", name))
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] dropped;", name))
                sb.AppendLine()
            End If
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE [{0}] (", name))
            Dim countPK As Integer = 0
            ' This first pass does not check FieldName, so every field flagged as a primary key is
            ' counted, even one with an empty name.
            For Each fld As IDbCreateTableFieldInfo In fields
                If fld.IsPrimaryKey Then
                    countPK += 1
                    If pk.Length > 0 Then pk.Append(", ")
                    pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", fld.FieldName))
                End If
            Next
            Dim tpk As String
            ' With exactly one key field, "PRIMARY KEY " is written inline on that field's column,
            ' for example "[Id] INTEGER PRIMARY KEY NOT NULL". With zero or several key fields,
            ' tpk is Nothing and adds no text.
            If countPK = 1 Then tpk = "PRIMARY KEY " Else tpk = Nothing
            ' Row-guid fields have no branch of their own here. One that is not an identity or
            ' primary key is written as an ordinary NULL column.
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' Both identity and primary-key fields receive tpk. When there is a single
                        ' key, an identity field that is not itself flagged as a key still gets
                        ' PRIMARY KEY inline.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} {2}NOT NULL,", fld.FieldName, fld.DataType, tpk))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} {2}NOT NULL,", fld.FieldName, fld.DataType, tpk))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", fld.FieldName, fld.DataType))
                    End If
                End If
            Next
            ' Only a composite key (two or more fields) needs a table constraint. The comma on the
            ' last column line then stays in place, because the constraint line follows it.
            If countPK > 1 Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{0}] PRIMARY KEY ({1})", name, pk.ToString))
            Else
                ' Removes the trailing comma of the last column line, before the line break that
                ' AppendLine wrote, when no table constraint follows.
                sb.Remove(sb.Length - Environment.NewLine.Length - 1, 1)
            End If
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] created;", name))
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes a Snowflake script with double-quoted identifiers and "--" progress comments.
        ''' Identity columns use IDENTITY(1,1), so the seed plays no part.
        ''' </summary>
        Public Shared Function GenerateCreateTableSnowflake(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal isTableOnly As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
            If fields Is Nothing Then Throw New ArgumentNullException("fields")
            Dim sb As New Text.StringBuilder
            Dim pk As New Text.StringBuilder
            Dim tbl As String
            If String.IsNullOrEmpty(schema) Then tbl = Nothing Else tbl = """" & schema & """."
            If isTableOnly = False Then
                If isNewSchema = True AndAlso Not String.IsNullOrEmpty(schema) Then
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
                    sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created", schema))
                    sb.AppendLine()
                End If
            End If

            If isTableOnly = False AndAlso isNewTable = False Then
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", tbl, name))
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped", tbl, name))
                sb.AppendLine()
            End If

            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", tbl, name))
            Dim createUuidFieldQuery As String = Nothing
            For Each fld As IDbCreateTableFieldInfo In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    If fld.IsIdentity Then
                        ' The identity always starts at 1 and increments by 1, whatever seed the
                        ' caller holds.
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} IDENTITY(1,1) NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsRowGuidCol Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    ElseIf fld.IsPrimaryKey Then
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fld.FieldName, fld.DataType))
                    Else
                        sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", fld.FieldName, fld.DataType))
                    End If
                    ' Unlike the other generators, an identity field always joins the key list
                    ' here, even when it is not flagged as a primary key. For example, an identity
                    ' field ID plus a key field CODE gives PRIMARY KEY ("ID", "CODE").
                    If fld.IsPrimaryKey OrElse fld.IsIdentity Then
                        If pk.Length > 0 Then pk.Append(", ")
                        pk.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", fld.FieldName))
                    End If
                End If
            Next
            ' The constraint name is written without quotes, for example PK_Orders, while the
            ' table and columns stay quoted.
            sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT PK_{0} PRIMARY KEY ({1})", name, pk.ToString))
            sb.AppendLine(");")
            If isTableOnly = False Then
                sb.AppendLine()
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print {0}""{1}"" created", tbl, name))
                If Not createUuidFieldQuery Is Nothing Then
                    sb.AppendLine(createUuidFieldQuery)
                End If
                sb.AppendLine()
            End If
            Return sb.ToString
        End Function
    End Class
End Namespace
