' Builds connection strings for many database providers from separate values: server, database,
' file, user, password, provider-specific text and encryption flags. It also probes local files
' for a connection string that actually opens. The public entry points check for a null provider
' and call the private MakeConnectionString. That method branches on the provider's class type and
' then on its provider type. GetCredentials prepares the login part first, a per-database
' Add…Features routine writes the keywords in that driver's order, and the caller's specific text
' is appended last. Some routines take specific by reference and rewrite or clear it before it is
' appended.
Imports System.Text
Imports System.Net
Imports Galtario.Data.DbCore

Namespace Data.DbCore
    ''' <summary>
    ''' database-specific ConnectionStringBuilder
    ''' </summary>
    Friend NotInheritable Class ConnectionStringBuilder
        ''' <summary>
        ''' The private constructor stops the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets a provider-specific default ConnectionString
        ''' </summary>
        Public Shared Function DatabaseConnectionString(provider As DbProvider,
                                                        server As String,
                                                        database As String,
                                                        fileName As String,
                                                        userName As String,
                                                        password As String,
                                                        specific As String,
                                                        encrypt As Boolean,
                                                        trust As Boolean) As String
            ' Guards against a null provider before MakeConnectionString reads its class type.
            ' MakeConnectionString can still return Nothing for an uninitialised or unknown class,
            ' so callers must handle a Nothing result.
            If provider Is Nothing Then Return Nothing
            Return MakeConnectionString(provider, server, database, fileName, userName, password, specific, encrypt, trust)
        End Function

        ''' <summary>
        ''' Gets the Excel or Csv ConnectionString for the provider
        ''' </summary>
        Public Shared Function ExcelConnectionString(provider As DbProvider,
                                                     server As String,
                                                     database As String,
                                                     fileName As String,
                                                     userName As String,
                                                     password As String,
                                                     specific As String,
                                                     encrypt As Boolean,
                                                     trust As Boolean) As String
            ' Same null guard as DatabaseConnectionString. The plain provider string built next
            ' then only gets a prefix that names its driver family.
            If provider Is Nothing Then Return Nothing
            ' Builds exactly the string DatabaseConnectionString would return; a Nothing result is
            ' passed straight on without a prefix.
            Dim connectionString = MakeConnectionString(provider, server, database, fileName, userName, password, specific, encrypt, trust)
            If connectionString Is Nothing Then Return Nothing

            ' A "Provider=" keyword anywhere in the string, in any case, marks it as OLE DB and
            ' earns an "OLEDB;" prefix. "Not IndexOf(...) < 0" reads as "found".
            If Not connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) < 0 Then
                If connectionString.IndexOf("", StringComparison.OrdinalIgnoreCase) < 0 Then
                    Return "OLEDB;" & connectionString & ";Persist Security Info=True"
                Else
                    Return "OLEDB;" & connectionString
                End If
            ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse Not connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) < 0 Then
                ' A Driver= or DSN= keyword marks an ODBC string. For example
                ' "Driver={X};dbq=C:\t\" is returned as "ODBC;Driver={X};dbq=C:\t\".
                Return "ODBC;" & connectionString
            ElseIf connectionString.StartsWith($"{provider.ProviderID};", StringComparison.Ordinal) Then
                ' The ordinal, case-sensitive check needs the exact provider ID followed by ';'.
                ' The Web form "{ProviderID};Data Source=…" and the Text form already start this
                ' way, so they come back unchanged and the ID is not doubled.
                Return connectionString
            Else
                ' Anything else is prefixed with the provider ID and ';'. For example, ID "p" and
                ' "Data Source=x" give "p;Data Source=x".
                Return $"{provider.ProviderID};{connectionString}"
            End If
        End Function

        ''' <summary>
        ''' Builds the string for one provider. Web and Text class providers return early with a
        ''' fixed layout. Every other class gets credentials from GetCredentials, then either the
        ''' DSN layout below or a per-database layout from AddServerSpecificFeatures, and finally
        ''' the specific text. Because specific is appended last, any keyword it holds comes after
        ''' the generated ones.
        ''' </summary>
        Private Shared Function MakeConnectionString(provider As DbProvider,
                                                     server As String,
                                                     database As String,
                                                     fileName As String,
                                                     userName As String,
                                                     password As String,
                                                     specific As String,
                                                     encrypt As Boolean,
                                                     trust As Boolean) As String
            Dim retVal As New StringBuilder()

            ' A provider whose class type is NotInitialized or Unknown gives Nothing. The public callers
            ' pass that straight on.
            If provider Is Nothing OrElse provider.ProviderClassType = DbProviderClassType.NotInitialized OrElse provider.ProviderClassType = DbProviderClassType.Unknown Then Return Nothing

            ' A Web provider only carries the server as Data Source behind its provider ID. User
            ' name, password, database, file and specific are not used.
            If provider.ProviderClassType = DbProviderClassType.Web Then
                Return $"{provider.ProviderID};Data Source={server}"
            End If

            ' A Text provider is written as provider ID, file as Data Source, then specific. The
            ' early return means specific is added here and not again by the common tail below.
            If provider.ProviderClassType = DbProviderClassType.Text Then
                AddParameter(retVal, provider.ProviderID)
                AddParameter(retVal, "Data Source={0}", fileName)

                AddParameter(retVal, specific)
                Return retVal.ToString
            End If

            ' Credentials are computed once for both the DSN and the per-database layouts. The
            ' result begins with ';' or is empty or Nothing, and AddParameter ignores the last
            ' two, so "no credentials" adds nothing.
            Dim credentials As String = GetCredentials(provider, userName, password, specific)

            If provider.ProviderClassType = DbProviderClassType.Dsn Then
                ' A DSN string starts with the provider ID; server, database and credentials
                ' follow in that order.
                AddParameter(retVal, provider.ProviderID)

                ' A non-empty DsnServer means the DSN supplies the server, so no Server= is
                ' written. Otherwise Server= appears only when the provider's server settings
                ' support it and a server was given.
                If Not String.IsNullOrEmpty(provider.DsnServer) Then
                    ' No explicit Server connection option
                ElseIf provider.Server.IsServerSupported Then
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(retVal, "Server={0}", server)
                    End If
                End If

                ' Same rule for the database: a DsnDatabase value suppresses the keyword. Without
                ' one, an explicit database wins over fileName.
                If Not String.IsNullOrEmpty(provider.DsnDatabase) Then
                    ' No explicit Database keyword
                ElseIf Not String.IsNullOrEmpty(database) Then
                    AddParameter(retVal, "Database={0}", database)
                ElseIf Not String.IsNullOrEmpty(fileName) Then
                    ' A file is written as Dbq= for the DBF, Excel and CSV server types and as
                    ' Database= for any other. For example, server type Excel with file
                    ' "C:\b.xlsx" and no database gives "Dbq=C:\b.xlsx".
                    Select Case provider.ServerType
                        Case DbServerType.DBF
                            AddParameter(retVal, "Dbq={0}", fileName)
                        Case DbServerType.Excel
                            AddParameter(retVal, "Dbq={0}", fileName)
                        Case DbServerType.CSV
                            AddParameter(retVal, "Dbq={0}", fileName)
                        Case Else
                            AddParameter(retVal, "Database={0}", fileName)
                    End Select
                End If

                ' DSN credentials follow the server and database terms.
                AddParameter(retVal, credentials)

            Else
                ' AddServerSpecificFeatures receives database, specific and credentials by
                ' reference. Routines that take specific ByRef (DB2, MySQL, DBF, CSV) therefore
                ' change the value appended on the next step.
                AddServerSpecificFeatures(provider, server, database, fileName, userName, password, specific, encrypt, trust, credentials, retVal)

            End If


            ' Appended for every class except Web and Text. For MySqlNet, DB2Net, the DBF
            ' providers and CsvOdbc this is the possibly rewritten value; DB2Net may have cleared
            ' it, in which case nothing is added.
            AddParameter(retVal, specific)

            ' Only SQLiteNet is adjusted after the build; an empty builder is left empty.
            Select Case provider.ProviderType
                Case DbProviderType.SQLiteNet
                    ' SQLiteConnection parses value, make sure it ends in ';'
                    If retVal.Length > 0 AndAlso retVal(retVal.Length - 1) <> ";"c Then retVal.Append(";"c)
            End Select

            Return retVal.ToString()
        End Function


        ''' <summary>
        ''' Adds the parameter to the StringBuilder
        ''' </summary>
        Private Shared Sub AddParameter(sb As StringBuilder, format As String, value As Object)
            ' Formats with the invariant culture, so numbers such as a version render the same
            ' under any locale. A Nothing value formats as an empty string, so "Data Source={0}"
            ' with Nothing still adds "Data Source=" because that text is not blank.
            AddParameter(sb, String.Format(System.Globalization.CultureInfo.InvariantCulture, format, value))
        End Sub

        ''' <summary>
        ''' Adds the parameter to the StringBuilder
        ''' </summary>
        Private Shared Sub AddParameter(sb As StringBuilder, value As String)
            ' Blank values are dropped, which is how Nothing or empty credentials and specific
            ' values add nothing.
            If String.IsNullOrWhiteSpace(value) Then Return
            ' Trim the StringBuilder
            For i = sb.Length - 1 To 0 Step -1
                ' Strips trailing spaces, CR, LF and tabs from the builder, one character at a
                ' time from the end. It stops at the first other character, so the separator test
                ' below sees the real last character.
                Select Case sb(i)
                    Case " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab
                        sb.Remove(i, 1)
                    Case Else
                        Exit For
                End Select
            Next
            ' The value is trimmed on both ends; it cannot be empty here because blank input
            ' returned above.
            value = value.Trim()
            ' At the start, or right after a ';', a leading ';' on the value is dropped. Builder
            ' "A=1;" with value ";B=2" gives "A=1;B=2", and an empty builder with ";B=2" gives
            ' "B=2".
            If sb.Length = 0 OrElse sb(sb.Length - 1) = ";"c Then
                If value(0) = ";"c Then
                    sb.Append(value.Substring(1))
                Else
                    sb.Append(value)
                End If

            Else
                ' Otherwise a ';' is inserted only when the value lacks one. For example, builder
                ' "A=1 " with value " B=2" trims to "A=1" and then gives "A=1;B=2".
                If value(0) <> ";"c Then sb.Append(";"c)
                sb.Append(value)
            End If
        End Sub

        ''' <summary>
        ''' Gets a default connection string or empty string
        ''' </summary>
        Private Shared Function GetCredentials(provider As DbProvider,
                                               userName As String,
                                               password As String,
                                               specific As String) As String
            ' Produces the login part for a provider. The result starts with ';', or is empty, or
            ' is Nothing when the DSN, the driver or an authentication setting in specific decides
            ' the login. The Dsn and Odbc classes use ODBC keyword spellings; the remaining
            ' classes use each provider's own spelling. For several providers an empty user name
            ' selects an integrated or trusted login instead of a user/password pair.
            Dim retVal As String

            Select Case provider.ProviderClassType

                ' DSN and ODBC classes: the inner Select picks ODBC-style keywords by provider
                ' type.
                Case DbProviderClassType.Dsn, DbProviderClassType.Odbc
                    Select Case provider.ProviderType

                        Case DbProviderType.NuoDbOdbc
                            ' NuoDB over ODBC uses a trusted connection without a user name. With
                            ' one, the format puts PWD before UIC: user "app" and password "pw"
                            ' give ";PWD=pw;UIC=app".
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";Trusted_Connection=Yes"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        ";PWD={1};UIC={0}", userName, password)
                            End If

                        ' SQLite over ODBC sends only PWD, and only when a user name was given;
                        ' the user name itself is never written.
                        Case DbProviderType.SQLiteOdbc
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        ";PWD={0}", password)
                            End If


                        ' SQL Server ODBC 13 without an "Authentication" keyword in specific works
                        ' as follows. A user name gives ";Pwd=…;UID=…", and without one a DSN
                        ' leaves the choice to the DSN while a plain driver gets a trusted
                        ' connection.
                        Case DbProviderType.SqlServerOdbc13
                            If String.IsNullOrEmpty(specific) OrElse
                            specific.IndexOf("Authentication", StringComparison.OrdinalIgnoreCase) < 0 Then
                                If Not String.IsNullOrEmpty(userName) Then
                                    '; User ID / password
                                    retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        ";Pwd={1};UID={0}", userName, password)
                                Else
                                    If provider.IsDsn Then
                                        ' Integrated Security mode is determined by DSN
                                        retVal = Nothing
                                    Else
                                        ' ODBC default is Trusted_Connection=Yes if neither UID nor 
                                        ' Trusted_Connection is specified
                                        retVal = ";Trusted_Connection=Yes"
                                    End If
                                End If
                            Else
                                ' With an Authentication keyword present, the result is Nothing
                                ' when "ActiveDirectoryIntegrated" is found past the first
                                ' character of specific, or when no user name is given. Otherwise
                                ' the Pwd/UID pair is written.
                                If specific.IndexOf("ActiveDirectoryIntegrated", StringComparison.OrdinalIgnoreCase) > 0 Then
                                    retVal = Nothing
                                ElseIf String.IsNullOrEmpty(userName) Then
                                    retVal = Nothing
                                Else
                                    '; User ID / password
                                    retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        ";Pwd={1};UID={0}", userName, password)
                                End If
                            End If

                        ' Snowflake over ODBC: a user name gives a pwd/uid pair. A DSN with only a
                        ' password sends just pwd for the DSN's own user; otherwise nothing is
                        ' sent.
                        Case DbProviderType.SnowflakeOdbc
                            ' Snowflake https://docs.snowflake.com/en/user-guide/odbc-parameters.html
                            If Not String.IsNullOrEmpty(userName) Then
                                ' User ID and password
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";pwd={1};uid={0}", userName, password)
                            ElseIf provider.IsDsn AndAlso Not String.IsNullOrEmpty(password) Then
                                ' Password for USER specified in DSN
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";pwd={0}", password)
                            Else
                                retVal = String.Empty
                            End If

                        ' The DBF and CSV ODBC drivers get no credentials.
                        Case DbProviderType.DbfOdbc
                            retVal = ""

                        ' The Excel ODBC driver sends UID=Admin with Pwd only when a password is
                        ' given.
                        Case DbProviderType.ExcelOdbc
                            If String.IsNullOrEmpty(password) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                            ";UID=Admin;Pwd={0}", password)
                            End If

                        Case DbProviderType.CsvOdbc
                            retVal = ""

                        ' DataDirect drivers: a user name gives a Pwd/UID pair. Without one, a DSN
                        ' gets Nothing so the DSN decides, and a plain driver gets
                        ' AuthenticationMethod=4 with ServicePrincipalName=Windows.
                        Case DbProviderType.SqlServerOdbcDataDirect,
                        DbProviderType.OracleOdbcDataDirect,
                        DbProviderType.Db2OdbcDataDirect,
                        DbProviderType.MySqlOdbcDataDirect,
                        DbProviderType.PostgreSqlOdbcDataDirect
                            If Not String.IsNullOrEmpty(userName) Then
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                        ";Pwd={1};UID={0}", userName, password)
                            ElseIf provider.IsDsn Then
                                '; Integrated Security mode is determined by DSN
                                retVal = Nothing
                            Else
                                '; Integrated Security mode
                                retVal = ";AuthenticationMethod=4;ServicePrincipalName=Windows"
                            End If

                        ' Any other ODBC provider: no user name means Trusted_Connection=Yes,
                        ' otherwise ";Pwd=…;UID=…".
                        Case Else
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";Trusted_Connection=Yes"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";Pwd={1};UID={0}", userName, password)
                            End If

                    End Select
                Case Else
                    ' Non-ODBC classes: keyword spelling is chosen per provider type.
                    Select Case provider.ProviderType
                        ' SQL Server Compact only has a database password. An empty password gives
                        ' an empty string; otherwise the .NET form writes ";Password=" and the OLE
                        ' DB form writes ";SSCE:Database Password=".
                        Case DbProviderType.SqlServerCeNet
                            If String.IsNullOrEmpty(password) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";Password={0}", password)
                            End If
                        Case DbProviderType.SqlServerCeOleDb
                            If String.IsNullOrEmpty(password) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                            ";SSCE:Database Password={0}", password)
                            End If

                        ' Oracle .NET without a user name gives ";User ID=/". AddOracleFeatures
                        ' may replace the result for user "/" with no password.
                        Case DbProviderType.OracleNet
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";User ID=/"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";User ID={0};Password={1}", userName, password)
                            End If

                        ' DB2, NuoDB and PostgreSQL .NET fall back to an integrated-security
                        ' keyword without a user name. Each spells the user key differently:
                        ' UserID, User and User Id.
                        Case DbProviderType.DB2Net
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";Integrated Security=SSPI"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";UserID={0};Password={1}", userName, password)
                            End If

                        Case DbProviderType.NuoDbNet
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";Integrated Security=SSPI"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";User={0};Password={1}", userName, password)
                            End If

                        Case DbProviderType.PostgreSqlNet
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ";Integrated Security=true"
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";User Id={0};Password={1}", userName, password)
                            End If

                        ' SQLite .NET writes only a password, when one is given.
                        Case DbProviderType.SQLiteNet
                            If String.IsNullOrEmpty(password) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";Password={0}", password)
                            End If

                        ' Snowflake .NET writes a user and password pair only when a user name
                        ' exists, else nothing.
                        Case DbProviderType.SnowflakeNet
                            ' User User ID + password
                            If String.IsNullOrEmpty(userName) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";user={0};password={1}", userName, password)
                            End If

                        ' DBF through ACE always logs in as Admin, and through Jet as Admin with
                        ' an explicit empty password. Excel through Jet or ACE adds Admin only
                        ' with a password. CSV and Visual FoxPro send nothing.
                        Case DbProviderType.DbfAceOleDb
                            retVal = ";User ID=Admin"

                        Case DbProviderType.DbfJetOleDb
                            retVal = ";User ID=Admin;Password="

                        Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb
                            If String.IsNullOrEmpty(password) Then
                                retVal = ""
                            Else
                                retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";User ID=Admin;Pwd={0}", password)
                            End If

                        Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb
                            retVal = ""

                        Case DbProviderType.VfpOleDb
                            retVal = ""

                        ' Any other native provider without an Authentication keyword in specific:
                        ' no user name means ";Integrated Security=SSPI", and a user name gives
                        ' ";Password=…;User ID=…". With the keyword present, the "Active Directory
                        ' Integrated" check uses spaces, unlike the ODBC branch.
                        Case Else
                            If String.IsNullOrEmpty(specific) OrElse
                            specific.IndexOf("Authentication", StringComparison.OrdinalIgnoreCase) < 0 Then
                                If String.IsNullOrEmpty(userName) Then
                                    retVal = ";Integrated Security=SSPI"
                                Else
                                    retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";Password={1};User ID={0}", userName, password)
                                End If
                            Else
                                If specific.IndexOf("Active Directory Integrated",
                                                    StringComparison.OrdinalIgnoreCase) > 0 Then
                                    retVal = Nothing
                                ElseIf String.IsNullOrEmpty(userName) Then
                                    retVal = Nothing
                                Else
                                    retVal = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                    ";Password={1};User ID={0}", userName, password)
                                End If
                            End If

                    End Select

            End Select

            ' Nothing and empty results add nothing when later passed to AddParameter.
            Return retVal
        End Function

        ''' <summary>
        ''' Dispatches to the per-database routine by provider type. database, specific and
        ''' credentials are ByRef, so a routine that takes specific ByRef changes
        ''' MakeConnectionString's own value before it is appended.
        ''' </summary>
        Private Shared Sub AddServerSpecificFeatures(provider As DbProvider,
                                                     server As String,
                                                     ByRef database As String,
                                                     fileName As String,
                                                     userName As String,
                                                     password As String,
                                                     ByRef specific As String,
                                                     encrypt As Boolean,
                                                     trust As Boolean,
                                                     ByRef credentials As String,
                                                     sb As StringBuilder)
            ' Add server-specific features
            Select Case provider.ProviderType
                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore
                    AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)
                Case DbProviderType.SqlServerMsOleDbSql, DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11
                    AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)
                Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13
                    AddSqlServerFeatures(sb, provider, server, database, fileName, encrypt, trust, credentials)

                Case DbProviderType.SqlServerCeNet
                    AddSqlServerCeFeatures(sb, provider, database, fileName, encrypt, password, credentials)
                Case DbProviderType.SqlServerCeOleDb
                    AddSqlServerCeFeatures(sb, provider, database, fileName, encrypt, password, credentials)

                Case DbProviderType.OracleNet
                    AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)
                Case DbProviderType.OracleOleDb
                    AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)
                Case DbProviderType.OracleOleDbMS
                    AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)
                Case DbProviderType.OracleOdbc
                    AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)
                Case DbProviderType.OracleOdbcMS
                    AddOracleFeatures(sb, provider, server, userName, password, specific, credentials)

                Case DbProviderType.DB2OleDbMS
                    AddDb2Features(sb, provider, server, database, specific, credentials)
                Case DbProviderType.DB2Net
                    AddDb2Features(sb, provider, server, database, specific, credentials)
                Case DbProviderType.DB2OleDb
                    AddDb2Features(sb, provider, server, database, specific, credentials)
                Case DbProviderType.DB2Odbc
                    AddDb2Features(sb, provider, server, database, specific, credentials)

                Case DbProviderType.MySqlOdbc
                    AddMySqlFeatures(sb, provider, server, database, specific, credentials)
                Case DbProviderType.MySqlNet
                    AddMySqlFeatures(sb, provider, server, database, specific, credentials)

                Case DbProviderType.NuoDbOdbc
                    AddNuoDbFeatures(sb, provider, server, database, credentials)
                Case DbProviderType.NuoDbNet
                    AddNuoDbFeatures(sb, provider, server, database, credentials)

                Case DbProviderType.PostgreSqlNet
                    AddPostgreSqlFeatures(sb, provider, server, database, credentials)
                Case DbProviderType.PostgreSqlOdbc
                    AddPostgreSqlFeatures(sb, provider, server, database, credentials)

                Case DbProviderType.SQLiteNet
                    AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)
                Case DbProviderType.SQLiteOdbc
                    AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)
                Case DbProviderType.SQLiteOleDb
                    AddSqliteFeatures(sb, provider, database, fileName, specific, credentials)

                Case DbProviderType.SnowflakeNet
                    AddSnowflakeFeatures(sb, provider, server, database, specific, credentials)
                Case DbProviderType.SnowflakeOdbc
                    AddSnowflakeFeatures(sb, provider, server, database, specific, credentials)

                Case DbProviderType.VfpOleDb, DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                    AddDbfFeatures(sb, provider, fileName, specific)

                Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
                    AddExcelFeatures(sb, provider, fileName, specific)

                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                    AddCsvFeatures(sb, provider, fileName, specific)

                Case DbProviderType.SqlServerOdbcDataDirect,
            DbProviderType.OracleOdbcDataDirect,
            DbProviderType.Db2OdbcDataDirect,
            DbProviderType.MySqlOdbcDataDirect,
            DbProviderType.PostgreSqlOdbcDataDirect
                    AddDataDirectFeatures(sb, provider, server, database, credentials)

                ' NotInitialized and Unknown provider types add nothing here.
                Case DbProviderType.NotInitialized, DbProviderType.Unknown
                Case Else
                    ' Any provider type not listed above throws, with the provider ID in the
                    ' message, instead of producing a partial string.
                    Throw New NotImplementedException(
            $"MakeConnectionString: unknown provider '{provider.ProviderID}' ")
            End Select

        End Sub

        ''' <summary>
        ''' Builds DataDirect ODBC strings. server is split into host, optional port and, for
        ''' Oracle, a service name; then provider ID, host, port, DB, SERVICENAME and credentials
        ''' are written in that order. For example, OracleOdbcDataDirect with server "db1:1521/ORCL"
        ''' gives service "ORCL", host "db1" and port "1521".
        ''' </summary>
        Private Shared Sub AddDataDirectFeatures(sb As StringBuilder,
                                                 provider As DbProvider,
                                                 server As String,
                                                 database As String,
                                                 credentials As String)
            Dim port As String = Nothing
            Dim serviceName As String = Nothing

            ' For Oracle, text after the first '/' becomes the service name; a '/' at index 0 does
            ' not split. Without a '/', a non-empty database is used as the service name.
            If provider.ProviderType = DbProviderType.OracleOdbcDataDirect AndAlso
                   Not String.IsNullOrEmpty(server) AndAlso server.IndexOf("/"c) > 0 Then
                Dim n = server.IndexOf("/"c)
                serviceName = server.Substring(n + 1)
                server = server.Substring(0, n)
            ElseIf provider.ProviderType = DbProviderType.OracleOdbcDataDirect AndAlso
                   Not String.IsNullOrEmpty(database) Then
                serviceName = database
            End If

            ' A ',' or ':' after the first character separates the port, so "srv,1433" gives host
            ' "srv" and port "1433". A null or empty server yields -1 and no split.
            Dim i = If(String.IsNullOrEmpty(server), -1, server.IndexOfAny({","c, ":"c}))
            If i > 0 Then
                port = server.Substring(i + 1)
                server = server.Substring(0, i)
            End If

            AddParameter(sb, provider.ProviderID)

            Select Case provider.ProviderType
                Case DbProviderType.Db2OdbcDataDirect
                    ' DB2 DataDirect takes an address: HostIP resolves the name, and "IpAddress="
                    ' is written empty when nothing resolves.
                    AddParameter(sb, "IpAddress={0}", HostIP(server))
                Case Else
                    ' Other DataDirect drivers take the host name as given; "Host=" is still
                    ' written when server is empty.
                    AddParameter(sb, "Host={0}", server)
            End Select

            If Not String.IsNullOrEmpty(port) Then
                AddParameter(sb, "Port={0}", port)
            End If

            ' For Oracle with only a database, that value appears both as DB and as SERVICENAME.
            If Not String.IsNullOrEmpty(database) Then
                AddParameter(sb, "DB={0}", database)
            End If

            If Not String.IsNullOrEmpty(serviceName) Then
                AddParameter(sb, "SERVICENAME={0}", serviceName)
            End If

            AddParameter(sb, credentials)
        End Sub

        ''' <summary>
        ''' Writes SQL Server keywords. SqlClient types have no provider ID; OLE DB and ODBC types
        ''' lead with it. For example, SqlServerNet with server "srv", database "db", credentials
        ''' ";Password=pw;User ID=app" and encrypt set gives "Data Source=srv;Initial
        ''' Catalog=db;Password=pw;User ID=app;Encrypt=True".
        ''' </summary>
        Private Shared Sub AddSqlServerFeatures(sb As StringBuilder,
                                                provider As DbProvider,
                                                server As String,
                                                database As String,
                                                fileName As String,
                                                encrypt As Boolean,
                                                trust As Boolean,
                                                credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore
                    AddParameter(sb, "Data Source={0}", server)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Initial Catalog={0}", database)
                    End If
                    If Not String.IsNullOrEmpty(fileName) Then
                        ' AttachDbFileName can be specified together with another Catalog (database)
                        AddParameter(sb, "AttachDbFileName={0}", fileName)
                    End If

                    AddParameter(sb, credentials)
                    If encrypt Then
                        AddParameter(sb, "Encrypt=True")
                    End If
                    If trust Then
                        AddParameter(sb, "TrustServerCertificate=True")
                    End If

                Case DbProviderType.SqlServerMsOleDbSql, DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "Data Source={0}", server)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Initial Catalog={0}", database)
                    End If
                    ' OLE DB names the file Initial File Name, where SqlClient and ODBC use
                    ' AttachDbFileName.
                    If Not String.IsNullOrEmpty(fileName) Then
                        AddParameter(sb, "Initial File Name={0}", fileName)
                    End If

                    AddParameter(sb, credentials)
                    If encrypt Then
                        AddParameter(sb, "Encrypt=True")
                    End If
                    If trust Then
                        AddParameter(sb, "TrustServerCertificate=True")
                    End If

                ' ODBC uses Server= and Database= and spells encryption Encrypt=Yes rather than
                ' Encrypt=True.
                Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If
                    If Not String.IsNullOrEmpty(fileName) Then
                        ' AttachDbFileName can be specified together with either Catalog (database)
                        AddParameter(sb, "AttachDbFileName={0}", fileName)
                    End If
                    AddParameter(sb, credentials)

                    If encrypt Then
                        AddParameter(sb, "Encrypt=Yes")
                    End If
                    If trust Then
                        AddParameter(sb, "TrustServerCertificate=True")
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' SQL Server Compact: the file, or the database when no file is given, becomes the Data
        ''' Source. Encryption is requested only when encrypt is set and a password is given.
        ''' </summary>
        Private Shared Sub AddSqlServerCeFeatures(sb As StringBuilder,
                                                  provider As DbProvider,
                                                  database As String,
                                                  fileName As String,
                                                  encrypt As Boolean,
                                                  password As String,
                                                  credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.SqlServerCeNet
                    AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))

                    AddParameter(sb, credentials)

                    If encrypt AndAlso Not String.IsNullOrEmpty(password) Then
                        AddParameter(sb, "Encrypt Database=True")
                    End If

                Case DbProviderType.SqlServerCeOleDb
                    ' The OLE DB form leads with the provider ID and uses the SSCE:-prefixed
                    ' encryption keyword.
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))

                    AddParameter(sb, credentials)

                    If encrypt AndAlso Not String.IsNullOrEmpty(password) Then
                        AddParameter(sb, "SSCE:Encrypt Database=True")
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Writes Oracle keywords per driver. credentials is ByVal here, so the replacements below
        ''' only change what this routine writes. The OLE DB drivers map an empty user to
        ''' OSAuthent=1, and user "/" without a password to "User ID=/".
        ''' </summary>
        Private Shared Sub AddOracleFeatures(sb As StringBuilder,
                                             provider As DbProvider,
                                             server As String,
                                             userName As String,
                                             password As String,
                                             specific As String, credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.OracleNet
                    ' For the .NET driver, user "/" with no password replaces the prepared pair
                    ' with Integrated Security=SSPI.
                    If userName = "/" AndAlso String.IsNullOrEmpty(password) Then
                        credentials = "Integrated Security=SSPI"
                    End If

                    AddParameter(sb, "Data Source={0}", server)
                    AddParameter(sb, credentials)

                ' OLE DB writes credentials before Data Source. It adds PLSQLRSet=True unless
                ' specific already mentions PLSQLRSet, because specific is appended later by
                ' MakeConnectionString.
                Case DbProviderType.OracleOleDb
                    If String.IsNullOrEmpty(userName) Then
                        credentials = "OSAuthent=1"
                    ElseIf userName = "/" AndAlso String.IsNullOrEmpty(password) Then
                        credentials = $"User ID={userName}"
                    End If

                    ' Provider ID must preceed Data Source
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, credentials)
                    AddParameter(sb, "Data Source={0}", server)

                    If String.IsNullOrEmpty(specific) OrElse
                           specific.IndexOf("PLSQLRSet", StringComparison.OrdinalIgnoreCase) < 0 Then
                        AddParameter(sb, "PLSQLRSet=True")
                    End If

                Case DbProviderType.OracleOleDbMS
                    If String.IsNullOrEmpty(userName) Then
                        credentials = "OSAuthent=1"
                    ElseIf userName = "/" And String.IsNullOrEmpty(password) Then
                        credentials = $"User ID={userName}"
                    End If

                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, credentials)

                    AddParameter(sb, "Data Source={0}", server)

                ' OracleOdbc names the server DBQ and OracleOdbcMS names it Server; both pass
                ' credentials as prepared.
                Case DbProviderType.OracleOdbc
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "DBQ={0}", server)
                    AddParameter(sb, credentials)

                Case DbProviderType.OracleOdbcMS
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "Server={0}", server)
                    AddParameter(sb, credentials)

            End Select
        End Sub

        ''' <summary>
        ''' Writes DB2 keywords per driver. specific is ByRef so the DB2Net case can clear it for
        ''' the caller.
        ''' </summary>
        Private Shared Sub AddDb2Features(sb As StringBuilder,
                                          provider As DbProvider,
                                          server As String,
                                          database As String,
                                          ByRef specific As String,
                                          credentials As String)

            Select Case provider.ProviderType
                Case DbProviderType.DB2OleDbMS
                    ' Microsoft OLEDB Provider for DB2
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, credentials)
                    AddParameter(sb, "Data Source={0}", server)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Initial Catalog={0}", database)
                    End If

                    ' Splits "host:port" at the first ':'; a null server yields -1. With no ':',
                    ' the whole server is resolved and port 50000 is used. A leading ':' leaves
                    ' the address empty and takes the rest as the port. Otherwise "db2h:50001"
                    ' gives address HostIP("db2h") and port "50001".
                    Dim i = If(server?.IndexOf(":"c), -1)
                    If i < 0 Then
                        AddParameter(sb, "Network Address={0}", HostIP(server))
                        AddParameter(sb, "Network Port={0}", "50000")
                    ElseIf i = 0 Then
                        AddParameter(sb, "Network Address={0}", CType(Nothing, String))
                        AddParameter(sb, "Network Port={0}", server.Substring(i + 1))
                    Else
                        AddParameter(sb, "Network Address={0}", HostIP(server.Substring(0, i)))
                        AddParameter(sb, "Network Port={0}", server.Substring(i + 1))
                    End If

                    ' The database also serves as the Package Collection.
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Package Collection={0}", database)
                    End If

                Case DbProviderType.DB2Net
                    ' IBM Express Data Provider
                    AddParameter(sb, "Server={0}", server)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If

                    AddParameter(sb, credentials)
                    ' When specific mentions LONGDATACOMPAT, the whole specific value is set to
                    ' Nothing through the ByRef chain, so MakeConnectionString appends nothing
                    ' after this.
                    If Not String.IsNullOrEmpty(specific) AndAlso
                   Not specific.IndexOf("LONGDATACOMPAT", StringComparison.OrdinalIgnoreCase) < 0 Then
                        specific = Nothing
                    End If

                ' IBM OLE DB: ";Password=" in credentials becomes ";Pwd=". The database is the
                ' Data Source, the server is the Location, and Mode=ReadWrite is always added.
                Case DbProviderType.DB2OleDb
                    ' IBM OLEDB Provider for DB2 
                    ' https://www.ibm.com/support/knowledgecenter/en/ssw_ibm_i_73/rzaju/rzajudsndftprp.htm
                    credentials = credentials.Replace(";Password=", ";Pwd=")
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, credentials)
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Data Source={0}", database)
                    End If
                    AddParameter(sb, "Location={0}", server)
                    AddParameter(sb, "Mode=ReadWrite")

                Case DbProviderType.DB2Odbc
                    'https://www.ibm.com/support/knowledgecenter/en/SSEPGG_9.8.0/com.ibm.db2.luw.apdv.cli.doc/doc/r0052133.html
                    AddParameter(sb, provider.ProviderID)
                    ' Uses the same host:port split as the Microsoft OLE DB case, but writes the
                    ' host name as given with no DNS lookup. Protocol=TCPIP rides in the port
                    ' term, so "db2h" alone gives "Hostname=db2h;Port=50000;Protocol=TCPIP".
                    Dim i = If(server?.IndexOf(":"c), -1)
                    If i < 0 Then
                        AddParameter(sb, "Hostname={0}", server)
                        AddParameter(sb, "Port={0};Protocol=TCPIP", "50000")
                    ElseIf i = 0 Then
                        AddParameter(sb, "Hostname={0}", String.Empty)
                        AddParameter(sb, "Port={0};Protocol=TCPIP", server.Substring(i + 1))
                    Else
                        AddParameter(sb, "Hostname={0}", server.Substring(0, i))
                        AddParameter(sb, "Port={0};Protocol=TCPIP", server.Substring(i + 1))
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If
                    AddParameter(sb, credentials)

                    ' LONGDATACOMPAT=1 is added unless specific already sets it with "=".
                    If String.IsNullOrEmpty(specific) OrElse
                           specific.IndexOf("LONGDATACOMPAT=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        AddParameter(sb, "LONGDATACOMPAT=1")
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Writes MySQL keywords. The .NET case also makes sure user variables are enabled, in the
        ''' keyword spelling that matches the provider name.
        ''' </summary>
        Private Shared Sub AddMySqlFeatures(sb As StringBuilder,
                                            provider As DbProvider,
                                            server As String,
                                            database As String,
                                            ByRef specific As String,
                                            credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.MySqlOdbc
                    AddParameter(sb, provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If
                    AddParameter(sb, credentials)

                Case DbProviderType.MySqlNet
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If
                    AddParameter(sb, credentials)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If

                    ' Optional connection string setting: "Allow User Variables=True"
                    Dim uservar = String.Equals(provider.ProviderName, "MySqlConnector", StringComparison.OrdinalIgnoreCase)
                    ' A provider named MySqlConnector prefers "Allow User Variables=" and treats
                    ' "allowuservariables=" as the spelling to replace; any other provider name
                    ' swaps the two.
                    Dim allowUsername = If(uservar, "Allow User Variables=", "allowuservariables=")
                    Dim ignoreUsername = If(uservar, "allowuservariables=", "Allow User Variables=")
                    ' With no specific, the preferred keyword is added with True. A specific that
                    ' already uses the preferred keyword is left alone, whatever its value.
                    If String.IsNullOrEmpty(specific) Then
                        AddParameter(sb, allowUsername & "True")
                    ElseIf specific.IndexOf(allowUsername, StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' A specific using the other spelling is rewritten in place, keeping its
                        ' value, and the ByRef parameter carries the change back. For example, a
                        ' provider not named MySqlConnector turns "Allow User Variables=False"
                        ' into "allowuservariables=False".
                        Dim t = specific.IndexOf(ignoreUsername, StringComparison.OrdinalIgnoreCase)
                        If Not t < 0 Then
                            specific = specific.Remove(t, ignoreUsername.Length)
                            specific = specific.Insert(t, allowUsername)
                        Else
                            AddParameter(sb, allowUsername & "True")
                        End If
                    End If

            End Select
        End Sub


        ''' <summary>
        ''' NuoDB: ODBC leads with the provider ID and writes server, database, then credentials;
        ''' .NET writes server, credentials, then database. An empty server or database is omitted.
        ''' </summary>
        Private Shared Sub AddNuoDbFeatures(sb As StringBuilder,
                                            provider As DbProvider,
                                            server As String,
                                            database As String,
                                            credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.NuoDbOdbc
                    AddParameter(sb, provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If
                    AddParameter(sb, credentials)

                Case DbProviderType.NuoDbNet
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If
                    AddParameter(sb, credentials)

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If

            End Select
        End Sub


        Private Shared Sub AddPostgreSqlFeatures(sb As StringBuilder,
                                                 provider As DbProvider,
                                                 server As String, database As String,
                                                 credentials As String)
            ' PostgreSQL: an empty database defaults to "postgres", a local change because
            ' database is ByVal here, so Database= is always written. ODBC also leads with the
            ' provider ID.
            Select Case provider.ProviderType
                Case DbProviderType.PostgreSqlNet
                    ' "postgres" is the default user database (table of users)
                    If String.IsNullOrEmpty(database) Then database = "postgres"
                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If
                    AddParameter(sb, credentials)

                Case DbProviderType.PostgreSqlOdbc
                    ' "postgres" is the default user database (table of users)
                    If String.IsNullOrEmpty(database) Then database = "postgres"

                    AddParameter(sb, provider.ProviderID)

                    If Not String.IsNullOrEmpty(server) Then
                        AddParameter(sb, "Server={0}", server)
                    End If

                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "Database={0}", database)
                    End If

                    AddParameter(sb, credentials)

            End Select
        End Sub

        ''' <summary>
        ''' SQLite: the file name, or the database when no file is given, is the data source.
        ''' specific is only read here and appended afterwards by MakeConnectionString, so defaults
        ''' are added only for keys it lacks.
        ''' </summary>
        Private Shared Sub AddSqliteFeatures(sb As StringBuilder,
                                             provider As DbProvider,
                                             database As String,
                                             filename As String,
                                             specific As String, credentials As String)
            Select Case provider.ProviderType
                Case DbProviderType.SQLiteNet
                    ' https://www.connectionstrings.com/sqlite/
                    AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(filename), database, filename))
                    AddParameter(sb, credentials)  ' userName and password are not needed/used by SQLite
                    ' With no specific, the three defaults are added together; otherwise each is
                    ' added only if its key text is missing. For example, specific "Version=3"
                    ' adds "FailIfMissing=True" and "Foreign Keys=True".
                    If String.IsNullOrEmpty(specific) Then
                        AddParameter(sb, "Version=3;FailIfMissing=True;Foreign Keys=true")
                    Else
                        If specific.IndexOf("Version", StringComparison.OrdinalIgnoreCase) < 0 Then
                            AddParameter(sb, "Version=3")
                        End If
                        If specific.IndexOf("FailIfMissing", StringComparison.OrdinalIgnoreCase) < 0 Then
                            AddParameter(sb, "FailIfMissing=True")
                        End If
                        If specific.IndexOf("Foreign Keys", StringComparison.OrdinalIgnoreCase) < 0 Then
                            AddParameter(sb, "Foreign Keys=True")
                        End If
                    End If

                ' The ODBC driver uses Database= and turns on FKSupport unless specific mentions
                ' it.
                Case DbProviderType.SQLiteOdbc
                    AddParameter(sb, provider.ProviderID)
                    AddParameter(sb, "Database={0}", If(String.IsNullOrEmpty(filename), database, filename))
                    AddParameter(sb, credentials)  ' userName and password not needed/used by SQLite
                    If String.IsNullOrEmpty(specific) Then
                        AddParameter(sb, "FKSupport=true")
                    Else
                        If specific.IndexOf("FKSupport", StringComparison.OrdinalIgnoreCase) < 0 Then
                            AddParameter(sb, "FKSupport=true")
                        End If
                    End If

                ' OLE DB gets only Data Source and credentials, with no provider ID.
                Case DbProviderType.SQLiteOleDb
                    AddParameter(sb, "Data Source={0}", If(String.IsNullOrEmpty(filename), database, filename))
                    AddParameter(sb, credentials)  ' userName and password not needed/used by SQLite

            End Select

        End Sub

        ''' <summary>
        ''' Snowflake: the .NET form takes the bare account and the ODBC form the full host name, so
        ''' the domain suffix is stripped or added to match. specific is ByVal and only read.
        ''' </summary>
        Private Shared Sub AddSnowflakeFeatures(sb As StringBuilder,
                    provider As DbProvider,
                    server As String, database As String,
                    specific As String, credentials As String)
            Const snowflakeDomain As String = ".snowflakecomputing.com"
            ' https://docs.snowflake.com/en/user-guide/ado-net-connect.html
            Select Case provider.ProviderType
                Case DbProviderType.SnowflakeNet
                    ' 23 characters are removed, the length of snowflakeDomain, so
                    ' "ab123.snowflakecomputing.com" becomes "ab123". An empty server still writes
                    ' "account=".
                    If Not String.IsNullOrEmpty(server) AndAlso server.EndsWith(snowflakeDomain, StringComparison.OrdinalIgnoreCase) Then
                        ' Domain suffix is assumed, account is sufficient
                        server = server.Substring(0, server.Length - 23)
                    End If
                    AddParameter(sb, "account={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "db={0}", database)
                    End If

                    AddParameter(sb, credentials)

                Case DbProviderType.SnowflakeOdbc
                    ' The suffix is appended when missing, so "ab123" becomes
                    ' "ab123.snowflakecomputing.com".
                    If Not String.IsNullOrEmpty(server) AndAlso Not server.EndsWith(snowflakeDomain, StringComparison.OrdinalIgnoreCase) Then
                        ' Domain suffix must be specified after the account name
                        server &= snowflakeDomain
                    End If
                    AddParameter(sb, provider.ProviderID)

                    AddParameter(sb, "server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        AddParameter(sb, "database={0}", database)
                    End If

                    AddParameter(sb, credentials)

                    ' Unless specific sets TIMEZONE, the local IANA zone from DbConnectHelper is
                    ' added; an empty zone adds nothing.
                    If String.IsNullOrEmpty(specific) OrElse specific.IndexOf("TIMEZONE", StringComparison.OrdinalIgnoreCase) < 0 Then
                        Dim ianaTimeZone As String = DbConnectHelper.GetLocalIanaTimeZone()
                        If Not String.IsNullOrEmpty(ianaTimeZone) Then
                            AddParameter(sb, "TIMEZONE={0}", ianaTimeZone)
                        End If
                    End If

            End Select
        End Sub


        ''' <summary>
        ''' DBF family: derives a path, dbq, from fileName, then writes the provider ID and that
        ''' path under each driver's keyword. specific is ByRef: two terms are stripped for every
        ''' DBF provider, DefaultDir is also removed for the ODBC driver, and MakeConnectionString
        ''' appends what remains.
        ''' </summary>
        Private Shared Sub AddDbfFeatures(sb As StringBuilder,
                 provider As DbProvider,
                 fileName As String,
                 ByRef specific As String)

            ' The removals match the exact, case-sensitive text "ENGINEBEHAVIOR=0;" and
            ' "MVCOUNT=0;", including the trailing ';'.
            If Not String.IsNullOrEmpty(specific) Then
                specific = specific.Replace("ENGINEBEHAVIOR=0;", "").Replace("MVCOUNT=0;", "")
            End If


            '# https://www.connectionstrings.com/dbf/
            '# dBase III Files (64-bit)
            '# MICROSOFT.ACE.OLEDB.12.0: Data Source=<dir_dbf>\;Extended Properties=dBASE III;
            '# MICROSOFT.ACE.OLEDB.16.0: Data Source=<dir_dbf>\;Extended Properties=dBASE III;
            '# ODBC                    : Driver={Microsoft Access dBASE Driver (*.dbf, *.ndx, *.mdx)};DriverID=21;Statistics=None;DBQ=<dir_dbf>

            '# dBase 5.0 Files (32-bit)
            '# ODBC                    : Driver={Microsoft dBase Driver (*.dbf)};DriverID=277;FIL=Excel 12.0;DefaultDir=<dir_dbf>;
            '# MICROSOFT.JET.OLEDB.4.0 : Data Source=<dir_dbf>;Extended Properties=dBASE IV;
            '# VFPOLEDB                : Data Source=<dir_dbf>\<file.dbc>;Persist Security Info=False;
            '# Visual FoxPro ODBC      : Driver={Microsoft Visual FoxPro Driver};SourceType=DBF;SourceDB=<dir_dbf>

            Dim dbq As String
            ' Path rules are tested in order; with no file name the fixed name "dBase Files" is
            ' used.
            If String.IsNullOrEmpty(fileName) Then
                dbq = "dBase Files"
            ElseIf fileName.EndsWith(".dbf", StringComparison.OrdinalIgnoreCase) Then
                dbq = IO.Path.GetDirectoryName(fileName) & "\"
            ElseIf fileName.EndsWith(".dbc", StringComparison.OrdinalIgnoreCase) Then
                dbq = fileName
            ElseIf IO.Directory.Exists(fileName) Then
                If fileName.EndsWith("\", StringComparison.Ordinal) Then
                    dbq = fileName
                Else
                    dbq = fileName & "\"
                End If
            ElseIf IO.File.Exists(fileName) Then
                dbq = IO.Path.GetDirectoryName(fileName) & "\"
            Else
                dbq = fileName
            End If
            ' A relative ".\cust.dbf" yields directory "." and so ".\", which is reduced to ".".
            If dbq = ".\" Then dbq = "."

            ' The provider ID comes first for every DBF type.
            AddParameter(sb, provider.ProviderID)

            Select Case provider.ProviderType
                Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb
                    AddParameter(sb, "Data Source={0}", dbq)

                    ' Jet and ACE default to dBASE IV unless specific carries its own Extended
                    ' Properties.
                    If String.IsNullOrEmpty(specific) OrElse
               specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) < 0 Then
                        AddParameter(sb, "Extended Properties=dBASE IV")
                    End If

                Case DbProviderType.VfpOleDb
                    AddParameter(sb, "Data Source={0}", dbq)

                Case DbProviderType.DbfOdbc
                    ' DBF database directory path must end with '\'
                    If String.IsNullOrEmpty(fileName) Then
                        ' With no file name, ODBC gets "datasource=dBase Files" instead of a dbq
                        ' path.
                        AddParameter(sb, "datasource=dBase Files")
                    Else
                        AddParameter(sb, "dbq={0}", dbq)
                    End If

                    ' Remove obsolete parameter 'DefaultDir', if any remains in specific
                    specific = DbConnectionStrings.RemoveTerm(specific, "defaultdir")

            End Select
        End Sub

        ''' <summary>
        ''' Excel: provider ID, then the workbook path as Data Source for OLE DB or as dbq for ODBC.
        ''' specific is ByVal and only checked for keys already present.
        ''' </summary>
        Private Shared Sub AddExcelFeatures(sb As StringBuilder,
                                            provider As DbProvider,
                                            fileName As String,
                                            specific As String)

            AddParameter(sb, provider.ProviderID)

            Select Case provider.ProviderType
                Case DbProviderType.ExcelAceOleDb, DbProviderType.ExcelJetOleDb
                    ' https://www.connectionstrings.com/excel/
                    ' The connection string requires the full path to the Excel file (e.g., "C:\Test.xls")
                    AddParameter(sb, "Data Source={0}", fileName)

                    ' HDR=Yes means that first row contains column names, not data (default value)
                    ' IMEX=1 is Import Mode so that mixed data columns are consistently read
                    If String.IsNullOrEmpty(specific) OrElse
                    specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' ACE gets the Excel 12.0 and Jet the Excel 8.0 default Extended
                        ' Properties. The value is quoted because it contains ';' separators.
                        If provider.ProviderType = DbProviderType.ExcelAceOleDb Then
                            ' Excel 2007 or later xlsx
                            AddParameter(sb, "Extended Properties=""Excel 12.0;HDR=YES;IMEX=1""")
                        Else
                            ' Excel 97/2003 xls
                            AddParameter(sb, "Extended Properties=""Excel 8.0;HDR=YES;IMEX=1""")
                        End If
                    End If

                Case DbProviderType.ExcelOdbc
                    AddParameter(sb, "dbq={0}", fileName)
                    ' ODBC defaults to ReadOnly=0 unless specific mentions ReadOnly.
                    If String.IsNullOrEmpty(specific) OrElse
               specific.IndexOf("ReadOnly", StringComparison.OrdinalIgnoreCase) < 0 Then
                        AddParameter(sb, "ReadOnly=0")
                    End If
            End Select
        End Sub


        ''' <summary>
        ''' CSV: the folder holding the file, from GetDbq, is the data source. ACE and Jet default
        ''' to delimited-text Extended Properties. The ODBC driver uses dbq and removes DefaultDir
        ''' from the ByRef specific.
        ''' </summary>
        Private Shared Sub AddCsvFeatures(sb As StringBuilder,
                                          provider As DbProvider,
                                          fileName As String,
                                          ByRef specific As String)

            ' CSV file path name ends with '\'
            ' Driver=Microsoft Access Text Driver (*.txt, *.csv);dbq=c:\temp\
            Dim dbq = GetDbq(fileName)

            AddParameter(sb, provider.ProviderID)
            Select Case provider.ProviderType
                Case DbProviderType.CsvAceOleDb, DbProviderType.CsvJetOleDb
                    ' https://www.connectionstrings.com/text-file-odbc-jdbc/
                    AddParameter(sb, "Data Source={0}", dbq)

                    ' HDR=Yes means that first row contains column names, not data (default value)
                    ' FMT=Delimited specifies the text file of CSV format
                    If String.IsNullOrEmpty(specific) OrElse
               specific.IndexOf("Extended Properties", StringComparison.OrdinalIgnoreCase) < 0 Then
                        AddParameter(sb, "Extended Properties=""text;HDR=Yes;FMT=Delimited""")
                    End If

                ' For ODBC, DefaultDir is removed from specific before MakeConnectionString
                ' appends it.
                Case DbProviderType.CsvOdbc
                    AddParameter(sb, "dbq={0}", dbq)
                    ' Remove obsolete parameter 'DefaultDir', if any remains in specific
                    specific = DbConnectionStrings.RemoveTerm(specific, "defaultdir")
            End Select
        End Sub

        ''' <summary>
        ''' Turns a file path into its directory with a trailing backslash; an existing directory
        ''' only gets the backslash. Empty input, "." or a backslash-terminated path is returned
        ''' unchanged. For example, "C:\t\a.csv" that is not a directory becomes "C:\t\". Any
        ''' exception from the path calls is swallowed, leaving dbq at its last assigned value.
        ''' </summary>
        Private Shared Function GetDbq(fileName As String) As String
            Dim dbq = fileName
            If Not String.IsNullOrEmpty(dbq) AndAlso
           Not dbq.EndsWith("\", StringComparison.Ordinal) AndAlso dbq <> "." Then
                Try
                    If IO.Directory.Exists(dbq) Then
                        dbq = dbq & "\"
                    Else
                        ' GetFullPath resolves a relative name against the current directory
                        ' first, so "a.csv" maps to the current directory plus a backslash.
                        dbq = IO.Path.GetDirectoryName(IO.Path.GetFullPath(dbq))
                        If Not dbq.EndsWith("\") Then dbq = dbq & "\"
                    End If
                Catch ex As Exception
                End Try
            End If
            Return dbq
        End Function

        ''' <summary>
        ''' Resolves a host name through DNS. It returns the first address whose text contains '.',
        ''' then the first address of any family, and Nothing for null input, an empty result, or an
        ''' ArgumentException or SocketException; other exceptions reach the caller.
        ''' </summary>
        Private Shared Function HostIP(hostNameOrAddress As String) As String
            ' Returns the first IPv4 address or hostname
            If hostNameOrAddress Is Nothing Then
                Return Nothing
            End If
            Try
                ' Will result in SocketException if name or address is not valid
                Dim ipaddresses = Dns.GetHostAddresses(hostNameOrAddress)
                ' Dotted text identifies an IPv4 address, since IPv6 text is written with ':'
                ' instead.
                For n = 0 To ipaddresses.Length - 1
                    If ipaddresses(n).ToString().Contains("."c) Then Return ipaddresses(n).ToString()
                Next
                If ipaddresses.Length = 0 Then
                    Return Nothing
                Else
                    Return ipaddresses(0).ToString()
                End If
            Catch ex As ArgumentException
                ' hostNameOrAddress is invalid
            Catch ex As Sockets.SocketException
                ' hostNameOrAddress is not a valid name
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Gets a provider-specific default ConnectionString.
        ''' </summary>
        ''' <remarks>Web providers
        ''' </remarks>
        Friend Shared Function WebConnectionString(provider As DbProvider,
                                                   serviceUrl As String, type As String, version As Integer?,
                                                   accept As String, userAgent As String) As String
            ' Web providers use a separate MakeConnectionString overload built from a service URL
            ' and HTTP settings rather than database fields; that overload performs the null
            ' check.
            Return MakeConnectionString(provider, serviceUrl, type, version, accept, userAgent)
        End Function

        Private Shared Function MakeConnectionString(provider As DbProvider,
                                                     serviceUrl As String,
                                                     type As String,
                                                     version As Integer?,
                                                     accept As String, userAgent As String) As String
            Dim retVal As New StringBuilder()
            If provider Is Nothing Then Return Nothing

            ' Provider ID: gsqlweb / gsqlodata[version]
            AddParameter(retVal, provider.ProviderName)

            ' The service URL becomes Data Source, and Type and Version are written only when
            ' given. AddParameter formats Version with the invariant culture.
            AddParameter(retVal, "Data Source={0}", serviceUrl)
            If Not String.IsNullOrEmpty(type) Then ' gsqlodata
                AddParameter(retVal, "Type={0}", type)
            End If
            If version IsNot Nothing Then ' gsqlodata
                AddParameter(retVal, "Version={0}", version.Value)
            End If

            ' e.g. Accept=application/xml; Accept=application/json;odata.metadata=minimal;odata.streaming=true
            If Not String.IsNullOrEmpty(accept) Then
                ' Values containing ';' are wrapped in double quotes so that separator is not read
                ' as the end of the term. For example, "application/json;odata.metadata=minimal"
                ' is written as Accept="application/json;odata.metadata=minimal".
                AddParameter(retVal, "Accept={0}",
                     If(accept.IndexOf(";"c) >= 0, """" & accept & """", accept))
            End If

            ' e.g. UserAgent=CustomUserAgent/1.0
            If Not String.IsNullOrEmpty(userAgent) Then
                AddParameter(retVal, "UserAgent={0}",
                     If(userAgent.IndexOf(";"c) >= 0, """" & userAgent & """", userAgent))
            End If

            Return retVal.ToString
        End Function

        ''' <summary>
        ''' Picks a connection string for a local file by its extension. .sdf and .db files get
        ''' fixed strings without testing. Excel, DBF and CSV/TXT build candidate lists ordered by
        ''' process bitness and try each by opening a connection. With no extension, an unlisted
        ''' extension, or no candidate that opens, the file name itself is returned.
        ''' </summary>
        Friend Shared Function GetLocalFileConnectionString(fileName As String) As String
            ' Checks drivers for possible (existing) providers and returns the first that works
            Dim type As String = IO.Path.GetExtension(fileName)
            If String.IsNullOrEmpty(type) Then Return fileName
            ' Upper-casing makes the extension match case-insensitive, so ".xlsx" matches ".XLSX".
            type = type.ToUpperInvariant

            Select Case type
                Case ".SDF"
                    Return "System.Data.SqlServerCe.4.0;Data Source=" & fileName
                Case ".DB"
                    Return "System.Data.SQLite;Data Source=" & fileName & ";Version=3;Foreign Keys=true;"
            End Select

            Dim connectionString As String = Nothing
            ' GetFullPath resolves relative names against the current directory. Excel candidates
            ' point at the file; DBF and CSV candidates point at its directory.
            Dim fullPath = IO.Path.GetFullPath(fileName)
            Dim directoryPath = IO.Path.GetDirectoryName(fullPath)

            Select Case type
                Case ".XLS", ".XLSX", ".XLSM", ".XLSB"
                    ' 64-bit processes try ACE 12, then ACE 16, then the Excel ODBC driver.
                    If Environment.Is64BitProcess Then
                        connectionString =
                        GetLocalFileConnectionString(New String() _
                                {"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fullPath &
                                 ";Extended Properties=Excel 12.0",
                                 "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fullPath &
                                 ";Extended Properties=Excel 12.0",
                                 "Driver=Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb);dbq=" & fullPath})
                    Else
                        ' A 32-bit .xls tries Jet 4.0 and the older ODBC driver first and returns
                        ' on success. If neither opens, it falls through to the same ACE/ODBC list
                        ' used for other Excel types.
                        If type = ".XLS" Then
                            ' Excel 97/2003 xls
                            connectionString = GetLocalFileConnectionString(New String() _
                            {"Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fullPath & ";Extended Properties=Excel 8.0",
                             "Driver=Microsoft Excel Driver (*.xls);dbq=" & fullPath})
                            If Not String.IsNullOrEmpty(connectionString) Then Return connectionString
                        End If

                        connectionString =
                        GetLocalFileConnectionString(New String() _
                                {"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fullPath &
                                 ";Extended Properties=Excel 12.0",
                                 "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & fullPath &
                                 ";Extended Properties=Excel 12.0",
                                 "Driver=Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb);dbq=" & fullPath})
                    End If

                Case ".DBF"
                    ' https://www.connectionstrings.com/dbf/

                    ' 32-bit process priority for connection: dBase, Jet 4, VFP OLE DB
                    ' 64-bit process priority for connection: ODBC driver, ACE 12, ACE 16
                    ' https://www.microsoft.com/en-us/download/confirmation.aspx?id=13255

                    ' dBase III Files (64-bit)
                    ' MICROSOFT.ACE.OLEDB.12.0: Data Source=<dir_dbf>\;Extended Properties=dBASE III;
                    ' MICROSOFT.ACE.OLEDB.16.0: Data Source=<dir_dbf>\;Extended Properties=dBASE III;
                    ' ODBC                    : Driver={Microsoft Access dBASE Driver (*.dbf, *.ndx, *.mdx)};DriverID=21;Statistics=None;DBQ=<dir_dbf>

                    ' dBase 5.0 Files (32-bit)
                    ' ODBC                    : Driver={Microsoft dBase Driver (*.dbf)};DriverID=277;FIL=Excel 12.0;DefaultDir=<dir_dbf>;
                    ' MICROSOFT.JET.OLEDB.4.0 : Data Source=<dir_dbf>;Extended Properties=dBASE IV;
                    ' VFPOLEDB                : Data Source=<dir_dbf>\<file.dbc>;Persist Security Info=False;
                    ' Visual FoxPro ODBC      : Driver={Microsoft Visual FoxPro Driver};SourceType=DBF;SourceDB=<dir_dbf>

                    If Environment.Is64BitProcess Then
                        ' 64-bit DBF order: the ODBC dBASE driver, then ACE 12 and ACE 16, all
                        ' pointed at the directory with a trailing backslash.
                        connectionString =
                        GetLocalFileConnectionString(New String() _
                        {"Driver=Microsoft Access dBASE Driver (*.dbf, *.ndx, *.mdx);dbq=" & directoryPath & "\",
                         "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & directoryPath & "\;Extended Properties=dBASE IV",
                         "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & directoryPath & "\;Extended Properties=dBASE IV"})
                    Else
                        ' 32-bit DBF order: the dBase ODBC driver, then Jet 4.0, then VFPOLEDB.
                        connectionString =
                        GetLocalFileConnectionString(New String() _
                        {"Driver=Microsoft dBase Driver (*.dbf);dbq=" & directoryPath & "\",
                         "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & directoryPath & "\;Extended Properties=dBASE IV",
                         "Provider=VFPOLEDB;Data Source=" & directoryPath & "\"})
                    End If

                Case ".CSV", ".TXT"
                    If Environment.Is64BitProcess Then
                        ' OLE DB candidates use the directory without a trailing backslash and a
                        ' quoted Extended Properties; the ODBC candidate uses dbq with one. The
                        ' 32-bit list adds Jet 4.0 and uses the older text driver name.
                        connectionString =
                        GetLocalFileConnectionString(New String() _
                        {"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & directoryPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                         "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & directoryPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                         "Driver=Microsoft Access Text Driver (*.txt, *.csv);dbq=" & directoryPath & "\"})
                    Else
                        connectionString =
                        GetLocalFileConnectionString(New String() _
                        {"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & directoryPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                         "Provider=Microsoft.ACE.OLEDB.16.0;Data Source=" & directoryPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                         "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & directoryPath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited""",
                         "Driver={Microsoft Text Driver (*.txt; *.csv)};dbq=" & directoryPath & "\"})
                    End If

            End Select

            ' Falls back to the plain file name when no extension matched or no candidate opened.
            If String.IsNullOrEmpty(connectionString) Then
                Return fileName
            Else
                Return connectionString
            End If
        End Function

        ''' <summary>
        ''' Opens the connection using connectionStrings until one is successful.
        ''' </summary>
        Private Shared Function GetLocalFileConnectionString(connectionStrings As IList(Of String)) As String
            '    ACE: Get the latest Microsoft Office Data Connectivity Components from
            '         https://www.connectionstrings.com/microsoft-data-access-components-common-download-location/
            '         https://www.microsoft.com/en-us/download/confirmation.aspx?id=54920
            ' Driver=Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb);dbq={0}
            ' Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Extended Properties="Excel 8.0"
            ' Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=Excel 12.0
            ' Provider=Microsoft.ACE.OLEDB.16.0;Data Source={0};Extended Properties=Excel 12.0

            Dim connection As System.Data.Common.DbConnection = Nothing
            ' Both factories are fetched before the loop and outside the Try, so an invariant name
            ' that is not registered throws to the caller.
            Dim jetFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
            Dim odbcFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.Odbc")

            Try
                ' Candidates are tried in list order, so the order of the list is the order of
                ' preference; empty entries are skipped.
                For Each connectionString In connectionStrings
                    Try
                        If String.IsNullOrEmpty(connectionString) Then
                            Continue For
                        ElseIf connectionString.StartsWith("Provider", StringComparison.OrdinalIgnoreCase) Then
                            connection = jetFactory.CreateConnection
                        Else
                            connection = odbcFactory.CreateConnection
                        End If

                        ' Any failure in setting or opening the connection is caught for that
                        ' candidate, and the loop moves on to the next.
                        connection.ConnectionString = connectionString
                        connection.Open()
                        connection.Close()
                        ' Clearing the variable after a clean close means the Finally only
                        ' disposes a connection left over from a candidate that failed.
                        connection = Nothing
                        Return connectionString
                    Catch ex As Exception
                        ' ignore
                    End Try
                Next
            Finally
                connection?.Dispose()
            End Try

            ' Returns Nothing when every candidate failed or the list held none.
            Return Nothing
        End Function

    End Class

End Namespace
