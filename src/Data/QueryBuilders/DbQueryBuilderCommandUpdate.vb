' Builds an UPDATE statement for one row of a table from a dictionary of values. The constructor
' decides which columns to set and which to match in WHERE, from an optional CSV list, the
' saveable columns or the table's keys. If it can't fill both lists, Query returns Nothing. On the
' first Query, PrepareCommand builds numbered format strings once, and each call then fills them
' with SQL literals from GetSqlValue.
Imports System.Globalization
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders

    Friend NotInheritable Class DbQueryBuilderCommandUpdate
        Implements IDbQueryBuilderCommand, IDbQueryBuilderTableCommand

        ' Parameters to build the command
        Private ReadOnly CommandServer As DbServer
        ''' <summary>
        ''' ObjectName is canonicalized in the constructor and is read only when PrepareCommand runs
        ''' on the first Query, so later changes aren't picked up.
        ''' </summary>
        Friend Property ObjectName As String
        Friend ReadOnly Property SetFields As IList(Of IDbQueryBuilderField)
        Friend ReadOnly Property WhereFields As IList(Of IDbQueryBuilderField)
        Private SetFormat As String
        Private WhereFormat As String
        ''' <summary>
        ''' SetValues being Nothing marks the formats as not yet built; both arrays are refilled on
        ''' every Query.
        ''' </summary>
        Private SetValues As Object()
        Private WhereValues As Object()
        Friend SetFieldNames As ISet(Of String)


        ' Get a list of names from a CSV list, or Nothing if the CSV list is not specified
        Private Shared Function GetCsvFields(ByVal csvFields As String) As IList(Of String)

            ' Check for empty CSV list: return nothing
            If String.IsNullOrEmpty(csvFields) Then Return Nothing

            ' Parse the select field querystring
            Dim ret As New List(Of String)

            ' Get field separator
            Dim separator As Char
            ' Each Replace removes one kind of separator, so the shorter result means more of that
            ' character: "a,b,c;d" gives ','. Ties, including text with neither, choose ';'.
            If csvFields.Replace(",", "").Length < csvFields.Replace(";", "").Length Then
                separator = ","c
            Else
                separator = ";"c
            End If

            ' Remove the square brackets before comparing field names
            For Each fld As String In csvFields.Split(separator)
                fld = Trim(fld)
                ' Empty entries are dropped, so every returned name has at least one character,
                ' which col.Chars(0) in the constructor relies on.
                If String.IsNullOrEmpty(fld) Then Continue For
                fld = NameParser.RemoveNameBrackets(fld)
                ret.Add(fld)
            Next

            ' Return the list
            Return ret

        End Function


        ' Initialize query with all fields to update
        Public Sub New(ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IEnumerable(Of IDbQueryBuilderField),
            ByVal values As IDictionary(Of String, Object),
            ByVal columnNumbers As IDictionary(Of String, Integer), ByVal setColumnNames As IEnumerable(Of String), ByVal code As String)

            ' Check input parameters
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
            If columnNumbers Is Nothing Then Throw New ArgumentNullException(NameOf(columnNumbers))
            If setColumnNames Is Nothing Then Throw New ArgumentNullException(NameOf(setColumnNames))

            SetFields = New List(Of IDbQueryBuilderField)
            WhereFields = New List(Of IDbQueryBuilderField)

            ' Start with standard fields
            CommandServer = server
            Me.ObjectName = server.GetCanonicObject(queryObject)

            ' Index fields by name
            Dim fieldByName As New Dictionary(Of String, IDbQueryBuilderField)(StringComparer.OrdinalIgnoreCase)
            For Each fld As IDbQueryBuilderField In fields
                ' The index is case-insensitive; with duplicate names the last field wins.
                fieldByName(fld.Name) = fld
            Next

            ' Get a string list from CSV, if present
            Dim csvColumns As IList(Of String) = GetCsvFields(code)

            ' If not null, use the CSV list
            If csvColumns IsNot Nothing Then

                ' Loop through the columns
                For Each col As String In csvColumns
                    ' A leading "@" marks a WHERE column, and a bare "@" is ignored; every other
                    ' entry is a SET column.
                    Select Case col.Chars(0)

                        Case "@"c
                            If col.Length = 1 Then Continue For
                            col = col.Substring(1)
                            ' A WHERE column must exist and have an entry in columnNumbers or
                            ' values; otherwise WhereFields is cleared and construction stops, so
                            ' Query returns Nothing.
                            If fieldByName.ContainsKey(col) AndAlso
                                (columnNumbers.ContainsKey(col) OrElse
                                values.ContainsKey(col)) Then
                                WhereFields.Add(fieldByName(col))
                            Else
                                WhereFields.Clear()
                                Return
                            End If

                        Case Else
                            If fieldByName.ContainsKey(col) Then
                                SetFields.Add(fieldByName(col))
                            Else
                                ' An unknown SET column clears the list and stops construction.
                                SetFields.Clear()
                                Return
                            End If

                    End Select
                Next

            End If

            ' If no set fields are specified, use the given columns that can be saved
            If SetFields.Count = 0 Then
                ' Fallback: the given column names that exist among the fields and aren't
                ' DoNotSave.
                For Each col As String In setColumnNames
                    Dim fld As IDbQueryBuilderField = Nothing
                    If fieldByName.TryGetValue(col, fld) AndAlso Not fld.DoNotSave Then
                        SetFields.Add(fld)
                    End If
                Next
                ' If no field can be saved, exit with empty list
                If SetFields.Count = 0 Then Return
            End If

            ' If no WHERE fields are specified, search for primary keys or identities
            If WhereFields.Count = 0 Then
                For Each fld As IDbQueryBuilderField In fields
                    If fld.IsPrimaryKey Then
                        ' Every primary key must have a column number or a value; if one is
                        ' missing, no WHERE list is kept and Query returns Nothing.
                        If Not columnNumbers.ContainsKey(fld.Name) AndAlso Not values.ContainsKey(fld.Name) Then
                            WhereFields.Clear()
                            Return
                        End If
                        WhereFields.Add(fld)
                    End If
                Next
                If WhereFields.Count = 0 Then
                    For Each fld As IDbQueryBuilderField In fields
                        ' Identity columns are used only when the table has no primary key.
                        If fld.IsIdentity Then
                            If Not columnNumbers.ContainsKey(fld.Name) AndAlso Not values.ContainsKey(fld.Name) Then Return
                            WhereFields.Add(fld)
                        End If
                    Next
                    ' Exit if no fields have been specified
                    If WhereFields.Count = 0 Then Return
                End If
            End If

        End Sub


        ' Initialize command format and values
        Private Sub PrepareCommand()

            ' Set the format and values
            Dim buf As New System.Text.StringBuilder
            Dim i As Integer = 0
            For Each f As IDbQueryBuilderField In SetFields
                If buf.Length > 0 Then
                    buf.Append(", ")
                ElseIf CommandServer.ServerType = DbServerType.SqlServer Then
                    ' On SQL Server, TOP(1) limits the update to one row; columns A and B give
                    ' "UPDATE TOP(1) obj SET A = {0}, B = {1} WHERE " with canonical names.
                    buf.AppendFormat(CultureInfo.InvariantCulture, "UPDATE TOP(1) {0} SET ", ObjectName)
                Else
                    buf.AppendFormat(CultureInfo.InvariantCulture, "UPDATE {0} SET ", ObjectName)
                End If
                buf.Append(CommandServer.GetCanonicColumnName(f.Name))
                ' "{{{0}}}" writes a literal placeholder such as {0} for the String.Format in
                ' Query.
                buf.AppendFormat(CultureInfo.InvariantCulture, " = {{{0}}}", i)
                i += 1
            Next
            buf.Append(" WHERE ")
            SetFormat = buf.ToString
            buf.Clear()

            ' Set the format and values
            i = 0
            ' WHERE placeholders restart at 0 because they are filled from their own array.
            For Each f As IDbQueryBuilderField In WhereFields
                If buf.Length > 0 Then buf.Append(" AND ")
                buf.Append(CommandServer.GetCanonicColumnName(f.Name))
                buf.AppendFormat(CultureInfo.InvariantCulture, " = {{{0}}}", i)
                i += 1
            Next
            WhereFormat = buf.ToString

            ' Initialize parameter values
            SetValues = New Object(SetFields.Count - 1) {}
            WhereValues = New Object(WhereFields.Count - 1) {}

        End Sub


        Public Function Query(ByVal values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query
            ' Check fields presence
            If SetFields.Count = 0 OrElse WhereFields.Count = 0 Then Return Nothing
            ' Set the format and values
            If SetValues Is Nothing Then PrepareCommand()

            ' Compose the query string
            Dim ret As String
            ' Values are looked up by field name, so the dictionary must use the same names as the
            ' fields.
            For i As Integer = 0 To SetFields.Count - 1
                SetValues(i) = GetSqlValue(SetFields(i), values)
            Next
            For i As Integer = 0 To WhereFields.Count - 1
                WhereValues(i) = GetSqlValue(WhereFields(i), values)
            Next
            ' "= NULL" becomes "IS NULL" only in the WHERE part, so "SET col = NULL" stays an
            ' assignment while a null key is matched with IS NULL.
            ret = String.Format(CultureInfo.InvariantCulture, SetFormat, SetValues) &
                String.Format(CultureInfo.InvariantCulture, WhereFormat, WhereValues).Replace("= NULL", "IS NULL") & ";" & vbCrLf

            Return ret

        End Function


        Private Shared Function GetSqlValue(ByVal field As IDbQueryBuilderField, ByVal values As IDictionary(Of String, Object)) As String

            Dim fieldValue As Object = Nothing
            Dim ret As String

            ' Get the sql value for the column
            If Not values.TryGetValue(field.Name, fieldValue) Then
                ' A missing key becomes a literal NULL; present values are formatted by their
                ' column's data type and nullability.
                ret = "NULL"
            Else
                ret = DbSqlValueHelper.FormatSqlValue(fieldValue, field.DataTypeProperties, field.IsNullable)
            End If

            Return ret

        End Function

    End Class

End Namespace
