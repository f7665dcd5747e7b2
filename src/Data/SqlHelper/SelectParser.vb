' Parses a command text into a queried object name, select-list columns with aliases, WHERE and
' ORDER BY text, and optional comma-separated restrictions, then reshapes result grids to match. A
' grid is a two-dimensional array indexed (column, row), whose row 0 holds column names and whose
' later rows hold data. ConvertArray expands "*" from the grid's headers, filters on the source
' columns, builds the select list with aliases, literals or parameter values, and finally sorts.
' ApplyWhereAndOrderBy does the filtering and sorting through a DataTable.
Imports System.Globalization
Imports Galtario.Data.SqlHelper.Core

Namespace Data.SqlHelper
    ''' <summary>
    ''' SELECT COMMAND PARSER CLASS
    ''' </summary>
    Friend Class SelectParser
        ''' <summary>
        ''' Set to True only when the text starts with SELECT and an object name could be taken from
        ''' its tokens.
        ''' </summary>
        Friend ReadOnly Property IsSelect As Boolean

        Friend Property QueryObject As String

        ''' <summary>
        ''' Columns and Aliases are parallel lists: entry i of each describes the same select-list
        ''' item, and every change updates both.
        ''' </summary>
        Friend ReadOnly Property Columns As New List(Of String)

        Friend ReadOnly Property Aliases As New List(Of String)

        Friend ReadOnly Property Where As String

        Friend ReadOnly Property OrderBy As String

        ''' <summary>
        ''' Empty unless ParseRestrictions finds a comma in QueryObject; an entry is Nothing where
        ''' its comma-separated slot was empty.
        ''' </summary>
        Friend Property Restrictions As String() = Array.Empty(Of String)()

        Friend Sub New(commandText As String)
            Me.New(commandText, True)
        End Sub

        Friend Sub New(commandText As String, restrictionsAvailable As Boolean)
            If String.IsNullOrEmpty(commandText) Then Return
            ' Trims only leading whitespace, so the length check and the SELECT prefix test see
            ' the first real character.
            If Char.IsWhiteSpace(commandText(0)) Then commandText = commandText.TrimStart()

            ' Text shorter than eight characters or not starting with SELECT is taken whole as the
            ' object name, e.g. "Tables,,dbo", and only restrictions are parsed from it.
            If commandText.Length < 8 OrElse Not commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                QueryObject = commandText
                If restrictionsAvailable Then ParseRestrictions()
                Return
            End If

            Dim tokenizer = New CommandTextTokenizer()
            Dim textTokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
            Dim entity As String = Nothing
            QueryObject = SqlParser.GetSelectObjectFromCommandText(textTokens, tokenizer.DelimitedChar, entity)
            ' When no object name comes back, the command is handled like a non-SELECT text, and
            ' IsSelect stays False.
            If String.IsNullOrEmpty(QueryObject) Then
                QueryObject = commandText
                If restrictionsAvailable Then ParseRestrictions()
                Return
            End If
            _IsSelect = True

            Dim fields As New List(Of String)()
            Dim fieldEnd As Integer = 0
            SqlParser.ParseSelectFields(textTokens, fields, True, fieldEnd)
            For Each value As String In fields
                ' A null character after the first position splits an entry into column and alias;
                ' with no split, the alias is the column text itself.
                Dim separatorPosition As Integer = value.IndexOf(ControlChars.NullChar)
                If separatorPosition > 0 Then
                    Dim column As String = value.Substring(0, separatorPosition)
                    Dim [alias] As String = value.Substring(separatorPosition + 1)
                    Columns.Add(column)
                    Aliases.Add([alias])
                Else
                    Columns.Add(value)
                    Aliases.Add(value)
                End If
            Next

            ' fieldEnd, filled by ParseSelectFields, tells this call where the select list
            ' stopped.
            SqlParser.ParseWhereAndOrderBy(textTokens, fieldEnd, _Where, _OrderBy)

            If restrictionsAvailable Then ParseRestrictions()
        End Sub

        Private Sub ParseRestrictions()
            If String.IsNullOrEmpty(QueryObject) Then Return
            Dim posDelim As Integer = QueryObject.IndexOf(","c)
            Dim firstSpace As Integer = QueryObject.IndexOf(" "c)
            ' Splits only when a comma comes before any space. "Tables,,dbo" gives QueryObject
            ' "Tables" and Restrictions {Nothing, "dbo"}; "a b,c" is left unchanged.
            If posDelim > 0 AndAlso (firstSpace > posDelim OrElse firstSpace = -1) Then
                Dim columns As New List(Of String)()
                Dim parts() As String = QueryObject.Substring(posDelim + 1).Split(","c)
                For Each value As String In parts
                    columns.Add(If(String.IsNullOrEmpty(value), Nothing, value))
                Next
                Restrictions = columns.ToArray()
                QueryObject = QueryObject.Substring(0, posDelim)
            End If
        End Sub

        Friend Sub ExpandColumns(ByVal data(,) As Object)
            Dim i As Integer
            ' Walks backwards, so inserting header names after index i never shifts entries that
            ' are still to be visited.
            For i = Me.Columns.Count - 1 To 0 Step -1
                If Me.Columns.Item(i) = "*" Then
                    Dim temp As New List(Of String)
                    For j As Integer = 0 To data.GetLength(0) - 1 Step 1
                        ' Takes every header name from row 0 of the grid, in grid order.
                        temp.Add(CType(data(j, 0), String))
                    Next
                    Me.Columns.InsertRange(i + 1, temp)
                    Me.Aliases.InsertRange(i + 1, temp)
                    Me.Columns.RemoveAt(i)
                    Me.Aliases.RemoveAt(i)
                End If
            Next
        End Sub

        Friend Function GetNameAliases() As IDictionary(Of String, String)
            ' If a column name repeats, the alias listed later overwrites the earlier one.
            Dim aliases As Dictionary(Of String, String) = New Dictionary(Of String, String)(5)
            Dim i As Integer

            For i = 0 To Me.Aliases.Count - 1
                aliases(Me.Columns.Item(i)) = Me.Aliases.Item(i)
            Next

            Return aliases
        End Function

        ''' <summary>
        ''' Tries quoted string, then Integer, then Double, then Boolean, so "42" becomes Integer 42
        ''' rather than Double. "'O''Brien'" gives O'Brien, "1,000" fails the Integer parse but
        ''' gives Double 1000 with invariant thousands grouping, and "true" gives True.
        ''' </summary>
        Friend Shared Function IsFixedValue(ByVal name As String, ByRef value As Object) As Boolean
            If String.IsNullOrEmpty(name) Then
                Return False
            End If

            If name.Length > 1 AndAlso name(0) = "'"c AndAlso name(name.Length - 1) = "'"c Then
                value = name.Substring(1, name.Length - 2).Replace("''", "'")
                Return True
            End If

            Dim i As Integer
            If Int32.TryParse(name, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                value = i
                Return True
            End If

            Dim d As Double
            If Double.TryParse(name, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                value = d
                Return True
            End If

            Dim b As Boolean
            If Boolean.TryParse(name, b) Then
                value = b
                Return True
            End If

            Return False
        End Function

        Friend Sub ConvertArray(ByRef arr(,) As Object, commandValues As IDictionary(Of String, Object))
            ' Non-SELECT commands have no columns, so the grid is returned unchanged.
            If Me.Columns.Count = 0 Then
                Return
            End If

            Me.ExpandColumns(arr)
            ' WHERE runs on the source columns, before the select list drops any; ORDER BY runs
            ' after it, so it may name an alias.
            ApplyWhereAndOrderBy(arr, Me.Where, Nothing)

            Dim rowColMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To arr.GetUpperBound(0) Step 1
                ' Lookup is case-insensitive; if a header repeats, its last index wins.
                rowColMap(CType(arr(i, 0), String)) = i
            Next

            Dim newCols As New List(Of String)()
            Dim newValues As New List(Of KeyValuePair(Of Integer, Object))()
            Dim newRowMap As New List(Of KeyValuePair(Of Integer, Integer))()
            ' A leading _RowNum column is kept as the first output column, and any _RowNum in the
            ' select list is skipped below so it does not appear twice.
            If String.Equals(CType(arr(0, 0), String), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                newRowMap.Add(New KeyValuePair(Of Integer, Integer)(0, 0))
                newCols.Add(CType(arr(0, 0), String))
            End If

            For i As Integer = 0 To Me.Columns.Count - 1 Step 1
                Dim value As Object = Nothing

                If String.Equals(Me.Columns(i), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim matchPos As Integer
                ' Each select item becomes either a copy of a source column or a constant.
                ' Constants are literals, parameter values looked up by name without the @ or :
                ' prefix, or Nothing when nothing matches.
                If rowColMap.TryGetValue(Me.Columns(i), matchPos) Then
                    newRowMap.Add(New KeyValuePair(Of Integer, Integer)(newCols.Count, matchPos))
                ElseIf IsFixedValue(Me.Columns(i), value) Then
                    newValues.Add(New KeyValuePair(Of Integer, Object)(newCols.Count, value))
                ElseIf (Me.Columns(i)(0) = "@"c OrElse Me.Columns(i)(0) = ":"c) Then
                    If Not commandValues Is Nothing AndAlso commandValues.TryGetValue(Me.Columns(i).Substring(1), value) Then
                        newValues.Add(New KeyValuePair(Of Integer, Object)(newCols.Count, value))
                    Else
                        newValues.Add(New KeyValuePair(Of Integer, Object)(newCols.Count, Nothing))
                    End If
                Else
                    newValues.Add(New KeyValuePair(Of Integer, Object)(newCols.Count, Nothing))
                End If
                ' The output header uses the alias, which is why ORDER BY can name aliases.
                newCols.Add(Me.Aliases(i))
            Next

            ' The new grid keeps the source row count, since rows were already filtered.
            Dim newArr(newCols.Count - 1, arr.GetUpperBound(1)) As Object

            For i As Integer = 0 To newCols.Count - 1
                newArr(i, 0) = newCols(i)
            Next

            For j As Integer = 1 To arr.GetUpperBound(1)
                For Each kvp As KeyValuePair(Of Integer, Integer) In newRowMap
                    newArr(kvp.Key, j) = arr(kvp.Value, j)
                Next
                For Each kvp As KeyValuePair(Of Integer, Object) In newValues
                    newArr(kvp.Key, j) = kvp.Value
                Next
            Next

            ApplyWhereAndOrderBy(newArr, Nothing, Me.OrderBy)

            arr = newArr
        End Sub

        Friend Shared Sub ApplyWhereAndOrderBy(ByRef arr(,) As Object, where As String, orderBy As String)
            ' With no filter or sort, the grid is not rebuilt at all.
            If String.IsNullOrEmpty(where) AndAlso String.IsNullOrEmpty(orderBy) Then
                Return
            End If

            Dim dt As New DataTable()
            For i As Integer = 0 To arr.GetUpperBound(0) Step 1
                Dim type As Type = Nothing
                ' Every column is typed Object, so comparisons in the filter and sort work on the
                ' stored values as they are.
                Dim col As New DataColumn(CType(arr(i, 0), String), If(type, GetType(Object)))
                dt.Columns.Add(col)
            Next

            For j As Integer = 1 To arr.GetUpperBound(1) Step 1
                Dim row As DataRow = dt.NewRow()
                For i As Integer = 0 To arr.GetUpperBound(0) Step 1
                    row(i) = arr(i, j)
                Next
                dt.Rows.Add(row)
            Next

            ' DataTable.Select applies the filter expression and sort string together and returns
            ' only the matching rows in sorted order.
            Dim rows() As DataRow = dt.Select(where, orderBy)

            ' The result has the same columns and one data row for each selected row, plus the
            ' header row.
            Dim newArr(arr.GetUpperBound(0), rows.Length) As Object

            For i As Integer = 0 To arr.GetUpperBound(0) Step 1
                newArr(i, 0) = arr(i, 0)
            Next

            Dim startIdx As Integer
            If String.Equals(CType(arr(0, 0), String), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                startIdx = 1
            Else
                startIdx = 0
            End If

            For idx As Integer = 0 To rows.Length - 1 Step 1
                Dim row As DataRow = rows(idx)
                Dim newArrColIndex As Integer = idx + 1

                If startIdx = 1 Then
                    ' A leading _RowNum column is renumbered by output position rather than
                    ' copied, so three surviving rows get 0, 1 and 2.
                    newArr(0, newArrColIndex) = idx
                End If

                For col As Integer = startIdx To arr.GetUpperBound(0) Step 1
                    newArr(col, newArrColIndex) = row(col)
                Next
            Next

            arr = newArr
        End Sub
    End Class

End Namespace
