Imports System.IO
Imports Galtario.Data.DbCore
Imports Galtario.gsqlcmd

''' <summary>
''' The database classes the program calls: the provider table and the provider loader with the
''' reader wrapper.
''' </summary>
Public Class DbCoreTests

    <Fact>
    Public Sub ProviderIsFoundFromTheConnectionString()
        Dim check = Sub(cs As String, name As String, serverType As DbServerType, classType As DbProviderClassType)
                        Dim p = DbProviders.GetProvider(cs)
                        Assert.Equal(name, p.ProviderName)
                        Assert.Equal(serverType, p.ServerType)
                        Assert.Equal(classType, p.ProviderClassType)
                    End Sub
        check("Npgsql;Host=127.0.0.1;Database=d", "Npgsql", DbServerType.PostgreSQL, DbProviderClassType.Net)
        check("Provider=SQLOLEDB.1;Data Source=.", "System.Data.OleDb", DbServerType.SqlServer, DbProviderClassType.OleDb)
        check("Driver={PostgreSQL Unicode};Server=h", "System.Data.Odbc", DbServerType.PostgreSQL, DbProviderClassType.Odbc)
        Assert.Equal(DbServerType.Unknown, DbProviders.GetProvider("Foo.Data;Data Source=x").ServerType)
        Assert.Equal(DbServerType.Unknown, DbProviders.GetProvider("Host=h;Database=d").ServerType)
        Assert.Equal(DbProviderType.NotInitialized, DbProviders.GetProvider(DirectCast(Nothing, String)).ProviderType)

        ' The program drops the provider prefix of a .NET provider's string, and a .db name becomes
        ' a SQLite connection string.
        Dim provider As DbProvider = Nothing
        Dim connectionString As String = Nothing
        Assert.True(SqlExec.ParseConnectionString("Npgsql;Host=127.0.0.1;Database=d", provider, connectionString, True))
        Assert.Equal(("Npgsql", "Host=127.0.0.1;Database=d"), (provider.ProviderName, connectionString))
        Assert.True(SqlExec.ParseConnectionString("zz-none.db", provider, connectionString, True))
        Assert.Equal(DbServerType.SQLite, provider.ServerType)
        Assert.StartsWith("Data Source=zz-none.db;", connectionString)
    End Sub

    ''' <summary>
    ''' The providers come from the program's folder through the loader and are read through the
    ''' wrapper.
    ''' </summary>
    <Fact>
    Public Sub DatabasesAreOpenedThroughTheLoaderAndReadThroughTheWrapper()
        Dim message As String = Nothing
        Dim factory = DynamicAssemblyLoader.GetFactory("System.Data.SQLite", message)
        Assert.True(factory IsNot Nothing, message)
        Using cn = factory.CreateConnection()
            cn.ConnectionString = "Data Source=" & Path.Combine(Gsql.NewFolder(), "w.db") & ";Version=3;"
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "CREATE TABLE t (id integer, name text, amount real); INSERT INTO t VALUES (1, 'a', 1.5), (2, NULL, 2)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT id, name, amount FROM t ORDER BY id"
                Using reader = cmd.ExecuteReader()
                    ' As make does, the provider type is given; SQLite has no type detector.
                    Dim w As New DbDataReaderWrapper(reader, DbProviderType.SQLiteNet)
                    Assert.Equal({"id", "name", "amount"}, w.ColumnNames)
                    Dim values(2) As Object
                    Assert.True(reader.Read())
                    Assert.Equal(3, w.GetValues(values))
                    Assert.Equal(New Object() {1L, "a", 1.5}, values)
                    Assert.True(reader.Read())
                    w.GetValues(values)
                    Assert.Equal(DBNull.Value, values(1))
                    Assert.False(reader.Read())
                End Using
            End Using
        End Using
    End Sub

End Class
