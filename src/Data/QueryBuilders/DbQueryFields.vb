' Turns a field list and a code string into the pieces of a SELECT statement for one database
' object. The constructor indexes the fields by name and splits the code into select, filter and
' sort lists through ParseCode. FixValidationListOrderBy then fills in default columns and sorting
' for validation lists. SelectFieldClause, WhereClause and OrderByClause later render those lists
' as SQL text, with names made canonical by the DbServer taken from the provider.
' SelectFieldClause may set AliasRequired and TableAlias, and OrderByClause may append to the sort
' list, so both change the instance as well as returning text.
Imports System.Text
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders
Friend Class DbQueryFields

    ''' <summary>
    ''' Takes the object as one text; passing Nothing as the name makes the main constructor
    ''' canonicalize it with the one-argument GetCanonicObject.
    ''' </summary>
    Public Sub New(provider As DbProvider, queryObject As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String)
        Me.New(provider, queryObject, Nothing, fields, code, False)
    End Sub

    Public Sub New(provider As DbProvider, schema As String, name As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String)
        Me.New(provider, schema, name, fields, code, False)
    End Sub

    Public Sub New(provider As DbProvider, queryObject As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String, isValidationList As Boolean)
        Me.New(provider, queryObject, Nothing, fields, code, isValidationList)
    End Sub

    Public Sub New(provider As DbProvider, schema As String, name As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String, isValidationList As Boolean)
        Me.Server = provider.Server
        Me._Fields = fields
        Me.QueryObject = If(String.IsNullOrEmpty(name), Server.GetCanonicObject(schema), Server.GetCanonicObject(schema, name))
        Me._IsValidationList = isValidationList
        For Each field As IDbQueryBuilderField In fields
            ' Name lookup ignores case, and a later field with the same name replaces an earlier
            ' one.
            Me.FieldsByName(field.Name) = field
            If field.IsPrimaryKey Then Me._HasPrimaryKey = True
            If field.IsIdentity Then Me._HasIdentity = True
        Next

        ' A code of exactly "*" skips parsing and makes SelectFieldClause list each column
        ' explicitly rather than start from "*".
        If code = "*" Then
            Me.ListFields = True
        Else
            Me.ParseCode(Me.Server, code)
        End If

        ' Runs after parsing because it reads and extends the select and sort lists that ParseCode
        ' just filled.
        FixValidationListOrderBy()
    End Sub

    Private ReadOnly Server As DbServer
    ''' <summary>
    ''' Shared by every instance; OrderByClause reads it to decide whether a SQL Server query with
    ''' no sort fields falls back to sorting by HIERARCHYID columns.
    ''' </summary>
    Friend Shared Property SortSqlServerHierarchyIdByDefault As Boolean
    Friend Property QueryObject As String
    Friend ReadOnly Property Fields As IEnumerable(Of IDbQueryBuilderField)
    Friend ReadOnly Property FieldsByName As New Dictionary(Of String, IDbQueryBuilderField)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Entries are raw field text that may carry an alias; FieldListParser.ParseField splits them
    ''' when they are rendered.
    ''' </summary>
    Friend ReadOnly Property SelectFields As New List(Of String)
    Friend ReadOnly Property WhereFields As New List(Of String)
    ''' <summary>
    ''' Entries are canonical column names, optionally followed by " DESC", ready to join into ORDER
    ''' BY.
    ''' </summary>
    Friend ReadOnly Property OrderByFields As New List(Of String)
    Friend ReadOnly Property IsValidationList As Boolean
    Friend ReadOnly Property HasPrimaryKey As Boolean
    Friend ReadOnly Property HasIdentity As Boolean
    ''' <summary>
    ''' Set by SelectFieldClause when a field's formatted select text must be prefixed with
    ''' TableAlias.
    ''' </summary>
    Friend Property AliasRequired As Boolean
    Friend Property TableAlias As String
    Friend Property ListFields As Boolean

    ''' <summary>
    ''' A leading "+" or "-" marks an ascending or descending sort column that is also selected, "@"
    ''' marks a filter-only column, and any other item is only selected. An empty code, or a parser
    ''' result of Nothing, leaves all three lists empty.
    ''' </summary>
    Private Sub ParseCode(dbServer As DbServer, code As String)
        If String.IsNullOrEmpty(code) Then Exit Sub

        Dim fieldList As IList(Of String) = FieldListParser.GetFields(code)
        If fieldList Is Nothing Then Exit Sub

        Dim orderBySet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Populate _SelectFields, _WhereFields, and _OrderByFields
        For Each field As String In fieldList
            ' The prefix character is read before it is stripped, so c still chooses the branch
            ' below even after field loses it.
            Dim c As Char = field.Chars(0)
            If "+-@".IndexOf(c) >= 0 Then
                ' A prefix with no name after it adds nothing to any list.
                If field.Length = 1 Then
                    Continue For
                End If
                field = field.Substring(1)
            End If

            ' Sort items have no Continue For, so they fall through and are also added to
            ' SelectFields with their alias text intact.
            Select Case c
                Case "+"c, "-"c
                    Dim fieldName As String = Nothing
                    Dim fieldAlias As String = Nothing
                    FieldListParser.ParseField(field, fieldName, fieldAlias)
                    Dim canonicFieldName As String = dbServer.GetCanonicColumnName(fieldName)
                    ' Only the first mention of a column is sorted; for "+Name" followed by
                    ' "-Name", the order list holds just the ascending Name, while both items stay
                    ' in SelectFields.
                    If Not orderBySet.Contains(canonicFieldName) Then
                        orderBySet.Add(canonicFieldName)
                        Me._OrderByFields.Add(canonicFieldName & If(c = "-"c, " DESC", Nothing))
                    End If
                Case "@"c
                    ' Filter columns skip the select list.
                    Me._WhereFields.Add(field)
                    Continue For
            End Select

            Me._SelectFields.Add(field)
        Next
    End Sub

    ''' <summary>
    ''' Applies only to validation lists, which need their third column to lead the sort order. It
    ''' fills in a sort order, or a select list and a sort order, when the code left them empty.
    ''' </summary>
    Private Sub FixValidationListOrderBy()
        If Not IsValidationList Then
            Exit Sub
        End If

        If SelectFields.Count > 0 Then
            If OrderByFields.Count = 0 Then
                ' Walking backwards with Add puts the columns in reverse order: select fields Id,
                ' Name give ORDER BY Name, Id.
                For colNum As Integer = SelectFields.Count - 1 To 0 Step -1
                    Dim selectField As String = Nothing
                    Dim selectFieldAlias As String = Nothing
                    FieldListParser.ParseField(SelectFields(colNum), selectField, selectFieldAlias)
                    Dim canonicFieldName As String = DbServer.GetCanonicColumnName(selectField, Server.ColumnNameFormat)
                    OrderByFields.Add(canonicFieldName)
                Next
            ElseIf SelectFields.Count >= 3 Then
                Dim selectField As String = Nothing
                Dim selectFieldAlias As String = Nothing
                FieldListParser.ParseField(SelectFields(2), selectField, selectFieldAlias)
                Dim canonicFieldName As String = DbServer.GetCanonicColumnName(selectField, Server.ColumnNameFormat)
                ' A match is the bare or canonical name followed by nothing or a space, so "Name
                ' DESC" counts as Name while "NameCode" does not.
                If OrderByFields(0).StartsWith(selectField, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(0).Length = selectField.Length OrElse OrderByFields(0).Chars(selectField.Length) = " "c) Then
                    Exit Sub
                ElseIf OrderByFields(0).StartsWith(canonicFieldName, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(0).Length = canonicFieldName.Length OrElse OrderByFields(0).Chars(canonicFieldName.Length) = " "c) Then
                    Exit Sub
                End If

                ' Inserted without direction, so a descending entry found below is replaced by an
                ' ascending one.
                OrderByFields.Insert(0, canonicFieldName)
                ' Find and remove the old field from the list
                For colNum As Integer = OrderByFields.Count - 1 To 1 Step -1
                    If OrderByFields(colNum).StartsWith(selectField, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(colNum).Length = selectField.Length OrElse OrderByFields(colNum).Chars(selectField.Length) = " "c) Then
                        OrderByFields.RemoveAt(colNum)
                        Exit For
                    ElseIf OrderByFields(colNum).StartsWith(canonicFieldName, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(colNum).Length = canonicFieldName.Length OrElse OrderByFields(colNum).Chars(canonicFieldName.Length) = " "c) Then
                        OrderByFields.RemoveAt(colNum)
                        Exit For
                    End If
                Next
            End If
        ElseIf WhereFields.Count = 0 Then
            For Each field As IDbQueryBuilderField In Me.Fields
                If field.SkipSelect Then
                    Continue For
                End If
                SelectFields.Add(field.Name)
                If SelectFields.Count = 3 Then
                    Exit For
                End If
            Next
            ' Inserting each at the front reverses them, as in the branch above: A, B, C give
            ' ORDER BY C, B, A.
            For Each selectField As String In SelectFields
                Dim fieldName = DbServer.GetCanonicColumnName(selectField, Server.ColumnNameFormat)
                OrderByFields.Insert(0, fieldName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lets the field's data type shape its select expression; only the alias is canonicalized
    ''' here.
    ''' </summary>
    Private Function GetOutputField(field As IDbQueryBuilderField, fieldAlias As String) As String
        Return field.DataTypeProperties.FormatSelectField(field.Name) & If(String.IsNullOrEmpty(fieldAlias), Nothing, " AS " & Server.GetCanonicColumnName(fieldAlias))
    End Function

    Friend Function GetOutputField(fieldName As String, fieldAlias As String) As String
        Return GetOutputField(fieldName, fieldAlias, Server.ColumnNameFormat)
    End Function

    ''' <summary>
    ''' Shared so a column can be formatted with a given name format without an instance; the alias
    ''' is added as " AS " plus its canonical name.
    ''' </summary>
    Friend Shared Function GetOutputField(fieldName As String, fieldAlias As String, columnNameFormat As String) As String
        Return DbServer.GetCanonicColumnName(fieldName, columnNameFormat) & If(String.IsNullOrEmpty(fieldAlias), Nothing, " AS " & DbServer.GetCanonicColumnName(fieldAlias, columnNameFormat))
    End Function

    ''' <summary>
    ''' With an explicit select list, each item becomes a known field's formatted expression, the
    ''' raw item text when the name has "(" after its first character, or a canonical name. Without
    ''' a list, it returns "*" when every field would appear unchanged, and a comma list otherwise.
    ''' </summary>
    Friend Function SelectFieldClause() As String
        Dim fieldsSql As New StringBuilder
        If Me.SelectFields.Count > 0 Then
            Dim fieldSql As String
            Dim field As IDbQueryBuilderField = Nothing
            For Each selectField As String In Me.SelectFields
                Dim fieldName As String = Nothing
                Dim fieldAlias As String = Nothing
                FieldListParser.ParseField(selectField, fieldName, fieldAlias)
                ' The dictionary ignores case, so any casing of a known field name matches.
                If FieldsByName.TryGetValue(fieldName, field) Then
                    ' Use a field defined in the _Fields
                    fieldSql = GetOutputField(field, fieldAlias)
                ElseIf fieldName.IndexOf("("c) > 0 Then
                    ' Use the select field because it appears to be a function
                    fieldSql = selectField
                Else
                    fieldSql = GetOutputField(fieldName, fieldAlias)
                End If
                If fieldsSql.Length > 0 Then
                    fieldsSql.Append(", ")
                End If
                fieldsSql.Append(fieldSql)
            Next
        Else
            ' Starts as "*" unless ListFields asked for explicit columns; any field that is
            ' skipped, renders empty or renders with an alias turns this off.
            Dim fieldStar As Boolean = Not Me.ListFields
            Dim fieldHasAlias As Boolean
            For Each field As IDbQueryBuilderField In Me.Fields
                If field.SkipSelect Then
                    fieldStar = False
                    Continue For
                End If
                ' Reads the flag that FormatSelectField sets to show whether its text differs from
                ' the plain field name.
                Dim fieldNameSql As String = field.DataTypeProperties.FormatSelectField(field.Name, fieldHasAlias)
                If String.IsNullOrEmpty(fieldNameSql) Then
                    fieldStar = False
                    Continue For
                End If
                If fieldHasAlias Then
                    ' field.Name <> fieldNameSql
                    fieldStar = False

                    ' Append an alias
                    If field.DataTypeProperties.AliasRequired Then
                        AliasRequired = True
                        If String.IsNullOrEmpty(TableAlias) Then
                            ' Uses "t" only when no alias was set before, so a caller-chosen
                            ' TableAlias is kept.
                            TableAlias = "t"
                        End If
                        fieldNameSql = TableAlias & "." & fieldNameSql
                    End If
                Else
                    ' field.Name = fieldNameSql
                End If

                If fieldsSql.Length > 0 Then
                    fieldsSql.Append(", ")
                End If
                fieldsSql.Append(fieldNameSql)
            Next
            ' Also falls back to "*" when every field was skipped, so the select list is never
            ' empty.
            If fieldStar OrElse fieldsSql.Length = 0 Then
                Return "*"
            End If
        End If

        Return fieldsSql.ToString
    End Function

    ''' <summary>
    ''' Returns Nothing when there are no filter fields and useValueFields is off, or when values is
    ''' Nothing. Otherwise it returns " WHERE " followed by AND-joined conditions, or an empty
    ''' string if every field was skipped.
    ''' </summary>
    Friend Function WhereClause(values As IDictionary(Of String, Object), useValueFields As Boolean, skipNulls As Boolean) As String
        If Not (Me._WhereFields.Count <> 0 OrElse useValueFields) OrElse values Is Nothing Then
            Return Nothing
        End If

        Dim whereSql As New StringBuilder
        Dim value As Object = Nothing
        If Me._WhereFields.Count > 0 Then
            For Each whereField As String In Me._WhereFields
                Dim fieldName As String = Nothing
                Dim fieldAlias As String = Nothing
                FieldListParser.ParseField(whereField, fieldName, fieldAlias)
                Dim field As IDbQueryBuilderField = Nothing
                ' Filter items that name no known field are ignored.
                If Not Me.FieldsByName.TryGetValue(fieldName, field) Then
                    Continue For
                End If
                ' A missing value is treated as Nothing, giving IS NULL unless skipNulls drops it.
                If Not values.TryGetValue(fieldName, value) Then
                    value = Nothing
                End If
                If value Is Nothing AndAlso skipNulls Then
                    Continue For
                End If
                AddWhereValue(whereSql, field, value)
            Next
        ElseIf useValueFields Then
            ' Used only when the code named no filter fields: each field whose name is a key in
            ' values becomes a condition.
            For Each field As IDbQueryBuilderField In Me.Fields
                If Not values.TryGetValue(field.Name, value) Then
                    Continue For
                End If
                If skipNulls Then
                    If value Is Nothing Then
                        Continue For
                    End If
                    ' In this path skipNulls also drops empty strings, which the filter-field path
                    ' does not.
                    If TypeOf value Is String AndAlso String.IsNullOrEmpty(value.ToString) Then
                        Continue For
                    End If
                End If
                AddWhereValue(whereSql, field, value)
            Next
        End If

        Return whereSql.ToString
    End Function

    ''' <summary>
    ''' The first condition opens with " WHERE " and later ones add " AND ", so conditions can be
    ''' appended in any order.
    ''' </summary>
    Private Sub AddWhereValue(sb As StringBuilder, field As IDbQueryBuilderField, value As Object)
        sb.Append(If(sb.Length = 0, " WHERE ", " AND "))
        sb.Append(Server.GetCanonicColumnName(field.Name))
        If value Is Nothing Then
            sb.Append(" IS NULL")
        ElseIf TypeOf value Is DbExpression Then
            Dim exp As DbExpression = DirectCast(value, DbExpression)
            Select Case exp.Kind
                Case DbExpressionType.IsNull
                    sb.Append(" IS NULL")
                Case DbExpressionType.IsNotNull
                    sb.Append(" IS NOT NULL")
                ' Renders as column, operator, value, for example Price > 10.
                Case DbExpressionType.Unary
                    sb.Append(" "c)
                    sb.Append(exp.Operation)
                    sb.Append(" "c)
                    sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value1, field.DataTypeProperties, True))
                ' Renders two values joined by AND after the operator, the shape a BETWEEN test
                ' needs, for example Price BETWEEN 1 AND 5.
                Case DbExpressionType.Binary
                    sb.Append(" "c)
                    sb.Append(exp.Operation)
                    sb.Append(" "c)
                    sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value1, field.DataTypeProperties, True))
                    sb.Append(" AND ")
                    sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value2, field.DataTypeProperties, True))
                ' Nothing items are skipped, so an array of only Nothing values also ends as IN
                ' (NULL).
                Case DbExpressionType.Array
                    sb.Append(" IN (")
                    For Each itm As Object In exp.Values
                        If itm Is Nothing Then
                            Continue For
                        End If
                        sb.Append(DbSqlValueHelper.FormatSqlValue(itm, field.DataTypeProperties, field.IsNullable))
                        sb.Append(","c)
                    Next
                    ' This drops the trailing comma after the last item. An empty list becomes
                    ' IN (NULL), which matches no rows.
                    If sb.Chars(sb.Length - 1) = ","c Then
                        sb.Remove(sb.Length - 1, 1)
                    Else
                        sb.Append("NULL")
                    End If
                    sb.Append(")"c)
            End Select
        Else
            Dim valueSql As String = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable)
            ' A value that formats as NULL is written as IS NULL, since "= NULL" never matches a
            ' row in SQL.
            If valueSql = "NULL" Then
                sb.Append(" IS NULL")
            Else
                sb.Append(" = ")
                sb.Append(valueSql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is nothing to sort, else " ORDER BY " followed by the
    ''' comma-joined sort entries.
    ''' </summary>
    Friend Function OrderByClause() As String
        ' The HIERARCHYID fallback is added to _OrderByFields itself, so later calls see it as an
        ' explicit sort.
        If _OrderByFields.Count = 0 AndAlso Server.ServerType = DbServerType.SqlServer Then
            If Not SortSqlServerHierarchyIdByDefault Then
                ' No default sort, exit
                Return Nothing
            End If
            ' Sort by HierarchyID column(s) unless a specific field
            ' sort order has been provided.
            For Each field As IDbQueryBuilderField In Me.Fields
                If String.Equals(field.DataType, "HIERARCHYID", StringComparison.OrdinalIgnoreCase) Then
                    If SelectFields.Count > 0 Then
                        For Each selectField As String In SelectFields
                            ' Compares the exact, case-sensitive select text, so an item carrying
                            ' an alias or different casing does not match.
                            If selectField = field.Name Then
                                _OrderByFields.Add(Server.GetCanonicColumnName(field.Name))
                                Exit For
                            End If
                        Next
                    Else
                        _OrderByFields.Add(Server.GetCanonicColumnName(field.Name))
                    End If
                End If
            Next
        End If

        ' Also reached when SQL Server fallback found no HIERARCHYID column to add.
        If _OrderByFields.Count = 0 Then
            Return Nothing
        End If

        Dim orderbySql As New StringBuilder
        For Each fld As String In _OrderByFields
            orderbySql.Append(If(orderbySql.Length = 0, " ORDER BY ", ", "))
            orderbySql.Append(fld)
        Next

        Return orderbySql.ToString
    End Function
End Class
End Namespace
