Namespace Data.DbCore

Friend Interface IDbObjectInfo

    ''' <summary>
    ''' Schema, name and code have no setters, so this method is the only way to set them.
    ''' </summary>
    Sub SetQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String)

    ReadOnly Property ObjectSchema As String

    ReadOnly Property ObjectName As String

    ReadOnly Property ObjectCode As String

    ReadOnly Property ObjectType As DbObjectType

    ''' <summary>
    ''' RoutineName and SpecificName are settable apart from the object name.
    ''' </summary>
    Property RoutineName As String

    Property SpecificName As String

    ReadOnly Property TranslatedType As String

    Property InsertProcedure As String

    Property UpdateProcedure As String

    Property DeleteProcedure As String

    ''' <summary> Gets name for Excel object </summary>
    ''' <remarks> If empty falls back to the SqlName (if not null) </remarks>
    Property TranslatedName As String

    ''' <summary> Gets description for Excel object </summary>
    ''' <remarks> If empty falls back to the SqlDescription (if not null) </remarks>
    Property TranslatedDescription As String

    ''' <summary> Gets notes for Excel object </summary>
    ''' <remarks> If empty falls back to the SqlComment (if not null) </remarks>
    Property TranslatedComment As String

    ''' <summary>
    ''' Takes another instance of the same interface as the source.
    ''' </summary>
    Sub CopyFromObjectInfo(ByVal objectInfo As IDbObjectInfo)

End Interface

End Namespace
