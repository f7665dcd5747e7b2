' SKELETON: to be written
Namespace Data.DbCore
    Friend Class DbProvider
    End Class
End Namespace
