' Turns field metadata and a dictionary of filter values into SELECT statement text for a database
' provider, without touching the database. The general SelectQuery overloads all end in the
' eight-argument one. That overload lets DbQueryFields build the select list, WHERE and ORDER BY
' clauses and fills them into the server's select format. SelectValuesQuery builds a value/name
' listing query. When no select fields are given, it asks FindValueSelectColumns to pick a value
' column and a name column, adds them to the select and order-by lists, and drops DISTINCT when a
' key column already makes rows unique. SelectFieldValues and SelectFieldQuery format
' single-column queries, the latter filtered on key parameters.
Imports System.Globalization
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders

    ' Builds SELECT queries from field lists and value dictionaries
    Friend NotInheritable Class DbQueryBuilderCommandSelect

        ' ----- Constructor -----

        ' Private constructor: static class
        Private Sub New()
        End Sub


        ' Format a SELECT command from a list of fields
        Public Overloads Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal values As IDictionary(Of String, Object)) As String

            ' Nothing goes in the third position and as select fields, and the limit is -1, so the
            ' plain select format is used instead of the TOP format.
            Return SelectQuery(provider, queryObject, Nothing, fields, values, Nothing, False, -1)

        End Function


        ' Format a SELECT command from a list of fields
        Public Overloads Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal values As IDictionary(Of String, Object),
            ByVal selectFields As String) As String

            Return SelectQuery(provider, queryObject, Nothing, fields, values, selectFields, False, -1)

        End Function


        ' Format a SELECT command from a list of fields
        Public Overloads Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal values As IDictionary(Of String, Object),
            ByVal selectFields As String, ByVal isValidationList As Boolean, ByVal limit As Integer) As String

            If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))
            ' Forwards to the general overload with Nothing in the third position; a limit of zero
            ' or less picks the plain select format.
            Return SelectQuery(provider, queryObject, Nothing, fields, values, selectFields, isValidationList, limit)

        End Function


        ' Format a SELECT command from a list of fields
        Public Overloads Shared Function SelectQuery(ByVal provider As DbProvider, ByVal schema As String, ByVal name As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal values As IDictionary(Of String, Object),
            ByVal selectFields As String, ByVal isValidationList As Boolean, ByVal limit As Integer) As String

            ' Only provider and fields are checked here; values goes unchecked to WhereClause.
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))

            ' Initialize constants
            Dim queryfields As New DbQueryFields(provider, schema, name, fields, selectFields, isValidationList)

            ' Format the final query
            Dim ret As String = String.Format(CultureInfo.InvariantCulture,
                If(limit > 0, provider.Server.SelectTopFormat, provider.Server.SelectFormat),
                " " & queryfields.SelectFieldClause() & " ",
                If(String.IsNullOrEmpty(queryfields.TableAlias), " " & queryfields.QueryObject, " " & queryfields.QueryObject & " " & queryfields.TableAlias),
                queryfields.WhereClause(values, True, True),
                queryfields.OrderByClause(),
                limit)

            ' ret is the server format filled with the select list as {0}, the object plus
            ' optional alias as {1}, WHERE as {2}, ORDER BY as {3} and the limit as {4}; the TOP
            ' format is chosen only for a limit above zero, e.g. 10, and the format decides which
            ' parts appear.
            Return ret

        End Function


        ' Find fields to set to the value and name columns
        Private Shared Sub FindValueSelectColumns(ByVal fields As IEnumerable(Of IDbQueryBuilderField),
            ByVal values As IDictionary(Of String, Object), ByVal valueQueryField As IDbQueryBuilderField,
            ByRef valueColumn As IDbQueryBuilderField, ByRef nameColumn As IDbQueryBuilderField)

            ' Column names
            Dim firstColumn As IDbQueryBuilderField = Nothing
            ' firstColumn and secondColumn are the first two fields of any kind; the select pair
            ' holds the first two fields that pass the filters below.
            Dim secondColumn As IDbQueryBuilderField = Nothing
            Dim firstSelectColumn As IDbQueryBuilderField = Nothing
            Dim secondSelectColumn As IDbQueryBuilderField = Nothing

            ' Loop through all fields in the query object
            For Each field As IDbQueryBuilderField In fields

                ' Find the first and second column
                If firstColumn Is Nothing Then
                    firstColumn = field
                ElseIf secondColumn Is Nothing Then
                    secondColumn = field
                End If

                ' Same name as query field: value is the same
                If String.Equals(field.Name, valueQueryField.Name, StringComparison.OrdinalIgnoreCase) Then
                    ' A field named like valueQueryField (case-insensitive) always becomes the
                    ' value column, replacing an earlier pick, and is never counted as selectable.
                    valueColumn = field
                    Continue For
                End If

                ' Skip predefined values, context parameters and values not to be saved
                If values.ContainsKey(field.Name) Then Continue For
                If field.IsContextParameter Then Continue For
                If field.SkipSelect Then Continue For

                ' Select the most appropriate value and name columns
                If valueColumn Is Nothing AndAlso
                    String.Equals(field.Name, "id", StringComparison.OrdinalIgnoreCase) Then
                    ' Each field is tried in order: 'id' fills a free value slot; 'name' always
                    ' takes the name slot, replacing a char-typed guess; a field with
                    ' valueQueryField's data type fills a free value slot; the first char-typed
                    ' field fills a free name slot. Example: id int, code varchar, name varchar
                    ' against an int query field gives value id, and name first code, then name.
                    valueColumn = field
                ElseIf String.Equals(field.Name, "name", StringComparison.OrdinalIgnoreCase) Then
                    nameColumn = field
                ElseIf valueColumn Is Nothing AndAlso
                    String.Equals(field.DataType, valueQueryField.DataType, StringComparison.OrdinalIgnoreCase) Then
                    valueColumn = field
                ElseIf nameColumn Is Nothing AndAlso Not String.IsNullOrEmpty(field.DataType) AndAlso
                    field.DataType.IndexOf("char", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    nameColumn = field
                End If

                ' Update the first and second selectable columns
                If firstSelectColumn Is Nothing Then
                    firstSelectColumn = field
                ElseIf secondSelectColumn Is Nothing Then
                    secondSelectColumn = field
                End If

            Next

            ' Select value and name column is set: return them
            If valueColumn IsNot Nothing AndAlso nameColumn IsNot Nothing Then
                Return
            End If

            ' Exactly one between value and name column is set: find the other one
            If valueColumn IsNot Nothing Then
                ' If the value column is the same-name field it was never selectable, so the name
                ' falls to firstSelectColumn; if it is the first selectable, the second is used,
                ' which may be Nothing.
                nameColumn = If(Object.Equals(valueColumn, firstSelectColumn), secondSelectColumn, firstSelectColumn)
            ElseIf nameColumn IsNot Nothing Then
                If secondSelectColumn IsNot Nothing Then
                    valueColumn = If(Object.Equals(nameColumn, firstSelectColumn), secondSelectColumn, firstSelectColumn)
                Else
                    ' With a single selectable column, the name column is moved to the value slot
                    ' and the name slot is left empty.
                    valueColumn = nameColumn
                    nameColumn = Nothing
                End If
            ElseIf firstSelectColumn IsNot Nothing Then
                valueColumn = firstSelectColumn
                nameColumn = secondSelectColumn
            Else
                ' No field passed the filters, so the first two raw fields are used; both stay
                ' Nothing when fields is empty.
                valueColumn = firstColumn
                nameColumn = secondColumn
            End If

        End Sub


        ''' <summary>
        ''' Builds a query that lists values of queryObject. Explicit selectFields are used as
        ''' given; otherwise the columns come from FindValueSelectColumns and are ordered by name,
        ''' then value.
        ''' </summary>
        Public Shared Function SelectValuesQuery(ByVal provider As DbProvider, ByVal queryObject As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal values As IDictionary(Of String, Object),
            ByVal valueQueryField As IDbQueryBuilderField, ByVal selectFields As String) As String

            ' Check the provider
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Dim server As DbServer = provider.Server

            ' Check the input parameters
            If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            If valueQueryField Is Nothing Then Throw New ArgumentNullException(NameOf(valueQueryField))

            ' Initialize constants
            Dim queryfields As New DbQueryFields(provider, queryObject, fields, selectFields)

            ' Default DISTINCT expression
            Dim distinct As String = " DISTINCT"

            ' Check for empty field list
            If queryfields.SelectFields.Count = 0 Then

                ' Find the value and name columns
                Dim valueColumn As IDbQueryBuilderField = Nothing
                Dim nameColumn As IDbQueryBuilderField = Nothing
                FindValueSelectColumns(fields, values, valueQueryField, valueColumn, nameColumn)

                ' No select column found: return select star from the query object
                If valueColumn Is Nothing Then
                    If queryfields.HasPrimaryKey OrElse queryfields.HasIdentity Then
                        ' A primary key or identity makes every row distinct, so SELECT * goes
                        ' without DISTINCT.
                        distinct = Nothing
                    End If
                    Return String.Format(CultureInfo.InvariantCulture, "SELECT{0} * FROM {1}", distinct, server.GetCanonicObject(queryObject))
                End If

                ' Add the value column to the select field list
                If valueColumn.IsPrimaryKey OrElse valueColumn.IsPrimaryKey OrElse valueColumn.IsUnique Then
                    ' A key or unique value column already makes the selected rows distinct.
                    distinct = Nothing
                End If
                queryfields.SelectFields.Add(valueColumn.Name)

                ' Add the name column, if found
                If nameColumn IsNot Nothing Then
                    queryfields.SelectFields.Add(nameColumn.Name)
                    ' Name goes into ORDER BY before value, so rows sort by name and then by
                    ' value; without a name column they sort by value only.
                    queryfields.OrderByFields.Add(server.GetCanonicColumnName(nameColumn.Name))
                End If

                ' Set order by
                queryfields.OrderByFields.Add(server.GetCanonicColumnName(valueColumn.Name))

            Else

                ' Check if a primary key or identity is selected
                If queryfields.HasPrimaryKey OrElse queryfields.HasIdentity Then

                    Dim selectField As IDbQueryBuilderField = Nothing
                    For Each fld As String In queryfields.SelectFields
                        Dim idx As String = Nothing
                        Dim fname As String = Nothing
                        ' The first output of ParseField is the key looked up in FieldsByName;
                        ' DISTINCT is dropped at the first selected primary key or identity
                        ' column.
                        FieldListParser.ParseField(fld, idx, fname)
                        If queryfields.FieldsByName.TryGetValue(idx, selectField) AndAlso (selectField.IsPrimaryKey OrElse selectField.IsIdentity) Then
                            distinct = Nothing
                            Exit For
                        End If
                    Next

                End If

            End If

            ' Format the final query
            Dim ret As String = String.Format(CultureInfo.InvariantCulture,
                "SELECT{0}FROM {1}{2}{3}",
                distinct & " " & queryfields.SelectFieldClause() & " ",
                queryfields.QueryObject,
                queryfields.WhereClause(values, True, True),
                queryfields.OrderByClause())

            ' distinct is Nothing or " DISTINCT", so SELECT is followed by either " " or "
            ' DISTINCT " before the select list.
            Return ret

        End Function


        ' Format a SELECT command to get values of a column
        Public Shared Function SelectFieldValues(ByVal server As DbServer, ByVal queryObject As String, ByVal fieldName As String, ByVal limit As Integer) As String

            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            ' The server's SelectFieldValues format receives the canonical object as {0}, the
            ' canonical column as {1} and limit as {2}.
            fieldName = server.GetCanonicColumnName(fieldName)
            Return String.Format(CultureInfo.InvariantCulture, server.SelectFieldValues, server.GetCanonicObject(queryObject), fieldName, limit)

        End Function


        ' Format a SELECT command to get values of a column
        Public Shared Function SelectFieldQuery(ByVal server As DbServer, ByVal queryObject As String,
            ByVal fields As IEnumerable(Of IDbQueryBuilderField), ByVal selectField As IDbQueryBuilderField) As String

            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
            If selectField Is Nothing Then Throw New ArgumentNullException(NameOf(selectField))

            ' The WHERE columns are the primary keys, else the identity columns, else every
            ' non-computed column.
            Dim pk As New List(Of IDbQueryBuilderField)
            For Each field As IDbQueryBuilderField In fields
                If field.IsPrimaryKey Then pk.Add(field)
            Next
            If pk.Count = 0 Then
                ' Use identity column
                For Each field As IDbQueryBuilderField In fields
                    If field.IsIdentity Then pk.Add(field)
                Next
            End If
            If pk.Count = 0 Then
                ' Use all non-computed columns
                For Each field As IDbQueryBuilderField In fields
                    If Not field.IsComputed Then pk.Add(field)
                Next
            End If

            Dim buf As New System.Text.StringBuilder
            For Each field As IDbQueryBuilderField In pk
                If buf.Length > 0 Then buf.Append(" AND ")
                buf.Append(server.GetCanonicColumnName(field.Name))
                buf.Append(" = ")
                ' Parameter names are field names with spaces removed, e.g. "Order Id" becomes
                ' OrderId inside CodeParameterFormat, so callers bind under that name.
                buf.AppendFormat(server.CodeParameterFormat, field.Name.Replace(" ", ""))
            Next

            ' queryObject is inserted as given, without GetCanonicObject.
            Return String.Format(CultureInfo.InvariantCulture, "SELECT {0} FROM {1} WHERE {2}", server.GetCanonicColumnName(selectField.Name), queryObject, buf.ToString)

        End Function

    End Class

End Namespace
