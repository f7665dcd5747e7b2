' Holds the operator strings DbExpression stores in Operation; GetTypeKind matches on them and the
' value constructors assign them.
Namespace Data.DbCore
Friend Class DbExpressionOperationNames
    Public Const Gt As String = ">"
    Public Const Ge As String = ">="
    Public Const Lt As String = "<"
    Public Const Le As String = "<="
    Public Const Between As String = "BETWEEN"
    Public Const [In] As String = "IN"
    Public Const IsNull As String = "IS NULL"
    Public Const IsNotNull As String = "IS NOT NULL"

End Class
End Namespace
