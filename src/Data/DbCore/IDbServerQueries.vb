Namespace Data.DbCore

''' <summary>
''' Each member returns query text for one server kind.
''' </summary>
Friend Interface IDbServerQueries

    ''' <summary> Get server fields query </summary>
    ''' <remarks> Should be ordered by RoutineName, OrdinalPosition </remarks>
    ''' <returns>A query string to get fields info</returns>
    Function GetFields() As String

    ''' <summary> Part of objects query with "Where" clause </summary>
    ''' <returns>A part of objects query with "Where" clause</returns>
    Function GetObjectsWhereDefault() As String

    Function GetParameters() As String

End Interface

End Namespace
