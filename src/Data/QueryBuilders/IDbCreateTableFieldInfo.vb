' One column for table creation: its name, data type text, and key, identity and row-GUID flags.
Namespace Data.QueryBuilders

Friend Interface IDbCreateTableFieldInfo

    Property FieldName As String

    Property DataType As String

    Property IsPrimaryKey As Boolean

    Property IsIdentity As Boolean

    Property IsRowGuidCol As Boolean

End Interface

End Namespace
