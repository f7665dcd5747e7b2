' Generates a CREATE TABLE script from a delimited text file. Make parses the file, applies the
' format file, cleans the values, lets GetFields build column definitions, optionally recases the
' names and writes the SQL for the target table. GetFields makes one definition per kept column,
' then settles the primary key and identity flags, and inserts a new integer identity key column
' first when no single key results. GetDbType maps a .NET type to the server's column type name,
' including for that added column.
Imports Galtario.Data.DbCore
Imports Galtario.Data.QueryBuilders
Imports Galtario.Helpers

Namespace gsqlcmd

Partial Public NotInheritable Class MakeCreate

    ''' <summary>
    ''' Private constructor; every member shown is Shared and called through the type.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Matches the type's full name text, so only System.DateTime, System.Int32, System.Int64 and
    ''' System.Double get specific types; anything else, nullable wrappers included, gets the
    ''' server's 255-character string type. Example: Oracle with System.Int64 gives NUMBER, while
    ''' PostgreSQL, or any server with no case here, gives varchar(255) without reading t.
    ''' </summary>
    Friend Shared Function GetDbType(ByVal server As Galtario.Data.DbCore.DbServer, ByVal t As Type) As String
        Dim result = "varchar(255)"
        Select Case server.ServerType
            ' SQL Server and SQL Server CE share one mapping, with nvarchar for strings.
            Case DbServerType.SqlServer, DbServerType.SqlServerCE
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "datetime"
                    Case "System.Int32"
                        result = "int"
                    Case "System.Int64"
                        result = "bigint"
                    Case "System.Double"
                        result = "float"
                    Case Else
                        result = "nvarchar(255)"
                End Select
            Case DbServerType.MySQL
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "datetime"
                    Case "System.Int32"
                        result = "int"
                    Case "System.Int64"
                        result = "bigint"
                    Case "System.Double"
                        result = "double"
                    Case Else
                        result = "varchar(255)"
                End Select
            Case DbServerType.Oracle
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "TIMESTAMP(0)"
                    Case "System.Int32"
                        result = "NUMBER"
                    Case "System.Int64"
                        result = "NUMBER"
                    Case "System.Double"
                        result = "BINARY_DOUBLE"
                    Case Else
                        result = "VARCHAR2(255)"
                End Select
            Case DbServerType.DB2
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "TIMESTAMP(0)"
                    Case "System.Int32"
                        result = "INTEGER"
                    Case "System.Int64"
                        result = "BIGINT"
                    Case "System.Double"
                        result = "DOUBLE"
                    Case Else
                        result = "VARCHAR(255)"
                End Select
            Case DbServerType.NuoDB
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "timestamp"
                    Case "System.Int32"
                        result = "int"
                    Case "System.Int64"
                        result = "bigint"
                    Case "System.Double"
                        result = "double"
                    Case Else
                        result = "varchar(255)"
                End Select
            Case DbServerType.SQLite
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "datetime"
                    Case "System.Int32"
                        result = "integer"
                    Case "System.Int64"
                        result = "integer"
                    Case "System.Double"
                        result = "float"
                    Case Else
                        result = "varchar(255)"
                End Select
            Case DbServerType.Snowflake
                Select Case t.ToString()
                    Case "System.DateTime"
                        result = "datetime"
                    Case "System.Int32"
                        result = "int"
                    Case "System.Int64"
                        result = "bigint"
                    Case "System.Double"
                        result = "double"
                    Case Else
                        result = "varchar(255)"
                End Select
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Picks the casing for an added key column from the existing names. A non-empty name counts as
    ''' upper when it equals its ToUpper form (so 123 counts as upper), else as lower when it equals
    ''' its ToLower form, else as mixed. Examples: NAME with Price gives ID, name with Price gives
    ''' Id, Name alone gives ID, and name alone or no names gives id.
    ''' </summary>
    Private Shared Function GetIdColumnName(ByVal fields As List(Of DbCreateTableFieldInfo)) As String
        Dim hasMixedCase As Boolean = False
        Dim hasUpper As Boolean = False
        Dim hasLower As Boolean = False
        For Each field In fields
            If String.IsNullOrEmpty(field.FieldName) Then Continue For
            If field.FieldName.ToUpper() = field.FieldName Then
                hasUpper = True
            ElseIf field.FieldName.ToLower() = field.FieldName Then
                hasLower = True
            Else
                hasMixedCase = True
            End If
        Next
        If hasMixedCase Then
            If hasUpper Then Return "ID"
            If hasLower Then Return "Id"
            Return "ID"
        End If
        If hasUpper Then Return "ID"
        Return "id"
    End Function

    ''' <summary>
    ''' Gets the list of fields
    ''' </summary>
    ''' <param name="csv">Source data file</param>
    ''' <param name="server">Target server</param>
    ''' <param name="fields">Resulting list</param>
    ''' <param name="keyFields">Column names for key fields</param>
    Friend Shared Sub GetFields(ByVal csv As Galtario.Data.Converters.Parsers.CsvData, ByVal server As Galtario.Data.DbCore.DbServer, ByVal fields As List(Of DbCreateTableFieldInfo), ByVal keyFields As ISet(Of String))
        Dim data As Galtario.Data.Converters.Parsers.CsvData = csv
        Dim arr As Object(,) = data.Data
        Dim names As IList(Of String) = data.FieldNames
        Dim skippedColumns As ISet(Of String) = data.SkippedColumns
        Dim fieldColumns As IDictionary(Of String, Integer) = data.FieldColumns

        ' Each name not in SkippedColumns becomes one definition, handed to GetField with its
        ' index from FieldColumns, so fields keeps the file's column order minus the skipped
        ' columns.
        For i = 0 To names.Count - 1
            Dim name As String = csv.FieldNames(i)
            If skippedColumns.Contains(name) Then Continue For
            Dim field As DbCreateTableFieldInfo = New DbCreateTableFieldInfo With {.FieldName = name}
            GetField(arr, server, field, fieldColumns(name), keyFields)
            fields.Add(field)
        Next

        ' With no columns, no key reconciling happens and no key column is added.
        If fields.Count = 0 Then Return

        ' check for primary keys and dev columns
        Dim pkCount = 0
        Dim identityCount = 0
        For i = 0 To fields.Count - 1
            Dim field = fields(i)
            ' A _RowNum column, in any letter case, never counts as a key or an identity.
            If String.Equals(field.FieldName, "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                field.IsPrimaryKey = False
                field.IsIdentity = False
            End If
            If field.IsPrimaryKey Then
                pkCount += 1
            End If
            If field.IsIdentity Then
                identityCount += 1
            End If
        Next

        ' if mistake with identity and PK
        If identityCount > 1 AndAlso keyFields Is Nothing Then
            ' Without caller key fields, the first identity column becomes the key, later identity
            ' columns lose their identity and then their key flag, and other keys are cleared.
            ' Example: A identity, B key, C identity and key end as A identity and key, with B and
            ' C plain; the forced counts then pass the single-key check.
            Dim isKeyGiven As Boolean = False
            For i = 0 To fields.Count - 1
                Dim field = fields(i)
                If field.IsIdentity Then
                    If isKeyGiven Then
                        field.IsIdentity = False
                    Else
                        field.IsPrimaryKey = True
                        isKeyGiven = True
                    End If
                End If
                If Not field.IsIdentity AndAlso field.IsPrimaryKey Then
                    field.IsPrimaryKey = False
                End If
            Next
            identityCount = 1
            pkCount = 1
        End If

        ' check number of primary keys and identities
        If keyFields IsNot Nothing AndAlso keyFields.Count = pkCount Then
            ' Caller key fields are accepted when the key count matches; the names themselves are
            ' not compared.
            Return
        End If
        If keyFields Is Nothing AndAlso pkCount = 1 AndAlso identityCount = 1 Then
            Return
        End If
        ' A single primary key is kept whatever the identity count.
        If pkCount = 1 Then
            Return
        End If
        ' With zero or several keys, only the sole identity column may stay a key; if no column
        ' was a key, none is added.
        If identityCount = 1 Then
            For i = 0 To fields.Count - 1
                Dim field = fields(i)
                If field.IsPrimaryKey AndAlso Not field.IsIdentity Then
                    field.IsPrimaryKey = False
                End If
            Next
            Return
        End If
        ' Caller key fields, several keys and no identity: only the first key in column order
        ' stays.
        If keyFields IsNot Nothing AndAlso pkCount > 0 AndAlso identityCount = 0 Then
            Dim isPkFound As Boolean = False
            For i = 0 To fields.Count - 1
                Dim field = fields(i)
                If field.IsPrimaryKey AndAlso Not isPkFound Then
                    isPkFound = True
                ElseIf field.IsPrimaryKey Then
                    field.IsPrimaryKey = False
                End If
            Next
            Return
        End If
        ' Here at least two columns are identities: the first key with identity stays, every other
        ' key loses both flags, and if no key has identity all keys are cleared.
        If keyFields IsNot Nothing AndAlso pkCount > 0 Then
            Dim isPkGiven As Boolean = False
            For i = 0 To fields.Count - 1
                Dim field = fields(i)
                If field.IsPrimaryKey AndAlso field.IsIdentity AndAlso Not isPkGiven Then
                    isPkGiven = True
                ElseIf field.IsPrimaryKey Then
                    field.IsPrimaryKey = False
                    field.IsIdentity = False
                End If
            Next
            Return
        End If
        ' The remaining paths lack a usable key, so a new identity column is added, named by
        ' GetIdColumnName or by the sole caller key field.
        Dim idName As String = GetIdColumnName(fields)
        If keyFields IsNot Nothing AndAlso keyFields.Count = 1 Then
            ' ISet has no indexer, so the loop reads its only element.
            For Each name As String In keyFields
                idName = name
            Next
        End If
        ' Existing keys are cleared so the inserted first column is the only key.
        If pkCount > 0 Then
            For i = 0 To fields.Count - 1
                Dim field = fields(i)
                If field.IsPrimaryKey Then field.IsPrimaryKey = False
            Next
        End If
        Dim idColumn = New DbCreateTableFieldInfo With {
                    .FieldName = idName,
                    .SystemType = GetType(Integer),
                    .IsPrimaryKey = True,
                    .IsIdentity = True}
        ' For Integer this gives int for SQL Server, NUMBER for Oracle and varchar(255) for an
        ' unlisted server.
        idColumn.DataType = GetDbType(server, idColumn.SystemType)
        fields.Insert(0, idColumn)

    End Sub

    Friend Shared Sub Make(ByVal srcFileName As String, ByVal outFileName As String, ByVal p As CommandLineParameters)
        Dim chars As String = CommandLine.ReadAllText(srcFileName, p.InputEncoding)
        Dim data = New Galtario.Data.Converters.Parsers.CsvData(chars, p.ParserParameters)
        ' A failed format file throws InvalidOperationException naming the source (CSV when
        ' srcFileName is Nothing), the row count from the array's first dimension, the format file
        ' and the field count.
        If Not data.ApplyFormatFile(p.FormatFile, p.InputEncoding) Then
            Throw New InvalidOperationException(
                String.Format(
                    Globalization.CultureInfo.InvariantCulture,
                    My.Resources.Resources.BadFormatFile,
                    If(srcFileName Is Nothing, "CSV", srcFileName),
                    data.Data.GetLength(0),
                    p.FormatFile,
                    data.FieldNames.Count))
        End If
        ' Values are cleaned with the input date format before GetFields reads the same array.
        Galtario.Data.Converters.Parsers.DataCleaner.CleanArray(data.Data, p.InputDateFormat, Nothing, Nothing)
        Dim fields = New List(Of DbCreateTableFieldInfo)
        ' One server drives both the column types chosen in GetFields and the generated SQL.
        Dim server = p.ServerOrDefault
        GetFields(data, server, fields, p.KeyFields)

        ' True uppercases, False lowercases and Nothing leaves names unchanged; empty names are
        ' passed over. This runs after GetFields, so an added key column is recased too, e.g. Id
        ' becomes ID.
        If p.NameCase.HasValue Then
            For Each item In fields
                If String.IsNullOrEmpty(item.FieldName) Then
                ElseIf p.NameCase Then
                    item.FieldName = item.FieldName.ToUpper()
                Else
                    item.FieldName = item.FieldName.ToLower()
                End If
            Next
        End If

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' p.Table may carry a schema part, which is split off here. Without it the table is named
        ' after the input file, as make does.
        Galtario.Data.SqlHelper.NameParser.ParseQueryObject(If(String.IsNullOrEmpty(p.Table), IO.Path.GetFileNameWithoutExtension(srcFileName), p.Table), schema, name)

        Dim query = DbQueryBuilderCreateTable.GenerateCreateTableSql(server, schema, name, False, True, fields, 0)

        CommandLine.WriteAllText(outFileName, query, p.OutputEncoding)
    End Sub

End Class

End Namespace
