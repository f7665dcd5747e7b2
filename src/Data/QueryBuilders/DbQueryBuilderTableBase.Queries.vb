Namespace Data.QueryBuilders
    Partial Class DbQueryBuilderTableBase

        ''' <summary>
        ''' A plain builder only collects the commands given to AppendCommand and AppendDirective (the
        ''' merge and JSON builders use it so): it has no fields to build a row statement from, and
        ''' GetQuerySupported stays False. The save and procedure builders override these getters.
        ''' </summary>
        Overridable Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetInsertQuery
            Throw New NotSupportedException()
        End Function

        Overridable Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Throw New NotSupportedException()
        End Function

        Overridable Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetDeleteQuery
            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
