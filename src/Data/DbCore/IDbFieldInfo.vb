' Field or parameter metadata that adds a parameter mode, translated text, a value query object
' and value tuples.
Namespace Data.DbCore

Friend Interface IDbFieldInfo
    Inherits IDbQueryBuilderField

    Property ParameterMode As String

    Property TranslatedName As String

    Property TranslatedDescription As String

    ''' <summary>
    ''' The three ValueQuery properties have no setters here, so this call is how callers supply
    ''' them.
    ''' </summary>
    Sub SetValueQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String)

    ReadOnly Property ValueQuerySchema As String

    ReadOnly Property ValueQueryName As String

    ReadOnly Property ValueQueryCode As String

    Property HasValueNames As Boolean

    Sub SetValues(ByVal values As IList(Of Tuple(Of Object, Object, Object)))

End Interface

End Namespace
