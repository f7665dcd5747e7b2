' Holds the fixed parameter keys that name a target table and an edit action, plus the four action
' values: insert, update, delete and merge.
Namespace Data.QueryBuilders
Friend NotInheritable Class BuilderParameterNames
    Private Sub New()
    End Sub
    Friend Const TableName As String = "savetodb::table_name"
    Friend Const EditAction As String = "savetodb::edit_action"
    Friend Const EditAction_Insert As String = "insert"
    Friend Const EditAction_Update As String = "update"
    Friend Const EditAction_Delete As String = "delete"
    Friend Const EditAction_Merge As String = "merge"
End Class
End Namespace
