' Builds per-row SQL text (insert, update, delete, and an insert-or-update pair) from a
' two-dimensional data array and a list of field descriptors. InitializeFields turns table column
' metadata into DbQueryBuilderField entries, choosing each field's value source (data column,
' fixed value, row number or skip) and its insert, update and where roles.
' GenerateSqlMergeTemplates turns those roles into composite-format templates once, which
' BuildMergeQueries then fills for each row. BuildInsertQuery, BuildUpdateQuery and
' BuildDeleteQuery read the same field list but take format strings from the caller. The formatted
' text "NULL" is treated throughout as a missing value, and it drives most clause decisions.
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders

  Friend NotInheritable Class DbQueryBuilderRowTable

    ''' <summary>
    ''' Private constructor, so the class is only used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Appends one DbQueryBuilderField to the caller's list for every table field, skipped ones
    ''' included, in table order. loadedFieldColumns and values may be Nothing. insertIdentity
    ''' decides whether identity columns are inserted.
    ''' </summary>
    Friend Shared Sub InitializeFields(ByVal server As DbServer, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), loadedFieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), insertIdentity As Boolean, ByVal fields As IList(Of DbQueryBuilderField))
      If server Is Nothing Then Throw New ArgumentNullException("server")
      If fields Is Nothing Then Throw New ArgumentNullException("fields")
      If tableFields Is Nothing Then Throw New ArgumentNullException("tableFields")
      If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")


      ' Primary keys become updatable only when loaded columns exist, because the original key
      ' value is needed to find the row.
      Dim isLoadedFieldColumnsExist As Boolean = (loadedFieldColumns IsNot Nothing)
      Dim isInsertFieldExist As Boolean = False
      Dim isWhereFieldExist As Boolean = False

      For Each tableField As IDbQueryBuilderField In tableFields
        Dim field As New DbQueryBuilderField(server, tableField.Name)
        ' The field is added before any skip decision, so the list stays aligned with tableFields
        ' and skipped entries are only flagged.
        fields.Add(field)

        field.SqlName = server.GetCanonicColumnName(tableField.Name)
        field.DataTypeProperties = tableField.DataTypeProperties

        If server.ServerType = DbServerType.PostgreSQL Then
          ' The doubled braces survive as placeholders, giving "{1}::type AS {0}". For type
          ' integer, SqlName id and value 5, BuildMergeQueries later produces "5::integer AS id".
          field.ValueFormat = String.Format(CultureInfo.InvariantCulture, "{{1}}::{0} AS {{0}}", field.DataTypeProperties.DataType)
        End If

        field.IsPrimaryKey = tableField.IsPrimaryKey
        field.IsIdentity = tableField.IsIdentity
        field.IsNullable = tableField.IsNullable
        field.ColumnDefault = tableField.ColumnDefault

        Dim loadedColumn As Integer
        ' When the name is not found, LoadedColumn keeps its current value. Later code treats
        ' values below 1 as having no loaded column.
        If loadedFieldColumns IsNot Nothing AndAlso loadedFieldColumns.TryGetValue(tableField.Name, loadedColumn) Then field.LoadedColumn = loadedColumn

        ' TableColumn encoding: an index of 0 or more points into the data array, -1 means a fixed
        ' value from values, and -2 means the row number.
        field.TableColumn = -1
        Dim value As Object = Nothing
        Dim tableColumn As Integer

        ' The order here sets the priority: a data column wins over a fixed value, and a fixed
        ' value wins over the rownum fallback. A field named rownum that has a data column is
        ' therefore read from the data.
        If fieldColumns.TryGetValue(tableField.Name, tableColumn) Then
          field.TableColumn = tableColumn
        ElseIf values IsNot Nothing AndAlso values.TryGetValue(tableField.Name, value) Then
          field.Value = value
          field.CommonSQLValue = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable)
        ElseIf String.Equals(tableField.Name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tableField.Name, "rownum2", StringComparison.OrdinalIgnoreCase) Then
          ' Builders replace -2 with tableRow - 1. Where CommonSQLValue is used instead (update
          ' and delete conditions), the value is "NULL".
          field.TableColumn = -2
          field.CommonSQLValue = "NULL"
        Else
          ' Continue For leaves the role flags unset, so skipped fields take no part in any
          ' generated clause.
          field.IsSkipField = True
          Continue For
        End If

        Dim isReadOnly As Boolean = False
        If field.DataTypeProperties IsNot Nothing Then
          ' A column whose type cannot be represented is skipped even when the data has a column
          ' for it.
          If field.DataTypeProperties.ExcelType = DbExcelType.NotSupported Then
            field.IsSkipField = True
            Continue For

          End If
          isReadOnly = field.DataTypeProperties.IsReadOnly
        End If

        ' Identity columns always take part in matching but are never updated. They are inserted
        ' only when the caller asks for it.
        If field.IsIdentity Then
          field.IsInsertField = insertIdentity AndAlso Not field.IsSkipField
          field.IsUpdateField = False
          field.IsWhereField = True
        ElseIf field.IsPrimaryKey Then
          field.IsInsertField = True
          field.IsUpdateField = isLoadedFieldColumnsExist AndAlso Not isReadOnly
          field.IsWhereField = True
          ' IsRequired makes BuildMergeQueries produce no commands for a row whose key is NULL.
          field.IsRequired = Not field.IsSkipField AndAlso Not field.IsNullable
          ' A GUID is generated for an empty key cell only when the database has no default for
          ' the column. GUID-typed keys qualify directly, and other keys qualify through their
          ' declared SQL type.
          If field.DataTypeProperties.ExcelType = DbExcelType.Guid Then
            If String.IsNullOrEmpty(tableField.ColumnDefault) Then field.IsInsertGuid = True
          ElseIf IsGuidSuitable(tableField.DataType, tableField.MaxLength, server.ServerType) Then
            If String.IsNullOrEmpty(tableField.ColumnDefault) Then field.IsInsertGuid = True
          End If
        Else
          field.IsInsertField = Not tableField.IsComputed AndAlso Not isReadOnly
          field.IsUpdateField = Not tableField.IsComputed AndAlso Not isReadOnly
        End If

        ' DoNotSave overrides the insert and update roles chosen above but keeps the where role.
        If tableField.DoNotSave Then
          field.IsInsertField = False
          field.IsUpdateField = False
        End If

        If field.IsInsertField Then isInsertFieldExist = True
        If field.IsWhereField Then isWhereFieldExist = True

      Next

      ' Fallback for tables with no identity or key columns: if something is insertable and loaded
      ' data exists, every field with a loaded column above 0 becomes a match condition, so rows
      ' can still be located.
      If Not isInsertFieldExist Then Return
      If isWhereFieldExist Then Return
      If loadedFieldColumns Is Nothing Then Return
      For Each field In fields
        If field.LoadedColumn > 0 Then field.IsWhereField = True
      Next

    End Sub

    ''' <summary>
    ''' Tells whether a column's SQL type can store a GUID on the given server. SQL Server types
    ''' match by name alone. Other servers also need a length, for example Oracle RAW(16) or
    ''' CHAR(36). PostgreSQL and any unlisted server return False.
    ''' </summary>
    Public Shared Function IsGuidSuitable(ByVal dataType As String, maxLength As Long?, serverType As DbServerType) As Boolean
      Select Case serverType
        Case DbServerType.SqlServer, DbServerType.SqlServerCE
          Return String.Equals(dataType, "uniqueidentifier", StringComparison.OrdinalIgnoreCase)
      End Select

      ' Every remaining server check compares a length, so a missing length can never match.
      If Not maxLength.HasValue Then Return False

      Select Case serverType
        Case DbServerType.Oracle
          ' AndAlso binds tighter than OrElse, so this reads as (RAW with length 16) or (CHAR with
          ' length 36).
          Return String.Equals(dataType, "RAW", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 16 OrElse
          String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
        Case DbServerType.DB2
          Return String.Equals(dataType, "CHARACTER", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
        Case DbServerType.MySQL
          Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
        Case DbServerType.NuoDB
          Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
        Case DbServerType.Snowflake
          Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
        Case DbServerType.SQLite
          Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36
      End Select

      Return False

    End Function

    ''' <summary>
    ''' The exact text "&lt;...&gt;" marks a cell whose content was not loaded. Builders skip such
    ''' cells so the stored value is left untouched.
    ''' </summary>
    Public Shared Function IsLongTextValue(value As Object) As Boolean
      If value Is Nothing Then Return False
      Dim textValue As String = TryCast(value, String)
      If textValue Is Nothing Then Return False
      Return textValue = "<...>"
    End Function


    ''' <summary>
    ''' Produces the insert template, and the update template when isUpdateGenerated is set. Insert
    ''' placeholders: {0} is a one-row SELECT of literal values, {1} the insert column list and {2}
    ''' the insert value list. When updates are not generated, {3} holds the join conditions and {4}
    ''' the column tested for IS NULL. When updates are generated, the join conditions are fixed
    ''' here and the update template gets {0} for the SET list and {1} for its conditions.
    ''' </summary>
    Friend Shared Sub GenerateSqlMergeTemplates(ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IList(Of DbQueryBuilderField), isUpdateGenerated As Boolean, ByRef insertCommandFormat As String, ByRef updateCommandFormat As String)
      If server Is Nothing Then Throw New ArgumentNullException("server")
      If fields Is Nothing Then Throw New ArgumentNullException("fields")

      Dim defaultInsertCommandFormat As New StringBuilder
      Dim defaultUpdateCommandFormat As New StringBuilder
      Dim selectClauseFields As New StringBuilder
      Dim whereClause As New StringBuilder
      Dim whereClauseField As String = Nothing
      Dim insertClauseField As New StringBuilder
      Dim valuesClauseField As New StringBuilder
      Dim isDefaultValueExist As Boolean = False

      For Each field In fields
        If field.IsSkipField Then Continue For

        If field.IsInsertField Then
          If insertClauseField.Length > 0 Then insertClauseField.Append(", ")
          insertClauseField.Append(field.SqlName)

          If valuesClauseField.Length > 0 Then valuesClauseField.Append(", ")
          valuesClauseField.AppendFormat("s.{0}", field.SqlName)

          ' A NOT NULL column with a database default, other than a key, needs the outer SELECT.
          ' That SELECT lets a row leave the column out so the default applies.
          If Not field.IsNullable AndAlso Not String.IsNullOrEmpty(field.ColumnDefault) _
            AndAlso Not field.IsPrimaryKey AndAlso Not field.IsIdentity Then isDefaultValueExist = True
        End If

        If field.IsInsertField OrElse field.IsWhereField Then
          If selectClauseFields.Length > 0 Then selectClauseFields.Append(", ")
          selectClauseFields.AppendFormat("s.{0}", field.SqlName)

          ' A where-only column is selected for the join but must not be inserted, so the outer
          ' SELECT {2} is needed to drop it.
          If Not field.IsInsertField Then isDefaultValueExist = True
        End If

        If field.IsWhereField Then
          ' The first where column is used in the anti-join test, because an unmatched LEFT OUTER
          ' JOIN row has NULL in every t column.
          If whereClause.Length = 0 Then whereClauseField = field.SqlName
          If whereClause.Length > 0 Then whereClause.Append(" AND ")
          If field.IsNullable Then
            ' In SQL, NULL = NULL is not true, so nullable keys also match when both sides are
            ' NULL.
            whereClause.AppendFormat("(t.{0} = s.{0} OR t.{0} IS NULL AND s.{0} IS NULL)", field.SqlName)
          Else
            whereClause.AppendFormat("t.{0} = s.{0}", field.SqlName)
          End If
        End If

      Next

      ' if any field has default constraint then:
      '      MERGE command does not support default constraint (throws: "ERROR_INCORRECT_SYNTAX: The incorrect syntax was encountered while executing the MERGE statement")
      '      ON DUPLICATE KEY UPDATE do not detect constraint conflict and insert default value in fields that are not updated

      ' dealing with default constraints in INSERT:
      '      LEFT OUTER JOIN SELECT sub-query will be generated
      '      primary key comparison will be used (not all the fields from constraint)

      defaultInsertCommandFormat.AppendFormat(CultureInfo.InvariantCulture, "INSERT INTO {0}", queryObject)
      defaultInsertCommandFormat.Append(" ({1})")

      ' With defaults the shape is: INSERT INTO T ({1}) SELECT {2} FROM ( SELECT s.a, s.b FROM
      ' ({0}) s LEFT OUTER JOIN T t ON ... WHERE t.a IS NULL) s; without defaults the outer SELECT
      ' and its closing ") s" are left out.
      If isDefaultValueExist Then defaultInsertCommandFormat.Append(" SELECT {2} FROM (")

      defaultInsertCommandFormat.Append(" SELECT ")
      defaultInsertCommandFormat.Append(selectClauseFields)
      defaultInsertCommandFormat.Append(" FROM")
      defaultInsertCommandFormat.Append(" (")
      defaultInsertCommandFormat.Append("{0}")
      ' These servers need a dummy table before a SELECT with no FROM is valid.
      Select Case server.ServerType
        Case DbServerType.Oracle, DbServerType.NuoDB
          defaultInsertCommandFormat.Append(" FROM DUAL")
        Case DbServerType.DB2
          defaultInsertCommandFormat.Append(" FROM SYSIBM.SYSDUMMY1")
      End Select

      defaultInsertCommandFormat.Append(") s")

      defaultInsertCommandFormat.AppendFormat(" LEFT OUTER JOIN {0} t ON ", queryObject)
      If Not isUpdateGenerated Then
        defaultInsertCommandFormat.Append("{3}")
      Else
        defaultInsertCommandFormat.Append(whereClause)
      End If

      defaultInsertCommandFormat.Append(" WHERE")
      If Not isUpdateGenerated Then
        defaultInsertCommandFormat.Append(" t.{4} IS NULL")
      Else
        defaultInsertCommandFormat.AppendFormat(" t.{0} IS NULL", whereClauseField)
      End If

      If isDefaultValueExist Then defaultInsertCommandFormat.Append(") s")

      defaultInsertCommandFormat.AppendLine(";")

      insertCommandFormat = defaultInsertCommandFormat.ToString()

      ' When updates are not generated, updateCommandFormat is not assigned and keeps the caller's
      ' value.
      If Not isUpdateGenerated Then Return

      defaultUpdateCommandFormat.AppendFormat(CultureInfo.InvariantCulture, "UPDATE {0}", queryObject)
      ' AppendLine ends each command with a line break, so several commands can be joined into one
      ' batch.
      defaultUpdateCommandFormat.AppendLine(" SET {0} WHERE {1};")

      updateCommandFormat = defaultUpdateCommandFormat.ToString()

    End Sub

    ''' <summary>
    ''' Fills the merge templates for one data row. inverseArray means the data array is indexed
    ''' column first. On success, insertCommand is set and updateCommand is set when an update
    ''' template exists.
    ''' </summary>
    Friend Shared Sub BuildMergeQueries(ByVal tableData(,) As Object, ByVal tableRow As Integer, ByVal inverseArray As Boolean, culture As CultureInfo, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, ByRef insertCommand As String, ByRef updateCommand As String)

      Dim selectFields As New StringBuilder
      Dim updateFields As New StringBuilder
      Dim updateConditions As New StringBuilder
      Dim insertFields As New StringBuilder
      Dim insertValues As New StringBuilder
      Dim whereConditions As New StringBuilder
      Dim whereConditionsField As String = Nothing
      Dim isWhereFieldNonDefault As Boolean = False
      Dim isIdentityConditionExist As Boolean = False
      Dim sqlValue As String

      ' Detects the outer-SELECT wrapper that GenerateSqlMergeTemplates adds when defaults exist.
      ' The marker always follows "INSERT INTO", so a match is never at index 0.
      Dim hasDefaultConstraint As Boolean = insertCommandFormat.IndexOf(" SELECT {2} FROM (", StringComparison.Ordinal) > 0

      Dim value As Object
      For Each field In fields
        If field.IsSkipField Then Continue For

        If field.TableColumn < 0 Then
          If field.TableColumn = -2 Then
            ' The row number is formatted as tableRow - 1, so tableRow 5 yields 4.
            sqlValue = DbSqlValueHelper.FormatSqlValue(tableRow - 1, field.DataTypeProperties, True)
          Else
            sqlValue = field.CommonSQLValue
          End If
        Else

          If inverseArray Then
            value = tableData(field.TableColumn, tableRow)
          Else
            value = tableData(tableRow, field.TableColumn)
          End If

          ' A placeholder cell drops the field from every clause of this row.
          If IsLongTextValue(value) Then Continue For

          If value Is Nothing AndAlso field.IsInsertGuid Then value = Guid.NewGuid()

          sqlValue = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable, culture)
          ' Tracks whether any data cell has a value. If all data cells are NULL, no commands are
          ' produced.
          If Not String.Equals(sqlValue, "NULL", StringComparison.Ordinal) Then isWhereFieldNonDefault = True

        End If

        Dim isNullValue As Boolean = String.Equals(sqlValue, "NULL", StringComparison.Ordinal)
        ' A required key that is NULL makes the row produce no commands.
        If field.IsRequired AndAlso isNullValue Then Return

        If field.IsInsertField Then
          ' With the default-constraint wrapper, a NULL in a NOT NULL column is left out so the
          ' database default fills it. Nullable columns are always listed.
          If Not (hasDefaultConstraint AndAlso isNullValue) OrElse field.IsNullable Then
            If insertFields.Length > 0 Then insertFields.Append(", ")
            insertFields.Append(field.SqlName)

            If insertValues.Length > 0 Then insertValues.Append(", ")
            insertValues.AppendFormat("s.{0}", field.SqlName)
          End If
        End If

        If field.IsInsertField OrElse field.IsWhereField Then
          If selectFields.Length = 0 Then
            selectFields.Append("SELECT ")
          Else
            selectFields.Append(", ")
          End If

          If field.ValueFormat Is Nothing Then
            selectFields.AppendFormat(CultureInfo.InvariantCulture, "{1} AS {0}", field.SqlName, sqlValue)
          Else
            selectFields.AppendFormat(CultureInfo.InvariantCulture, field.ValueFormat, field.SqlName, sqlValue)
          End If

        End If


        If field.IsWhereField Then
          If whereConditions.Length > 0 Then whereConditions.Append(" AND ")
          If isNullValue Then
            ' A NULL where value matches only rows where both sides are NULL. The first non-NULL
            ' where column becomes {4} for the anti-join test.
            whereConditions.AppendFormat("t.{0} IS NULL AND s.{0} IS NULL", field.SqlName)
          Else
            whereConditions.AppendFormat("t.{0} = s.{0}", field.SqlName)
            If whereConditionsField Is Nothing Then whereConditionsField = field.SqlName
          End If
        End If

        ' An empty cell never overwrites a NOT NULL column with NULL.
        If field.IsUpdateField AndAlso (field.IsNullable OrElse Not isNullValue) Then
          If updateFields.Length > 0 Then updateFields.Append(", ")
          updateFields.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", field.SqlName, sqlValue)
        End If

        If field.IsWhereField Then
          ' A NOT NULL where value that is NULL ends the row, except for identity columns. For
          ' identity columns the insert is still built but the update is suppressed, since no row
          ' can be identified.
          If Not field.IsNullable AndAlso isNullValue Then
            If field.IsIdentity Then
              isIdentityConditionExist = True
            Else
              Return
            End If
          End If

          If updateConditions.Length > 0 Then updateConditions.Append(" AND ")
          If isNullValue Then
            updateConditions.AppendFormat(CultureInfo.InvariantCulture, "{0} IS NULL", field.SqlName)
          Else
            updateConditions.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", field.SqlName, sqlValue)
          End If
        End If

      Next

      insertCommand = Nothing
      updateCommand = Nothing

      If Not isWhereFieldNonDefault Then Return

      ' Arguments follow the template placeholders. A template without {3} or {4} ignores the
      ' extra arguments.
      insertCommand = String.Format(CultureInfo.InvariantCulture, insertCommandFormat, selectFields.ToString(), insertFields.ToString(), insertValues.ToString(), whereConditions.ToString(), whereConditionsField)
      If String.IsNullOrEmpty(updateCommandFormat) Then Return

      If isIdentityConditionExist Then Return

      updateCommand = String.Format(CultureInfo.InvariantCulture, updateCommandFormat, updateFields.ToString(), updateConditions.ToString())

    End Sub


    ''' <summary>
    ''' Fills a caller format with {0} for the object, {1} for the columns and {2} for the values.
    ''' NULL values are left out unless insertNulls is set and the column is nullable. Returns
    ''' Nothing when no column remains.
    ''' </summary>
    Friend Shared Function BuildInsertQuery(ByVal tableData(,) As Object, ByVal tableRow As Integer, inverseArray As Boolean, culture As CultureInfo, queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, insertNulls As Boolean) As String
      If tableData Is Nothing Then Throw New ArgumentNullException("tableData")

      Dim selectFields As New StringBuilder
      Dim selectValues As New StringBuilder
      Dim value As Object
      Dim sqlValue As String

      For Each field In fields
        If Not field.IsInsertField Then Continue For

        If field.TableColumn < 0 Then
          If field.TableColumn = -2 Then
            sqlValue = DbSqlValueHelper.FormatSqlValue(tableRow - 1, field.DataTypeProperties, True)
          Else
            sqlValue = field.CommonSQLValue
          End If
        Else
          If inverseArray Then
            value = tableData(field.TableColumn, tableRow)
          Else
            value = tableData(tableRow, field.TableColumn)
          End If

          If IsLongTextValue(value) Then Continue For

          If value Is Nothing AndAlso field.IsInsertGuid Then value = Guid.NewGuid()

          sqlValue = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable, culture)
        End If

        ' Reads as: the value is not NULL, or (insertNulls and the column is nullable).
        If Not String.Equals(sqlValue, "NULL", StringComparison.Ordinal) OrElse insertNulls AndAlso field.IsNullable Then
          If selectFields.Length > 0 Then
            selectFields.Append(", ")
            selectValues.Append(", ")
          End If

          selectFields.Append(field.SqlName)
          selectValues.Append(sqlValue)
        End If

      Next

      If selectFields.Length = 0 Then Return Nothing

      Return String.Format(CultureInfo.InvariantCulture, insertCommandFormat, queryObject, selectFields.ToString(), selectValues.ToString())

    End Function


    ''' <summary>
    ''' Compares each current value with its loaded original and sets only the changed columns.
    ''' Conditions use original values, so an edited key still finds the old row. Without loaded
    ''' data, current values are used instead. Loaded data is always indexed row first. The format
    ''' takes {0} object, {1} SET list and {2} conditions.
    ''' </summary>
    Friend Shared Function BuildUpdateQuery(ByVal tableData(,) As Object, ByVal tableRow As Integer, ByVal loadedData(,) As Object, ByVal loadedRow As Integer, inverseArray As Boolean, culture As CultureInfo, queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, insertNulls As Boolean) As String

      Dim updateFields As New StringBuilder
      Dim whereConditions As New StringBuilder
      Dim sqlValue1 As String
      Dim sqlValue2 As String
      Dim value As Object
      Dim isUpdate As Boolean
      Dim isOriginalRowBlank As Boolean = loadedData Is Nothing

      For Each field In fields
        If Not field.IsUpdateField AndAlso Not field.IsWhereField Then Continue For

        If field.TableColumn >= 0 Then
          If inverseArray Then
            value = tableData(field.TableColumn, tableRow)
          Else
            value = tableData(tableRow, field.TableColumn)
          End If
          sqlValue1 = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable, culture)
        Else
          value = Nothing
          sqlValue1 = field.CommonSQLValue
        End If

        ' A field with no loaded column is compared against NULL.
        If loadedData Is Nothing OrElse field.LoadedColumn < 1 Then
          sqlValue2 = "NULL"
        Else
          sqlValue2 = DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.LoadedColumn), field.DataTypeProperties, field.IsNullable, culture)
        End If

        If Not field.IsUpdateField Then
          isUpdate = False
        ElseIf field.LoadedColumn = 0 Then
          isUpdate = Not IsLongTextValue(value)
        ElseIf sqlValue1 = sqlValue2 Then
          isUpdate = False
        Else
          isUpdate = True
        End If

        ' Setting a NOT NULL column to NULL is never emitted.
        If isUpdate AndAlso Not field.IsNullable AndAlso String.Equals(sqlValue1, "NULL", StringComparison.OrdinalIgnoreCase) Then isUpdate = False

        If isUpdate Then
          If updateFields.Length > 0 Then updateFields.Append(", ")
          updateFields.Append(field.SqlName)
          updateFields.Append(" = ")
          updateFields.Append(sqlValue1)
        End If

        If field.IsWhereField Then
          If whereConditions.Length > 0 Then whereConditions.Append(" AND ")
          whereConditions.Append(field.SqlName)
          whereConditions.Append(" = ")
          If isOriginalRowBlank Then
            whereConditions.Append(sqlValue1)
          Else
            whereConditions.Append(sqlValue2)
            ' A NULL original key means the row was not stored when loaded, so an insert is built
            ' instead of an update.
            If field.IsPrimaryKey AndAlso String.Equals(sqlValue2, "NULL", StringComparison.OrdinalIgnoreCase) Then Return BuildInsertQuery(tableData, tableRow, inverseArray, culture, queryObject, fields, insertCommandFormat, insertNulls)
          End If

        End If

      Next

      If updateFields.Length = 0 Then Return Nothing
      If whereConditions.Length = 0 Then Return Nothing

      ' Text replacement turns "code = NULL" into "code IS NULL", because an equality test against
      ' NULL never matches.
      whereConditions.Replace("= NULL", "IS NULL")

      Return String.Format(CultureInfo.InvariantCulture, updateCommandFormat, queryObject, updateFields.ToString(), whereConditions.ToString())
    End Function


    ''' <summary>
    ''' Builds delete conditions from every where field. useTableColumns reads the row through
    ''' TableColumn (honouring inverseArray) and otherwise through LoadedColumn, which is always
    ''' indexed row first. The format takes {0} object and {1} conditions.
    ''' </summary>
    Friend Shared Function BuildDeleteQuery(ByVal loadedData(,) As Object, ByVal loadedRow As Integer, useTableColumns As Boolean, inverseArray As Boolean, culture As CultureInfo, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal deleteCommandFormat As String) As String
      If loadedData Is Nothing Then Throw New ArgumentNullException("loadedData")
      Dim whereConditions As New StringBuilder

      For Each field In fields
        If Not field.IsWhereField Then Continue For

        If whereConditions.Length > 0 Then whereConditions.Append(" AND ")
        whereConditions.Append(field.SqlName)
        whereConditions.Append(" = ")

        If useTableColumns AndAlso field.TableColumn < 0 Then
          ' A fixed value or rownum has no column in the data.
          whereConditions.Append(field.CommonSQLValue)
        ElseIf useTableColumns Then
          If inverseArray Then
            whereConditions.Append(DbSqlValueHelper.FormatSqlValue(loadedData(field.TableColumn, loadedRow), field.DataTypeProperties, field.IsNullable, culture))
          Else
            whereConditions.Append(DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.TableColumn), field.DataTypeProperties, field.IsNullable, culture))
          End If
        Else
          whereConditions.Append(DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.LoadedColumn), field.DataTypeProperties, field.IsNullable, culture))
        End If

      Next

      whereConditions.Replace("= NULL", "IS NULL")

      Return String.Format(CultureInfo.InvariantCulture, deleteCommandFormat, queryObject, whereConditions.ToString())
    End Function

  End Class


End Namespace
