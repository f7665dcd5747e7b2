Imports System.Text
Imports Galtario.Helpers

Namespace Data.Converters.Parsers.JSON

    ''' <summary>
    ''' Converts a REST API result, a list of records, to a 2-D array with a header row.
    ''' </summary>
    Friend NotInheritable Class JsonRestParser

        Private Sub New()
            ' static methods
        End Sub

        ''' <summary>
        ''' Converts the records of a parsed JSON value (JsonHelper.ParseJsonRaw) to arr(column, row)
        ''' with the column names in row 0. The records are the list at rootPath (dotted property
        ''' names, case-insensitive), else the value itself when it is a list, else the first
        ''' property of the top-level object that holds a list of objects. Nested objects are
        ''' flattened with "_" between the names ("owner_name"); a list inside a record is kept as
        ''' its JSON text. Values get their JSON types (JsonHelper.GetStandardJsonValue).
        ''' </summary>
        ''' <param name="context">Nothing for the first page. It keeps the column layout, so later
        ''' pages add rows below the rows already in arr; their new properties get no column.</param>
        ''' <returns>False, with arr and context unchanged, when there are no such records.</returns>
        Friend Shared Function ConvertJsonToArray(json As Object, ByRef arr As Object(,), addRowNum As Boolean, rootPath As String, ByRef context As Object) As Boolean
            Dim records As IList(Of Object) = FindRecords(json, rootPath)
            If records Is Nothing Then
                Return False
            End If
            Dim rows As New List(Of Dictionary(Of String, Object))
            For Each record As Object In records
                Dim obj As IDictionary(Of String, Object) = TryCast(record, IDictionary(Of String, Object))
                If obj Is Nothing Then
                    Return False
                End If
                Dim row As New Dictionary(Of String, Object)
                AddValues(obj, Nothing, row)
                rows.Add(row)
            Next

            Dim firstCol As Integer = If(addRowNum, 1, 0)
            Dim columns As Dictionary(Of String, Integer) = TryCast(context, Dictionary(Of String, Integer))
            Dim startRow As Integer
            If columns Is Nothing OrElse arr Is Nothing Then
                columns = New Dictionary(Of String, Integer)
                For Each row As Dictionary(Of String, Object) In rows
                    For Each name As String In row.Keys
                        If Not columns.ContainsKey(name) Then
                            columns.Add(name, firstCol + columns.Count)
                        End If
                    Next
                Next
                If columns.Count = 0 Then
                    Return False
                End If
                ReDim arr(firstCol + columns.Count - 1, rows.Count)
                If addRowNum Then
                    arr(0, 0) = "_RowNum"
                End If
                For Each column As KeyValuePair(Of String, Integer) In columns
                    arr(column.Value, 0) = column.Key
                Next
                startRow = 0
                context = columns
            Else
                startRow = arr.GetUpperBound(1)
                ReDim Preserve arr(arr.GetUpperBound(0), startRow + rows.Count)
            End If

            For r As Integer = 0 To rows.Count - 1
                Dim rowIndex As Integer = startRow + 1 + r
                ' Numbered from 0, as the other parsers do with the default RowNumBase.
                If addRowNum Then
                    arr(0, rowIndex) = rowIndex - 1
                End If
                For Each de As KeyValuePair(Of String, Object) In rows(r)
                    Dim columnIndex As Integer
                    If columns.TryGetValue(de.Key, columnIndex) Then
                        arr(columnIndex, rowIndex) = de.Value
                    End If
                Next
            Next
            Return True
        End Function

        Private Shared Function FindRecords(json As Object, rootPath As String) As IList(Of Object)
            If Not String.IsNullOrEmpty(rootPath) Then
                Dim value As Object = json
                For Each name As String In rootPath.Split("."c)
                    Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
                    If obj Is Nothing Then
                        Return Nothing
                    End If
                    value = Nothing
                    For Each de As KeyValuePair(Of String, Object) In obj
                        If String.Equals(de.Key, name, StringComparison.OrdinalIgnoreCase) Then
                            value = de.Value
                            Exit For
                        End If
                    Next
                Next
                Return TryCast(value, IList(Of Object))
            End If
            Dim list As IList(Of Object) = TryCast(json, IList(Of Object))
            If list IsNot Nothing Then
                Return list
            End If
            Dim root As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
            If root IsNot Nothing Then
                For Each de As KeyValuePair(Of String, Object) In root
                    list = TryCast(de.Value, IList(Of Object))
                    If list IsNot Nothing AndAlso (list.Count = 0 OrElse TypeOf list(0) Is IDictionary(Of String, Object)) Then
                        Return list
                    End If
                Next
            End If
            Return Nothing
        End Function

        Private Shared Sub AddValues(obj As IDictionary(Of String, Object), prefix As String, row As IDictionary(Of String, Object))
            For Each de As KeyValuePair(Of String, Object) In obj
                Dim name As String = If(prefix Is Nothing, de.Key, prefix & "_" & de.Key)
                Dim child As IDictionary(Of String, Object) = TryCast(de.Value, IDictionary(Of String, Object))
                If child IsNot Nothing Then
                    AddValues(child, name, row)
                ElseIf TypeOf de.Value Is IList(Of Object) Then
                    Dim sb As New StringBuilder
                    AppendJson(de.Value, sb)
                    row(name) = sb.ToString
                ElseIf de.Value IsNot Nothing Then
                    row(name) = JsonHelper.GetStandardJsonValue(JsonHelper.UnquoteValue(CStr(de.Value)))
                Else
                    row(name) = Nothing
                End If
            Next
        End Sub

        ' Writes a raw value back as JSON text; raw strings and numbers are already JSON.
        Private Shared Sub AppendJson(value As Object, sb As StringBuilder)
            Dim obj As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
            Dim list As IList(Of Object) = TryCast(value, IList(Of Object))
            If obj IsNot Nothing Then
                sb.Append("{"c)
                Dim first As Boolean = True
                For Each de As KeyValuePair(Of String, Object) In obj
                    If Not first Then
                        sb.Append(","c)
                    End If
                    first = False
                    sb.Append(""""c).Append(de.Key.Replace("\", "\\").Replace("""", "\""")).Append(""":")
                    AppendJson(de.Value, sb)
                Next
                sb.Append("}"c)
            ElseIf list IsNot Nothing Then
                sb.Append("["c)
                For i As Integer = 0 To list.Count - 1
                    If i > 0 Then
                        sb.Append(","c)
                    End If
                    AppendJson(list(i), sb)
                Next
                sb.Append("]"c)
            ElseIf value Is Nothing Then
                sb.Append("null")
            Else
                sb.Append(CStr(value))
            End If
        End Sub

    End Class

End Namespace
