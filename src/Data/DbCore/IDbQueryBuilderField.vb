Namespace Data.DbCore

''' <summary>
''' Describes one field for a query builder: position, name, type and sizes, flags that keep it out
''' of select or save, parameter roles, and column metadata such as key, identity, nullability and
''' default.
''' </summary>
Friend Interface IDbQueryBuilderField

    Property OrdinalPosition As Integer

    Property Name As String

    Property DataType As String

    ''' <summary>
    ''' For these Nullable sizes, Nothing means not specified, which differs from zero.
    ''' </summary>
    Property MaxLength As Long?

    Property Precision As Integer?

    Property Scale As Integer?

    ''' <summary>
    ''' Read-only through this interface, so only the implementing class decides whether the field
    ''' is a parameter.
    ''' </summary>
    ReadOnly Property IsContextParameter As Boolean

    ReadOnly Property IsOutputParameter As Boolean

    Property SkipSelect As Boolean

    Property DoNotSave As Boolean

    Property SourceName As String

    ReadOnly Property DataTypeProperties As DbDataTypeProperties

    Property IsPrimaryKey As Boolean

    Property IsIdentity As Boolean

    Property IsNullable As Boolean

    Property IsComputed As Boolean

    Property IsUnique As Boolean

    Property ColumnDefault As String

End Interface

End Namespace
