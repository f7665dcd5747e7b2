' Handler metadata tying a handler object to a target object, column and event, with translated
' text, a target sheet, menu order and edit parameters.
Namespace Data.DbCore

Friend Interface IDbHandlerInfo

    Property ObjectSchema As String

    Property ObjectName As String

    Property ColumnName As String

    Property EventName As String

    ''' <summary>
    ''' HandlerSchema, HandlerName, HandlerCode and HandlerType have no setters here, so callers set
    ''' them only through this call.
    ''' </summary>
    Sub SetHandlerQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String)

    ReadOnly Property HandlerSchema As String

    ReadOnly Property HandlerName As String

    ReadOnly Property HandlerCode As String

    ReadOnly Property HandlerType As DbObjectType

    Property TargetSheet As String

    Property TranslatedHandlerName As String

    Property TranslatedHandlerDescription As String

    Property TranslatedHandlerComment As String

    Property MenuOrder As String

    Property EditParameters As String

End Interface

End Namespace
