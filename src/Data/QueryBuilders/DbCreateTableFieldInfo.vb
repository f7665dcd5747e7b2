' Holds one column's settings for table creation; ToString returns the field name, so an instance
' displays by name.
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders

    Friend Class DbCreateTableFieldInfo
        Implements IDbCreateTableFieldInfo

        Public Property DataType As String Implements IDbCreateTableFieldInfo.DataType
        Public Property FieldName As String Implements IDbCreateTableFieldInfo.FieldName
        Public Property IsIdentity As Boolean Implements IDbCreateTableFieldInfo.IsIdentity
        Public Property IsPrimaryKey As Boolean Implements IDbCreateTableFieldInfo.IsPrimaryKey
        Public Property IsRowGuidCol As Boolean Implements IDbCreateTableFieldInfo.IsRowGuidCol
        ''' <summary>
        ''' SystemType is not part of the interface, so it is reachable only through this class.
        ''' </summary>
        Public Property SystemType As Type

        Public Overrides Function ToString() As String
            Return Me.FieldName
        End Function
    End Class

End Namespace
