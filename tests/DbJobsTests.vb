Imports System.IO

''' <summary>
''' The database jobs run through the program's start against a SQLite file of the test's own and
''' the PostgreSQL and MariaDB servers on loopback. Each test makes its own uniquely named tables
''' and drops them. The program runs unregistered, behind the registration check: make and import
''' build at most 100 rows and refuse rows from another connection; exec and get-schema are not
''' limited. The data here is smaller unless a test says otherwise.
''' </summary>
Public Class DbJobsTests

    Private Const Pg As String = "Npgsql;Host=127.0.0.1;Port=5432;Database=gsqlcmd_test;Username=gsqlcmd;Password=gsqlcmd"
    Private Const My As String = "MySqlConnector;Server=127.0.0.1;Port=3306;Database=gsqlcmd_test;User ID=gsqlcmd;Password=gsqlcmd"

    Private Shared Function NewTable() As String
        Return "zz_db_" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Runs exec and expects success; returns the output.
    ''' </summary>
    Private Shared Function Exec(dir As String, connection As String, sql As String, ParamArray more As String()) As String
        Dim r = Gsql.Run(dir, {"exec", connection, sql}.Concat(more).ToArray())
        Assert.True(r.ExitCode = 0, r.Output)
        Return r.Output
    End Function

    Private Shared Sub Drop(connection As String, ParamArray tables As String())
        For Each t In tables
            Gsql.Run(Gsql.NewFolder(), "exec", connection, "DROP TABLE IF EXISTS " & t, "/NoWarnings")
        Next
    End Sub

    ''' <summary>
    ''' Makes the same table with two rows on a server or the SQLite file: an identity key, a
    ''' string and a number.
    ''' </summary>
    Private Shared Sub CreateTable(dir As String, connection As String, table As String)
        Dim key As String = If(connection = Pg, "serial PRIMARY KEY", If(connection = My, "int AUTO_INCREMENT PRIMARY KEY", "integer PRIMARY KEY AUTOINCREMENT"))
        Exec(dir, connection, $"CREATE TABLE {table} (id {key}, name varchar(50) NOT NULL, amount decimal(10,2)); INSERT INTO {table} (name, amount) VALUES ('a', 1.5); INSERT INTO {table} (name, amount) VALUES ('b', 2)")
    End Sub

    <Fact>
    Public Sub ExecRunsScriptFilesOnSQLiteAndPostgreSQL()
        Dim t = NewTable()
        Dim script = $"CREATE TABLE {t} (id int, txt varchar(20));" & vbLf &
                     $"INSERT INTO {t} VALUES (1, 'a;b'); -- a comment; with a semicolon" & vbLf &
                     $"INSERT INTO {t} VALUES (2, 'it''s');" & vbLf &
                     "-- print Loaded" & vbLf &
                     $"SELECT id, txt FROM {t} ORDER BY id;"
        ' The trigger and function bodies hold lines that end with ';' and stay whole.
        Dim sqlite = script & vbLf & $"CREATE TRIGGER {t}_tr AFTER DELETE ON {t} BEGIN{vbLf}INSERT INTO {t} VALUES (old.id * 10, 'x');{vbLf}END;" & vbLf &
                     $"DELETE FROM {t} WHERE id = 1;" & vbLf & $"SELECT id FROM {t} ORDER BY id;"
        Dim pgScript = script & vbLf & $"CREATE FUNCTION {t}_f() RETURNS int AS $$ BEGIN{vbLf}RETURN 42;{vbLf}END; $$ LANGUAGE plpgsql;" & vbLf &
                 $"SELECT {t}_f() AS f;" & vbLf & $"DROP FUNCTION {t}_f;" & vbLf & $"DROP TABLE {t};"
        Dim dir = Folder("lite.sql", sqlite, "pg.sql", pgScript)

        Assert.Equal({"Loaded", "id txt", " 1 a;b", " 2 it's", "id", " 2", "10"}, Lines(Exec(dir, "test.db", "lite.sql")))
        Try
            Assert.Equal({"Loaded", "id txt", " 1 a;b", " 2 it's", "f ", "42"}, Lines(Exec(dir, Pg, "pg.sql")))
        Finally
            Drop(Pg, t)
        End Try
    End Sub

    ''' <summary>
    ''' A name from gsqlcmd.config in the working folder (in any case; the first entry of a name
    ''' wins) and a plain connection string reach the same server; a server notice goes to the
    ''' console.
    ''' </summary>
    <Fact>
    Public Sub ExecTakesNamedAndPlainConnections()
        Dim t = NewTable()
        Dim dir = Folder("gsqlcmd.config",
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>" &
            "<add name=""maria"" providerName=""MySqlConnector"" connectionString=""Server=127.0.0.1;Port=3306;Database=gsqlcmd_test;User ID=gsqlcmd;Password=gsqlcmd"" />" &
            "<add name=""Maria"" providerName=""Npgsql"" connectionString=""Host=none"" /></connectionStrings></configuration>")
        Try
            CreateTable(dir, My, t)
            Assert.Equal({"name amount", "a       1.5", "b         2"}, Lines(Exec(dir, "MARIA", $"SELECT name, amount FROM {t} ORDER BY id")))
            Assert.Equal({$"Unknown table 'gsqlcmd_test.{t}_none'"}, Lines(Exec(dir, "maria", $"DROP TABLE IF EXISTS {t}_none")))
            Assert.Equal({$"table ""{t}_none"" does not exist, skipping"}, Lines(Exec(dir, Pg, $"DROP TABLE IF EXISTS {t}_none")))
        Finally
            Drop(My, t)
        End Try
    End Sub

    ''' <summary>
    ''' The output file's extension or /OutputDataFormat picks the format; PostgreSQL dates come
    ''' out as dates.
    ''' </summary>
    <Fact>
    Public Sub ExecWritesEveryOutputFormat()
        Dim dir = Gsql.NewFolder()
        Dim sql = "SELECT 1 AS id, 'a' AS name, DATE '2024-05-06' AS d UNION ALL SELECT 2, 'b', DATE '2024-12-31' ORDER BY id"
        For Each f In {"o.csv", "o.htm", "o.xml", "o.json", "o.txt"}
            Assert.Equal("", Exec(dir, Pg, sql, f))
        Next
        Dim read = Function(f As String) File.ReadAllText(Path.Combine(dir, f)).Replace(vbCr, "")

        Assert.Equal("id;""name"";d" & vbLf & "1;""a"";2024-05-06" & vbLf & "2;""b"";2024-12-31" & vbLf, read("o.csv"))
        Assert.Contains("<tr><th>id</th><th>name</th><th>d</th></tr>" & vbLf & "<tr><td class=""r"">1</td><td>a</td>", read("o.htm"))
        Assert.Contains("<row><id>1</id><name>a</name><d>2024-05-06</d></row>", read("o.xml"))
        Assert.Equal("[{""id"":1,""name"":""a"",""d"":""2024-05-06""}" & vbLf & ",{""id"":2,""name"":""b"",""d"":""2024-12-31""}" & vbLf & "]", read("o.json").TrimEnd())
        Assert.StartsWith("id name d", read("o.txt"))
        Assert.Equal(read("o.json"), Exec(dir, Pg, sql, "/OutputDataFormat=json").Replace(vbCr, ""))

        ' ToFiles: the column named like the output file names each file, the other is its text.
        Directory.CreateDirectory(Path.Combine(dir, "out"))
        Assert.Equal("", Exec(dir, Pg, "SELECT 'f' || id AS fn, name FROM (" & sql & ") s", "out/fn.txt", "/OutputDataFormat=ToFiles"))
        Assert.Equal("b", File.ReadAllText(Path.Combine(dir, "out", "f2.txt")))
    End Sub

    ''' <summary>
    ''' /Set fills the SQL parameters of each server (@name on SQLite, :name on PostgreSQL) and the
    ''' {name} items of the output name; /Parse shows the split script and /Prepare the SQL text,
    ''' neither touching the database.
    ''' </summary>
    <Fact>
    Public Sub ExecSetParseAndPrepare()
        Dim dir = Gsql.NewFolder()
        Exec(dir, "test.db", "CREATE TABLE q (id int, name text); INSERT INTO q VALUES (1, 'a'), (2, 'b')")

        Assert.Equal("", Exec(dir, "test.db", "SELECT name FROM q WHERE id = @id", "/Set=id=2", "out-{id}.csv"))
        Assert.Equal("""name""" & vbLf & """b""", File.ReadAllText(Path.Combine(dir, "out-2.csv")).Replace(vbCr, "").TrimEnd())
        Assert.Equal({"v", "it's"}, Lines(Exec(dir, Pg, "SELECT :n AS v", "/Set=n=it's")))

        Assert.Equal({"-- Command Start", "DELETE FROM q", "-- Command End", "-- Command Start", "SELECT 1", "-- Command End"},
                     Lines(Exec(dir, "test.db", "DELETE FROM q;" & vbLf & "SELECT 1", "/Parse")))
        Assert.Equal("SELECT name FROM q WHERE id = 1", Exec(dir, "test.db", "SELECT name FROM q WHERE id = @id", "/Set=id=1", "/Prepare"))
        Assert.Equal({"id name", " 1 a", " 2 b"}, Lines(Exec(dir, "test.db", "SELECT * FROM q")))
    End Sub

    ''' <summary>
    ''' A file mask runs each file as a task, and an output mask names each result after its input;
    ''' an @list file names the tasks and their outputs.
    ''' </summary>
    <Fact>
    Public Sub ExecRunsMasksAndListsOfTasks()
        Dim dir = Folder("a1.sql", "SELECT name FROM q WHERE id = 1", "a2.sql", "SELECT name FROM q WHERE id = 2",
                         "list.txt", "a2.sql o2.txt" & vbLf & "a1.sql o1.txt" & vbLf)
        Exec(dir, "test.db", "CREATE TABLE q (id int, name text); INSERT INTO q VALUES (1, 'a'), (2, 'b')")

        Assert.Equal({"name", "a", "name", "b"}, Lines(Exec(dir, "test.db", "a*.sql")))
        Assert.Equal("", Exec(dir, "test.db", "a*.sql", "*.csv"))
        Assert.Equal("""name""" & vbLf & """b""", File.ReadAllText(Path.Combine(dir, "a2.csv")).Replace(vbCr, "").TrimEnd())
        Assert.Equal("", Exec(dir, "test.db", "@list.txt"))
        Assert.Equal("name" & vbLf & "a", File.ReadAllText(Path.Combine(dir, "o1.txt")).Replace(vbCr, "").TrimEnd())
        Assert.Equal("name" & vbLf & "b", File.ReadAllText(Path.Combine(dir, "o2.txt")).Replace(vbCr, "").TrimEnd())
    End Sub

    <Fact>
    Public Sub ExecFailingStatementGivesServerMessageAndExitCode4()
        Dim dir = Gsql.NewFolder()
        Dim t = NewTable()
        Dim r = Gsql.Run(dir, "exec", Pg, $"INSERT INTO {t} VALUES (1)")
        Assert.Equal(4, r.ExitCode)
        Assert.StartsWith($"Execution error: 42P01: relation ""{t}"" does not exist", r.Output)

        r = Gsql.Run(dir, "exec", My, $"INSERT INTO {t} VALUES (1)")
        Assert.Equal(4, r.ExitCode)
        Assert.Equal($"Execution error: Table 'gsqlcmd_test.{t}' doesn't exist", r.Output.Trim())

        r = Gsql.Run(dir, "exec", "test.db", "INSERT INTO nothere VALUES (1)")
        Assert.Equal(4, r.ExitCode)
        Assert.Contains("no such table: nothere", r.Output)
    End Sub

    ''' <summary>
    ''' Restrictions follow the collection name after commas (and end the text); the SELECT form
    ''' picks columns, and its WHERE and ORDER BY filter and sort the rows.
    ''' </summary>
    <Fact>
    Public Sub GetSchemaFiltersACollection()
        Dim dir = Gsql.NewFolder()
        Dim t = NewTable()
        Try
            CreateTable(dir, Pg, t)
            Exec(dir, "test.db", $"CREATE TABLE {t} (x int);" & vbLf & "CREATE TABLE other (y int)")

            Assert.Equal({"table_name", t}, Lines(Gsql.Run(dir, "get-schema", Pg, $"SELECT table_name FROM Tables WHERE table_name = '{t}'").Output))
            Assert.Equal({"column_name", "id", "name", "amount"}, Lines(Gsql.Run(dir, "get-schema", Pg, $"SELECT column_name FROM Columns,,public,{t}").Output))
            Assert.Equal({"TABLE_NAME", t, "other"}, Lines(Gsql.Run(dir, "get-schema", "test.db", "SELECT TABLE_NAME FROM Tables ORDER BY TABLE_NAME DESC").Output))
            Assert.Equal(0, Gsql.Run(dir, "get-schema", "test.db", "Tables,,,other", "other.csv").ExitCode)
            Assert.Equal(2, File.ReadAllLines(Path.Combine(dir, "other.csv")).Length)
        Finally
            Drop(Pg, t)
        End Try
    End Sub

    ''' <summary>
    ''' A new SQLite file is made and can be used; a server database has no branch and nothing
    ''' happens, as written.
    ''' </summary>
    <Fact>
    Public Sub CreateDatabaseMakesASQLiteFile()
        Dim dir = Gsql.NewFolder()
        Dim r = Gsql.Run(dir, "create-database", "new.db")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("SQLite database Data Source=new.db;", r.Output)
        Assert.True(File.Exists(Path.Combine(dir, "new.db")))
        Assert.Equal({"n", "0"}, Lines(Exec(dir, "new.db", "CREATE TABLE a (x int);" & vbLf & "SELECT count(x) AS n FROM a")))

        r = Gsql.Run(dir, "create-database", Pg)
        Assert.Equal(0, r.ExitCode)
        Assert.Equal("", r.Output)
    End Sub

    ''' <summary>
    ''' Runs the program with another per-user data folder, which holds the User location's file.
    ''' </summary>
    Private Shared Function RunWithUserFolder(workDir As String, dataHome As String, ParamArray args As String()) As String
        Return Gsql.RunWith(New Dictionary(Of String, String) From {{"XDG_DATA_HOME", dataHome}}, workDir, args).Output
    End Function

    Private Shared Function Config(ParamArray entries As String()) As String
        Dim text = "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>"
        For i As Integer = 0 To entries.Length - 1 Step 3
            text &= $"<add name=""{entries(i)}"" providerName=""{entries(i + 1)}"" connectionString=""{entries(i + 2)}"" />"
        Next
        Return text & "</connectionStrings></configuration>"
    End Function

    ''' <summary>
    ''' Local is gsqlcmd.config in the working folder, User the per-user file, App the file beside
    ''' the program; Default lists them in that order, and /ServerType keeps one kind of server.
    ''' </summary>
    <Fact>
    Public Sub ShowConnectionsListsEachLocation()
        Dim appName = "app" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim dir = Folder("gsqlcmd.config", Config("loc", "Npgsql", "Host=h", "lite", "System.Data.SQLite", "Data Source=a.db"))
        Dim dataHome = Gsql.NewFolder()
        Directory.CreateDirectory(Path.Combine(dataHome, "Galtario", "gsqlcmd"))
        File.WriteAllText(Path.Combine(dataHome, "Galtario", "gsqlcmd", "gsqlcmd.config"), Config("usr", "MySqlConnector", "Server=h"))
        Dim appFile = Path.Combine(AppContext.BaseDirectory, "gsqlcmd.exe.config")
        File.WriteAllText(appFile, Config(appName, "Npgsql", "Host=h"))
        Try
            Assert.Equal({"Local           loc", "Local           lite", "User            usr", "App             " & appName},
                         Lines(RunWithUserFolder(dir, dataHome, "show-connections")))
            Assert.Equal({"User            usr"}, Lines(RunWithUserFolder(dir, dataHome, "show-connections", "/Location=User")))
            Assert.Equal({"Local           loc", "App             " & appName}, Lines(RunWithUserFolder(dir, dataHome, "show-connections", "/ServerType=PostgreSQL")))
            Assert.Equal({"Local           lite"}, Lines(RunWithUserFolder(dir, dataHome, "show-connections", "/Location=Local", "/ServerType=SQLite")))
            Assert.Equal({"App             " & appName}, Lines(Gsql.Run(dir, "show-connections", "/Location=App").Output))
        Finally
            File.Delete(appFile)
        End Try
    End Sub

    <Fact>
    Public Sub ShowConnectionPrintsSummaryAndEachProperty()
        Dim dir = Folder("gsqlcmd.config", Config("pg", "Npgsql", "Host=127.0.0.1;Port=5432;Database=gsqlcmd_test;Username=gsqlcmd;Password=gsqlcmd"))
        Assert.Equal({"Connection:     pg", "Server:         127.0.0.1;Port=5432", "Database:       gsqlcmd_test", "Username:       gsqlcmd", "Password:       gsqlcmd"},
                     Lines(Gsql.Run(dir, "show-connection", "pg").Output))
        Dim expected As New Dictionary(Of String, String) From {
            {"provider", "Npgsql"}, {"servertype", "PostgreSQL"}, {"server", "127.0.0.1;Port=5432"}, {"database", "gsqlcmd_test"},
            {"username", "gsqlcmd"}, {"password", "gsqlcmd"}, {"authentication", "SqlPassword"}, {"defaultconnectionstring", "Npgsql"},
            {"connectionstring", "Server=127.0.0.1;Port=5432;Database=gsqlcmd_test;User Id=gsqlcmd;Password=gsqlcmd"}}
        For Each kv In expected
            Assert.Equal(kv.Value, Gsql.Run(dir, "show-connection", "pg", kv.Key).Output.Trim())
        Next
        Assert.Equal("a.db", Gsql.Run(dir, "show-connection", "a.db", "filename").Output.Trim())
        Dim r = Gsql.Run(dir, "show-connection", "pg", "colour")
        Assert.Equal(2, r.ExitCode)
        Assert.Equal("Unknown name: colour", r.Output.Trim())
    End Sub

    <Fact>
    Public Sub ShowProvidersListsTheInstalledProviders()
        Dim dir = Gsql.NewFolder()
        Assert.Equal({"Microsoft.Data.SqlClient", "MySqlConnector", "Npgsql", "System.Data.SQLite"}, Lines(Gsql.Run(dir, "show-providers").Output))
        Assert.Equal({"Npgsql"}, Lines(Gsql.Run(dir, "show-providers", "/ServerType=PostgreSQL").Output))
    End Sub

    ''' <summary>
    ''' The target's fields are loaded from each server's catalogue: the identity key is left out of
    ''' INSERT and is the key of UPDATE and DELETE; /KeyFields replaces the key.
    ''' </summary>
    <Fact>
    Public Sub MakeBuildsCommandsFromCsvAndJsonOnEachServer()
        Dim t = NewTable()
        Dim dir = Folder("a.csv", "id,name,amount" & vbLf & "1,x,10.5" & vbLf & "2,it's,20" & vbLf,
                         "a.json", "[{""id"":1,""name"":""x"",""amount"":10.5}]",
                         "k.csv", "id,lang,name" & vbLf & "1,en,a" & vbLf & "2,,b" & vbLf,
                         "d.csv", "id,d" & vbLf & "1,2 12:30:00" & vbLf)
        Try
            For Each c In {"test.db", Pg, My}
                CreateTable(dir, c, t)
            Next
            ' A Knex seed for a two-part key: a row that leaves one key part empty still closes its orWhere.
            Exec(dir, "test.db", "CREATE TABLE k (id integer, lang text, name text, PRIMARY KEY (id, lang))")
            Assert.Contains("    .orWhere({ id: 2 });", Lines(Gsql.Run(dir, "make", "test.db", "k.csv", "/Table=k", "/Knex").Output))
            ' Unregistered, make warns that rows are limited; the two rows here are all built.
            Const Warning = "The unregistered edition processes a limited number of rows. Register the product to remove the limit."
            Assert.Equal({Warning, $"INSERT INTO ""{t}"" (""name"", ""amount"") VALUES ('x', 10.5);", $"INSERT INTO ""{t}"" (""name"", ""amount"") VALUES ('it''s', 20);"},
                         Lines(Gsql.Run(dir, "make", "test.db", "a.csv", "/Table=" & t).Output))
            Assert.Equal({Warning, "SET SESSION TIME ZONE 'Etc/UTC';", $"UPDATE ""public"".""{t}"" SET ""name"" = 'x', ""amount"" = 10.5 WHERE ""id"" = 1;"},
                         Lines(Gsql.Run(dir, "make", Pg, "a.json", "/Table=" & t, "/Update").Output))
            Assert.Equal({Warning, $"DELETE FROM `gsqlcmd_test`.`{t}` WHERE `name` = 'x';", $"DELETE FROM `gsqlcmd_test`.`{t}` WHERE `name` = 'it''s';"},
                         Lines(Gsql.Run(dir, "make", My, "a.csv", "/Table=" & t, "/Delete", "/KeyFields=name").Output))
            Dim merge = Lines(Gsql.Run(dir, "make", My, "a.json", "/Table=" & t, "/Merge", "/InsertIdentity").Output)
            Assert.Equal($"UPDATE `gsqlcmd_test`.`{t}` SET `name` = 'x', `amount` = 10.5 WHERE `id` = 1;", merge(1))
            Assert.StartsWith($"INSERT INTO `gsqlcmd_test`.`{t}` (`id`, `name`, `amount`) SELECT s.`id`, s.`name`, s.`amount` FROM (SELECT 1 AS `id`, 'x' AS `name`, 10.5 AS `amount`) s LEFT OUTER JOIN", merge(2))

            Dim r = Gsql.Run(dir, "make", Pg, "a.csv", "/Table=" & t, "out.sql")
            Assert.Equal(Warning, r.Output.Trim())
            Assert.Contains($"INSERT INTO ""public"".""{t}"" (""name"", ""amount"") VALUES ('it''s', 20);", File.ReadAllText(Path.Combine(dir, "out.sql")))

            ' A time of two days and a half keeps its days in a MySQL TIME.
            Exec(dir, My, $"CREATE TABLE {t}_d (id int PRIMARY KEY, d time)")
            Assert.Equal($"INSERT INTO `gsqlcmd_test`.`{t}_d` (`id`, `d`) VALUES (1, '60:30:00');",
                         Lines(Gsql.Run(dir, "make", My, "d.csv", "/Table=" & t & "_d").Output).Last())
        Finally
            Drop(Pg, t)
            Drop(My, t, t & "_d")
        End Try
    End Sub

    ''' <summary>
    ''' Rows from a query on the make connection itself; rows from another connection need the
    ''' Enterprise edition, which the unregistered program has not.
    ''' </summary>
    <Fact>
    Public Sub MakeTakesRowsFromAQueryOnTheSameConnection()
        Dim t = NewTable()
        Dim dir = Gsql.NewFolder()
        Try
            CreateTable(dir, Pg, t)
            Dim sql = "SELECT 5 AS id, 'q' AS name, 3.25 AS amount"
            Assert.Equal({"SET SESSION TIME ZONE 'Etc/UTC';", $"INSERT INTO ""public"".""{t}"" (""name"", ""amount"") VALUES ('q', 3.25);"},
                         Lines(Gsql.Run(dir, "make", Pg, sql, "/Table=" & t).Output))
            Dim viaName = Lines(Gsql.Run(dir, "make", Pg, Pg & "::" & sql, "/Table=" & t, "/Merge").Output)
            Assert.Equal($"UPDATE ""public"".""{t}"" SET ""name"" = 'q', ""amount"" = 3.25 WHERE ""id"" = 5;", viaName(1))

            Dim r = Gsql.Run(dir, "make", Pg, My & "::" & sql, "/Table=" & t)
            Assert.Equal(3, r.ExitCode)
            Assert.Equal("This feature requires the Enterprise edition.", r.Output.Trim())
        Finally
            Drop(Pg, t)
        End Try
    End Sub

    <Fact>
    Public Sub ImportExecutesTheCommandsOnTheTarget()
        Dim t = NewTable()
        Dim dir = Folder("a.csv", "name,amount" & vbLf & "c,3" & vbLf & "d,4" & vbLf,
                         "a.json", "[{""id"":1,""name"":""A"",""amount"":9},{""id"":7,""name"":""g"",""amount"":7}]")
        Try
            For Each c In {"test.db", My}
                CreateTable(dir, c, t)
                Assert.Equal(0, Gsql.Run(dir, "import", c, "a.csv", "/Table=" & t).ExitCode)
                Assert.Equal(0, Gsql.Run(dir, "import", c, "a.json", "/Table=" & t, "/Merge", "/InsertIdentity").ExitCode)
                Assert.Equal({"id name amount", " 1 A         9", " 2 b         2", " 3 c         3", " 4 d         4", " 7 g         7"},
                             Lines(Exec(dir, c, $"SELECT id, name, amount FROM {t} ORDER BY id")))
            Next
            ' A failing command rolls the import back with exit code 4.
            Dim r = Gsql.Run(dir, "import", My, "a.json", "/Table=" & t, "/InsertIdentity")
            Assert.Equal(4, r.ExitCode)
            Assert.Equal({"n", "5"}, Lines(Exec(dir, My, $"SELECT count(*) AS n FROM {t}")))
        Finally
            Drop(My, t)
        End Try
    End Sub

    <Fact>
    Public Sub MakeTableSelectWritesTheSelect()
        Dim t = NewTable()
        Dim dir = Gsql.NewFolder()
        Try
            CreateTable(dir, My, t)
            Assert.Equal({"SELECT", "    `id`,", "    `name`,", "    `amount`", "FROM", $"    `gsqlcmd_test`.`{t}`"},
                         Lines(Gsql.Run(dir, "make-table-select", My, t).Output))
            Assert.Equal("", Gsql.Run(dir, "make-table-select", My, t, "sel.sql").Output)
            Assert.StartsWith("SELECT", File.ReadAllText(Path.Combine(dir, "sel.sql")))
        Finally
            Drop(My, t)
        End Try
    End Sub

    ''' <summary>
    ''' Behind the registration check: make builds 100 of 150 rows, while exec returns them all.
    ''' </summary>
    <Fact>
    Public Sub UnregisteredMakeIsCappedAt100RowsButExecIsNot()
        Dim dir = Folder("big.csv", "x" & vbLf & String.Join(vbLf, Enumerable.Range(1, 150)) & vbLf)
        Exec(dir, "test.db", "CREATE TABLE big (x int)")
        Dim make = Lines(Gsql.Run(dir, "make", "test.db", "big.csv", "/Table=big").Output)
        Assert.Equal(100, make.Count(Function(l) l.StartsWith("INSERT")))
        Assert.Equal("INSERT INTO ""big"" (""x"") VALUES (100);", make.Last())
        Assert.Equal(0, Gsql.Run(dir, "import", "test.db", "big.csv", "/Table=big").ExitCode)
        Exec(dir, "test.db", "INSERT INTO big SELECT x + 100 FROM big")
        Assert.Equal(201, Lines(Exec(dir, "test.db", "SELECT x FROM big")).Length)
        Assert.Equal(21, Lines(Exec(dir, "test.db", "SELECT x FROM big", "/Limit=20")).Length)
    End Sub

    <Fact>
    Public Sub MissingConnectionAndUnknownProviderAreReported()
        Dim dir = Folder("gsqlcmd.config", Config("ora", "Oracle.ManagedDataAccess.Client", "Data Source=x"))
        Dim r = Gsql.Run(dir, "exec", "nowhere", "SELECT 1")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("Unknown connection: nowhere", r.Output.Trim())

        r = Gsql.Run(dir, "exec", "Foo.Data;Data Source=x", "SELECT 1")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("Unknown connection: Foo.Data;Data Source=x", r.Output.Trim())

        ' A known provider that this build does not ship is not found when the query runs.
        r = Gsql.Run(dir, "exec", "ora", "SELECT 1")
        Assert.Equal(4, r.ExitCode)
        Assert.Equal("Execution error: Oracle.ManagedDataAccess.Client not found", r.Output.Trim())
    End Sub

    <Fact>
    Public Sub MissingTableIsReported()
        Dim dir = Gsql.NewFolder()
        Dim r = Gsql.Run(dir, "make", Pg, "SELECT 1")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("A target table is required: use /Table=<name>.", r.Output.Trim())

        r = Gsql.Run(dir, "make-table-select", Pg, "zz_db_no_such_table")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("Table not found: zz_db_no_such_table", r.Output.Trim())

        r = Gsql.Run(Folder("a.csv", "x" & vbLf & "1" & vbLf), "make", My, "a.csv", "/Table=zz_db_no_such_table")
        Assert.Equal(3, r.ExitCode)
        Assert.Equal("The database object zz_db_no_such_table does not exist.", r.Output.Trim())
    End Sub

End Class
