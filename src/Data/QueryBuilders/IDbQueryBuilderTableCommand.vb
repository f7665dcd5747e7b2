Namespace Data.QueryBuilders
    ''' <summary>
    ''' Marks a command builder that works on table rows.
    ''' </summary>
    Friend Interface IDbQueryBuilderTableCommand
        Inherits IDbQueryBuilderCommand
    End Interface
End Namespace
