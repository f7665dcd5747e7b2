Namespace Data.DbCore

    ''' <summary>
    ''' A subclass of the ServerQueries resource class that can be constructed within the assembly.
    ''' </summary>
    Friend Class ServerQueries
        Inherits My.Resources.ServerQueries

        ''' <summary>
        ''' Friend access lets only this assembly create the wrapper. The query classes below do not
        ''' use an instance of it; they read each string through the base type name.
        ''' </summary>
        Friend Sub New()
            MyBase.New
        End Sub

    End Class

    ''' <summary>
    ''' SQL Server 2000 replaces only the field query. The object and parameter queries come from
    ''' DbServerQueriesSqlServer.
    ''' </summary>
    Friend Class DbServerQueriesSqlServer2000
        Inherits DbServerQueriesSqlServer

        ''' <summary>
        ''' Only forwards to the base constructor. DbServerQueriesSqlServer declares no constructor
        ''' of its own, so this calls its implicit parameterless one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' The base method is both Overridable and bound to IDbServerQueries.GetFields, so a caller
        ''' holding this object as IDbServerQueries gets the Sql2000GetFields string. The two other
        ''' interface methods are inherited unchanged.
        ''' </summary>
        Public Overrides Function GetFields() As String
            Return My.Resources.ServerQueries.Sql2000GetFields
        End Function
    End Class


    ''' <summary>
    ''' Each server class returns catalog SQL read from resource strings. A server without a query
    ''' for one of the methods returns Nothing for it.
    ''' </summary>
    Friend Class DbServerQueriesSqlServer
        Implements IDbServerQueries

        ''' <summary>
        ''' Overridable so that version-specific subclasses can substitute their own field query.
        ''' </summary>
        Public Overridable Function GetFields() As String Implements IDbServerQueries.GetFields
            ' For a DbServerQueriesSqlServer2000 instance this body is skipped, even when called
            ' through the interface, because the override wins. Only the plain SQL Server class
            ' returns SqlGetFields.
            Return My.Resources.ServerQueries.SqlGetFields
        End Function

        ''' <summary>
        ''' Also Overridable, but the 2000 subclass does not replace it, so both SQL Server classes
        ''' return SqlGetObjectsWhereDefault.
        ''' </summary>
        Public Overridable Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.SqlGetObjectsWhereDefault
        End Function

        ''' <summary>
        ''' Not Overridable, so subclasses always share this parameter query.
        ''' </summary>
        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            ' With no access modifier, a class member defaults to Public in Visual Basic, so this
            ' is public but cannot be overridden.
            Return My.Resources.ServerQueries.SqlGetParameters
        End Function

    End Class


    ''' <summary>
    ''' Implements the interface directly instead of inheriting from DbServerQueriesSqlServer. It
    ''' shares none of the SQL Server strings and reads its own SqlCe-prefixed resources.
    ''' </summary>
    Friend Class DbServerQueriesSqlServerCE
        Implements IDbServerQueries

        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.SqlCeGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.SqlCeGetObjectsWhereDefault
        End Function

        ''' <summary>
        ''' There is no parameter query for SQL Server CE, so callers get Nothing.
        ''' </summary>
        Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
            ' Code that takes this result from IDbServerQueries and runs it must handle Nothing
            ' for this server before building a command.
            Return Nothing
        End Function

    End Class


    ''' <summary>
    ''' Each of the three interface methods maps one-to-one to an Ora-prefixed resource string. None
    ''' is Overridable, so the Oracle queries can only change by editing the resources.
    ''' </summary>
    Friend Class DbServerQueriesOracle
        Implements IDbServerQueries

        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.OraGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.OraGetObjectsWhereDefault
        End Function

        ''' <summary>
        ''' Public by default, like the other members declared without a modifier.
        ''' </summary>
        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.OraGetParameters
        End Function

    End Class


    ''' <summary>
    ''' Returns a DB2-specific string from each method, including a parameter query, so callers get
    ''' a non-Nothing parameter query for this server as long as the resource exists.
    ''' </summary>
    Friend Class DbServerQueriesDB2
        Implements IDbServerQueries

        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.Db2GetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.Db2GetObjectsWhereDefault
        End Function

        Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.Db2GetParameters
        End Function

    End Class


    ''' <summary>
    ''' Follows the same pattern as Oracle, with MySql-prefixed resource names for all three
    ''' queries.
    ''' </summary>
    Friend Class DbServerQueriesMySql
        Implements IDbServerQueries


        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.MySqlGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.MySqlGetObjectsWhereDefault
        End Function

        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.MySqlGetParameters
        End Function


    End Class


    ''' <summary>
    ''' Follows the same pattern, with NuoDb-prefixed resources for the field, object and parameter
    ''' queries.
    ''' </summary>
    Friend Class DbServerQueriesNuoDB
        Implements IDbServerQueries


        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.NuoDbGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.NuoDbGetObjectsWhereDefault
        End Function

        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.NuoDbGetParameters
        End Function


    End Class


    ''' <summary>
    ''' Only GetObjectsWhereDefault is virtual here. GetFields and GetParameters are fixed for any
    ''' subclass.
    ''' </summary>
    Friend Class DbServerQueriesPostgreSql
        Implements IDbServerQueries


        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.PostgreSqlGetFields
        End Function

        ''' <summary>
        ''' Overridable, unlike the other PostgreSQL queries, so a subclass can replace only the
        ''' object filter.
        ''' </summary>
        Public Overridable Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            ' Because this Overridable method carries the Implements clause, a subclass override
            ' also answers interface calls to GetObjectsWhereDefault.
            Return My.Resources.ServerQueries.PostgreSqlGetObjectsWhereDefault
        End Function

        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.PostgreSqlGetParameters
        End Function


    End Class


    ''' <summary>
    ''' Reads SQLite-prefixed resources for fields and objects, but has no parameter resource.
    ''' </summary>
    Friend Class DbServerQueriesSQLite
        Implements IDbServerQueries


        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.SQLiteGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.SQLiteGetObjectsWhereDefault
        End Function

        ''' <summary>
        ''' There is no parameter query for SQLite, so callers get Nothing.
        ''' </summary>
        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            ' As with SQL Server CE, callers going through IDbServerQueries must test for Nothing
            ' before using the parameter query.
            Return Nothing
        End Function

    End Class


    ''' <summary>
    ''' Follows the same pattern, with Snowflake-prefixed resources for all three queries. None of
    ''' its members is Overridable.
    ''' </summary>
    Friend Class DbServerQueriesSnowflake
        Implements IDbServerQueries


        Public Function GetFields() As String Implements IDbServerQueries.GetFields
            Return My.Resources.ServerQueries.SnowflakeGetFields
        End Function

        Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return My.Resources.ServerQueries.SnowflakeGetObjectsWhereDefault
        End Function

        ''' <summary>
        ''' Returns SnowflakeGetParameters, so this server supplies a parameter query, unlike SQL
        ''' Server CE and SQLite.
        ''' </summary>
        Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return My.Resources.ServerQueries.SnowflakeGetParameters
        End Function


    End Class

End Namespace
