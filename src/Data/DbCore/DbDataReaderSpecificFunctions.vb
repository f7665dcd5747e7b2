' SKELETON: to be written
Namespace Data.DbCore
    Friend Class DbDataReaderSpecificFunctions
    End Class
End Namespace
