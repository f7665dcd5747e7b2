' Builds a query string from named values in a dictionary.
Namespace Data.QueryBuilders

Friend Interface IDbQueryBuilderCommand

    Function Query(ByVal values As IDictionary(Of String, Object)) As String

End Interface

End Namespace
