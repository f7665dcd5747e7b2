' Creates metadata objects; CreateFieldInfo and CreateParameterInfo both return IDbFieldInfo, so
' fields and parameters share one interface.
Namespace Data.DbCore

Friend Interface IDbObjectFactory

    Function CreateQueryListInfo() As IDbQueryListInfo

    Function CreateObjectInfo() As IDbObjectInfo

    Function CreateFieldInfo() As IDbFieldInfo

    Function CreateParameterInfo() As IDbFieldInfo

    Function CreateHandlerInfo() As IDbHandlerInfo

End Interface

End Namespace
