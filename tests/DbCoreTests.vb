Imports System.IO
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.ScriptParsers
Imports Galtario.gsqlcmd

''' <summary>
''' The database classes the program calls: the provider table, the configuration files, the
''' script parser and the provider loader with the reader wrapper.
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
        check("MySqlConnector;Server=127.0.0.1", "MySqlConnector", DbServerType.MySQL, DbProviderClassType.Net)
        check("System.Data.SQLite;Data Source=a.db;Version=3;", "System.Data.SQLite", DbServerType.SQLite, DbProviderClassType.Net)
        check("Microsoft.Data.SqlClient;Data Source=.;Initial Catalog=d", "Microsoft.Data.SqlClient", DbServerType.SqlServer, DbProviderClassType.Net)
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

    <Fact>
    Public Sub ProviderIsFoundFromANamedConnection()
        Dim file = Path.Combine(Gsql.NewFolder(), "gsqlcmd.config")
        IO.File.WriteAllText(file,
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>" &
            "<add name=""Sales"" providerName=""MySqlConnector"" connectionString=""Server=h;Database=sales"" />" &
            "<add name=""sales"" providerName=""Npgsql"" connectionString=""Host=other"" />" &
            "<add name=""odbc"" providerName=""System.Data.Odbc"" connectionString=""Driver={MySQL ODBC 8.0 Unicode Driver};Server=h"" />" &
            "</connectionStrings></configuration>")
        Dim providerName As String = Nothing
        Dim connectionString As String = Nothing

        ' Names ignore case and the first entry of a name wins.
        Assert.True(AppConfigHelper.FindConnectionString(file, "SALES", providerName, connectionString))
        Assert.Equal(("MySqlConnector", "Server=h;Database=sales"), (providerName, connectionString))
        Dim provider = DbProviders.GetProvider(providerName, connectionString)
        Assert.Equal(DbProviderType.MySqlNet, provider.ProviderType)

        ' For ODBC the connection string picks the server.
        Assert.True(AppConfigHelper.FindConnectionString(file, "odbc", providerName, connectionString))
        Assert.Equal(DbServerType.MySQL, DbProviders.GetProvider(providerName, connectionString).ServerType)

        Assert.False(AppConfigHelper.FindConnectionString(file, "none", providerName, connectionString))
        Assert.False(AppConfigHelper.FindConnectionString(file & ".missing", "Sales", providerName, connectionString))
        Assert.Equal({"Sales", "odbc"}, AppConfigHelper.GetConnectionStrings(file).Keys)
    End Sub

    Private Shared Function Split(commands As IList(Of DbExecuteCommand)) As String()
        Return commands.Select(Function(c) If(c.IsInternal, "print: ", "") & c.CommandText.Replace(vbCr, "")).ToArray()
    End Function

    <Fact>
    Public Sub PostgreSqlScriptIsSplitIntoCommands()
        Dim server = DbServer.GetServer(DbServerType.PostgreSQL)
        Dim script = "-- print Start" & vbLf &
                     "INSERT INTO t VALUES ('a;' || 'b');" & vbLf & "-- note; here" & vbLf &
                     "CREATE FUNCTION f() RETURNS int AS $$" & vbLf & "BEGIN" & vbLf & "  RETURN 1;" & vbLf & "END;" & vbLf & "$$ LANGUAGE plpgsql;" & vbLf &
                     "DO $body$ BEGIN PERFORM 1; END $body$;" & vbLf &
                     "/* block; comment */ SELECT ""a;b"" FROM t;" & vbLf & vbLf &
                     "SELECT 2"
        Assert.Equal({"print: Start",
                      "INSERT INTO t VALUES ('a;' || 'b')",
                      "-- note; here" & vbLf & "CREATE FUNCTION f() RETURNS int AS $$" & vbLf & "BEGIN" & vbLf & "  RETURN 1;" & vbLf & "END;" & vbLf & "$$ LANGUAGE plpgsql",
                      "DO $body$ BEGIN PERFORM 1; END $body$",
                      "/* block; comment */ SELECT ""a;b"" FROM t",
                      "SELECT 2"},
                     Split(DbSqlScriptParser.ParsePostgreSqlScriptToCommands(script, server.ScriptBatchTerminator, server.ScriptPrintCommand)))
    End Sub

    <Fact>
    Public Sub SQLiteScriptIsSplitIntoCommands()
        Dim server = DbServer.GetServer(DbServerType.SQLite)
        Dim trigger = "CREATE TRIGGER tr AFTER INSERT ON [a;b]" & vbLf & "BEGIN" & vbLf & "  INSERT INTO log VALUES ('x;');" & vbLf & "  UPDATE n SET c = c + 1;" & vbLf & "END"
        Dim script = "CREATE TABLE [a;b] (x int);" & vbLf & trigger & ";" & vbLf & "INSERT INTO [a;b] VALUES (1);" & vbLf & "-- only a comment;" & vbLf & "-- print Done"
        Assert.Equal({"CREATE TABLE [a;b] (x int)", trigger, "INSERT INTO [a;b] VALUES (1)", "print: Done"},
                     Split(DbSqlScriptParser.ParseSQLiteScriptToCommands(script, server.ScriptBatchTerminator, server.ScriptPrintCommand)))
    End Sub

    ''' <summary>
    ''' The providers come from the program's folder through the loader; the wrapper detects Npgsql
    ''' from its reader and reads Npgsql 10's date and time as DateTime and TimeSpan.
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

        factory = DynamicAssemblyLoader.GetFactory("Npgsql", message)
        Using cn = factory.CreateConnection()
            cn.ConnectionString = "Host=127.0.0.1;Port=5432;Database=gsqlcmd_test;Username=gsqlcmd;Password=gsqlcmd"
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "SELECT DATE '2024-05-06' AS d, TIME '12:34:56' AS t"
                Using reader = cmd.ExecuteReader()
                    Dim w As New DbDataReaderWrapper(reader)
                    Assert.Equal(DbProviderType.PostgreSqlNet, w.ProviderType)
                    Assert.Equal({GetType(Date), GetType(TimeSpan)}, w.DataTypes)
                    Dim values(1) As Object
                    reader.Read()
                    w.GetValues(values)
                    Assert.Equal(New Object() {#2024-05-06#, New TimeSpan(12, 34, 56)}, values)
                End Using
            End Using
        End Using
    End Sub

End Class
