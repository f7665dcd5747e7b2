Imports System.IO
Imports Galtario.Data.SqlHelper
Imports Galtario.Data.WebAuth
Imports Galtario.gsqlcmd
Imports Galtario.RegisterProduct

Public Class PartsTests

    <Fact>
    Public Sub CommandLineSplitsOptionsFromPositionalTokens()
        ' Tokens start with the program name and the mode word; options may begin with "/" or "-",
        ' so "/Table=t1" and "-table=t2" both set Table, and the later one wins.
        Dim p As New CommandLineParameters({"gsqlcmd", "make-fmt+", "data.csv", "/Table=t1", "-table=t2", "/bogus",
                                            "/FirstRow=3", "/Headers=a: 1", "/Headers=b: 2", "/NoBOM"})
        Assert.Equal(CommandLineParameters.Modes.MakeFmtPlus, p.Mode)
        ' Count is 3 here: the program name, the mode and "data.csv". None of the seven option
        ' tokens is counted.
        Assert.Equal(3, p.Count)
        Assert.Equal("data.csv", p.Input)
        ' A repeated option keeps its last value; a list option keeps every value.
        Assert.Equal("t2", p.Table)
        ' "/FirstRow=3" is read back as the integer 3, and "/NoBOM" with no value sets a flag.
        Assert.Equal(3, p.FirstRow)
        Assert.True(p.NoBOM)
        Assert.Equal({"a: 1", "b: 2"}, p.Headers)
        ' An unrecognized option does not stop parsing. It is kept by name, without its leading
        ' "/".
        Assert.Equal({"bogus"}, p.UnknownOptions)

        ' Mode words must match in full: "del-if-html" maps to DelIfHtml, while "del-if-htm" gives
        ' Unknown.
        Assert.Equal(CommandLineParameters.Modes.DelIfHtml, New CommandLineParameters({"gsqlcmd", "del-if-html", "f/"}).Mode)
        Assert.Equal(CommandLineParameters.Modes.Unknown, New CommandLineParameters({"gsqlcmd", "del-if-htm", "f/"}).Mode)
    End Sub

    <Fact>
    Public Sub SettingsFileSetsOptionsByUnderscoreNames()
        Dim dir = Gsql.NewFolder()
        Dim file = Path.Combine(dir, "auth.txt")
        ' The settings mix a "#" comment line, an option written with a leading "/" and an
        ' underscore, spaces around "=", and a key that names no option.
        IO.File.WriteAllText(file, "# settings" & vbLf & "/output_separator=;" & vbLf & "refresh_token = r1" & vbLf & "client_id=abc" & vbLf)
        ' The parser runs in the test process, so the file is given relative to that process's
        ' current directory.
        Dim p As New CommandLineParameters({"gsqlcmd", "get-token", Path.GetRelativePath(Environment.CurrentDirectory, file)})
        ' CreateAuthData reads the settings file. Keys naming options set those options, and
        ' client_id, which names none, lands in UserOptions.
        p.CreateAuthData()
        Assert.Equal(";", p.OutputSeparator)
        Assert.Equal("r1", p.RefreshToken)
        Assert.Equal("abc", CStr(p.UserOptions("client_id")))
        Assert.IsType(Of AuthDataOAuth2)(p.AuthData)
    End Sub

    <Fact>
    Public Sub SelectParserReadsQuotedNamesAndStrings()
        ' Brackets quote names with spaces, single quotes quote a string holding a comma, and a
        ' doubled single quote stays inside the string.
        Dim s As New SelectParser("SELECT [Last Name] AS n, 'a,b' AS s, Price FROM [my data.csv] WHERE Name = 'O''Brien' ORDER BY Price")
        Assert.True(s.IsSelect)
        Assert.Equal("[my data.csv]", s.QueryObject)
        ' A bracketed column comes back without its brackets, while the table name keeps them and
        ' a string literal keeps its quotes.
        Assert.Equal({"Last Name", "'a,b'", "Price"}, s.Columns)
        ' A column without AS gets its own name as its alias.
        Assert.Equal({"n", "s", "Price"}, s.Aliases)
        Assert.Equal("Name = 'O''Brien'", s.Where)
        Assert.Equal("Price", s.OrderBy)
        Assert.True(SqlParser.IsSqlCode("SELECT * FROM dbo.t"))
        ' A path with "/" after FROM is not taken for SQL, while a schema-qualified table name is.
        Assert.False(SqlParser.IsSqlCode("SELECT * FROM data/file.csv"))
    End Sub

    <Fact>
    Public Sub MissingRegistrationFileLeavesTheProductUnregistered()
        Dim dir = Gsql.NewFolder()
        Dim file = Path.Combine(dir, "reg.txt")
        ' The product code is quoted and in lower case, the first name holds a second "=", and the
        ' activation code is empty.
        IO.File.WriteAllText(file, "productcode=""t-1""" & vbLf & "FirstName=A=B" & vbLf & "ActivationCode=" & vbLf)
        Dim cfg As New RegConfiguration("p", "c\", "r", "w", 151, 0, 153, 159, 152, "T-1")
        cfg.RegRegistry.Open(file)
        Assert.True(cfg.IsTrialCode())
        ' Only the first "=" of a line splits key from value, so the value keeps "A=B".
        Assert.Equal("A=B", cfg.RegRegistry(RegFile.Options.FirstName))
        Assert.True(cfg.IsTrialAvaliable())
        Assert.False(cfg.IsCodeOk())
        ' Opening a file that does not exist clears what the earlier file loaded, so the product
        ' code reads back as Nothing.
        cfg.RegRegistry.Open(Path.Combine(dir, "missing.txt"))
        Assert.Null(cfg.RegRegistry.ProductCode)
        Assert.False(cfg.IsCodeOk())
        Assert.False(cfg.IsPaidEdition())
    End Sub

    <Fact>
    Public Sub OAuth2TokenRequestNamesMissingVariables()
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"get_token_url", "http://127.0.0.1:9/token"}, {"clientid", "id"}, {"code", "c1"}}
        Dim message As String = Nothing
        ' The lookup ignores case, but "clientid" is not "client_id". MakeGetTokenRequest returns
        ' False and names in message the variables it needs and lacks.
        Assert.False(CoreOAuth2.MakeGetTokenRequest(values, message))
        Assert.StartsWith("Not specified variables: ", message)
        ' 25 is the length of "Not specified variables: ". The rest is a ", " list, sorted so that
        ' the check does not depend on the order of the names.
        Assert.Equal({"client_secret", "redirect_uri"}, message.Substring(25).Split(", ").OrderBy(Function(x) x))
        ' Values placed after the '?' of a format are escaped.
        values("scope") = "a b&c"
        ' The URL taken from get_token_url is used as is, while the scope value after "?" gets its
        ' space as %20 and its "&" as %26.
        Assert.Equal("http://127.0.0.1:9/token?scope=a%20b%26c", AuthParams.BuildRequest("{get_token_url}?scope={scope}", values, New HashSet(Of String)))
    End Sub

End Class
