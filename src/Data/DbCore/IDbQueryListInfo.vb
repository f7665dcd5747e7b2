Namespace Data.DbCore

Friend Interface IDbQueryListInfo

    Property ObjectSchema As String

    Property ObjectName As String

    ''' <summary>
    ''' QueryObject is read-only, unlike the schema and name beside it.
    ''' </summary>
    ReadOnly Property QueryObject As String

    Property TranslatedName As String

    ''' <summary> Version of the object </summary>
    ''' <remarks> Used for Excel lists </remarks>
    Property Version As String

End Interface

End Namespace
