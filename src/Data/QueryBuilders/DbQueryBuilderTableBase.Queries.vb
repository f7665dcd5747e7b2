' SKELETON: to be written
Namespace Data.QueryBuilders
    Partial Class DbQueryBuilderTableBase
        Overridable Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetInsertQuery
            Throw New NotImplementedException()
        End Function
        Overridable Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotImplementedException()
        End Function
        Overridable Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetDeleteQuery
            Throw New NotImplementedException()
        End Function
    End Class
    Partial Class DbQueryBuilderTableMerge
        Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotImplementedException()
        End Function
        Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotImplementedException()
        End Function
        Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetDeleteQuery
            Throw New NotImplementedException()
        End Function
        Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            Throw New NotImplementedException()
        End Sub
        Sub DeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.DeleteQuery
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
