' Holds the parts of a database connection (provider, server, database or file, credentials,
' encryption, provider-specific options and web-service fields) as bindable properties, and
' converts between those parts and full connection strings. SetConnectionString picks a provider
' and clears every part, then either keeps the raw string or parses it back into parts through
' ParseDbConnectionString. ExcelConnectionString and DatabaseConnectionString rebuild strings from
' the parts through ConnectionStringBuilder and cache them. The setters of the parts report
' through NotifyPropertyChanged, which drops the cached strings and keys when a part changes
' outside SetConnectionString and, while ConnectionStringChanging is set, queues notifications in
' DelayedEvents to raise them together at the end.
Imports System.ComponentModel
Imports System.Text

Namespace Data.DbCore

''' <summary>
''' Raises PropertyChanged for each changed part, and also for both connection strings, because
''' either string can depend on any part.
''' </summary>
Friend Class DbObjectConnection
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Has four cases. With no subscribers it only clears the caches, and only outside
    ''' SetConnectionString. With subscribers during SetConnectionString it queues the name. An
    ''' ExcelConnectionString notice flushes the queue. Any other notice clears the caches and
    ''' raises the name plus both connection strings.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(propertyName As String)
        ' While ConnectionStringChanging is set nothing happens here, so strings that
        ' SetConnectionString stores in the cache fields survive the setter calls around them. The
        ' two connection string names never clear the caches, because they are announced after the
        ' caches have been filled.
        If PropertyChangedEvent Is Nothing Then
            If Not ConnectionStringChanging AndAlso Not String.Equals(propertyName, NameOf(ExcelConnectionString), StringComparison.Ordinal) AndAlso Not String.Equals(propertyName, NameOf(DatabaseConnectionString), StringComparison.Ordinal) Then
                ResetConnectionString()
            End If
        ElseIf ConnectionStringChanging Then
            ' Names may repeat here; the flush below removes the duplicates.
            DelayedEvents.Add(propertyName)
        ElseIf String.Equals(propertyName, NameOf(ExcelConnectionString), StringComparison.Ordinal) Then
            ' The HashSet raises each queued name once, in the order it was first queued. For
            ' example, if Server, Database and Server are queued, Server and then Database are
            ' raised.
            Dim hash As New HashSet(Of String)
            For Each name As String In DelayedEvents
                If hash.Contains(name) Then
                    Continue For
                End If
                hash.Add(name)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Next
            ' Cleared before the connection string events are raised, so a handler that triggers
            ' another flush does not replay these names.
            DelayedEvents.Clear()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ExcelConnectionString)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DatabaseConnectionString)))
        Else
            ' SetConnectionString sends DatabaseConnectionString as its second notice, and that
            ' notice lands here. Skipping the reset keeps the caches that were just rebuilt or
            ' stored.
            If Not String.Equals(propertyName, NameOf(DatabaseConnectionString), StringComparison.Ordinal) Then
                ResetConnectionString()
            End If
            ' For a DatabaseConnectionString notice this raises that name twice, once here and
            ' once two lines below.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ExcelConnectionString)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DatabaseConnectionString)))
        End If
    End Sub

    ''' <summary>
    ''' Starts with the not-initialized provider and no current directory.
    ''' </summary>
    Friend Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' The provider is set to a placeholder so that getters reading _Provider.Server work before
    ''' any connection string is applied.
    ''' </summary>
    Friend Sub New(currentDirectory As String)
        Me._Provider = DbProviders.NotInitializedProvider
        Me._CurrentDirectory = currentDirectory
    End Sub

    ''' <summary>
    ''' Parses the given string at once. _CurrentDirectory stays Nothing, so GetFullFileName returns
    ''' relative file names unchanged.
    ''' </summary>
    Friend Sub New(providerName As String, connectionString As String)
        SetConnectionString(providerName, connectionString)
    End Sub

    ''' <summary>
    ''' Clears every lazily built value: both connection strings and the three cache keys. Their
    ''' getters rebuild each one on its next read.
    ''' </summary>
    Private Sub ResetConnectionString()
        Me._ExcelConnectionString = Nothing
        Me._DatabaseConnectionString = Nothing
        Me._ServerKey = Nothing
        Me._DatabaseKey = Nothing
        Me._ServerDatabaseKey = Nothing
    End Sub

    ''' <summary>
    ''' Works through the setters, so each change produces a notification; SetConnectionString runs
    ''' it with ConnectionStringChanging set, so those notifications are queued. Authentication
    ''' returns to WindowsAuthentication, the enum's first value.
    ''' </summary>
    Private Sub ResetConnectionProperties()
        Server = Nothing
        Database = Nothing
        FileName = Nothing
        UserName = Nothing
        Authentication = AuthenticationType.WindowsAuthentication
        Password = Nothing
        Encrypt = Nothing
        Trust = Nothing
        CodePage = Nothing
        Specific = Nothing
        ServiceUrl = Nothing
        Type = Nothing
        Version = Nothing
        Accept = Nothing
        UserAgent = Nothing
    End Sub

    Private _ExcelConnectionString As String
    ''' <summary>
    ''' The main connection string, built from the parts with the current Provider and cached until
    ''' a part changes. Writing it re-parses the whole connection.
    ''' </summary>
    Public Property ExcelConnectionString As String
        Get
            If Not String.IsNullOrEmpty(Me._ExcelConnectionString) Then
                Return Me._ExcelConnectionString
            End If

            ' Web providers get a string built only from the web-service fields; server, database
            ' and credentials are not used.
            If Me._Provider.ProviderType = DbProviderType.GaltarioWeb Then
                Me._ExcelConnectionString = ConnectionStringBuilder.WebConnectionString(Me._Provider, Me.ServiceUrl, Me.Type, Me.Version, Me.Accept, Me.UserAgent)
                Return Me._ExcelConnectionString
            End If

            Dim actualFileName As String = FileName
            Select Case Me._Provider.ServerType
                Case DbServerType.CSV, DbServerType.DBF, DbServerType.FoxPro
                    ' For CSV, DBF and FoxPro, a bare name such as a.csv is passed as is. A name
                    ' containing \ or : goes through FullFileName instead, so it is completed
                    ' against CurrentDirectory when it has no directory part.
                    If String.IsNullOrEmpty(FileName) OrElse FileName?.IndexOfAny({"\"c, ":"c}) < 0 Then
                        actualFileName = FileName
                    Else
                        actualFileName = FullFileName
                    End If
            End Select

            Me._ExcelConnectionString = ConnectionStringBuilder.ExcelConnectionString(Me._Provider, Server, Database, actualFileName, UserName, Password, Specific, Encrypt, Trust)
            Return Me._ExcelConnectionString
        End Get
        Set(value As String)
            ' An empty value does not clear the connection; it re-applies the current provider
            ' with its default connection string. Any other value is given to
            ' DbProviders.GetProvider with no provider name, so the provider is chosen from the
            ' string.
            If String.IsNullOrEmpty(value) Then
                SetConnectionString(Provider.ProviderName, Provider.DefaultConnectionString)
            Else
                SetConnectionString(Nothing, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built fresh on every read with Provider and not cached; ToString returns this value.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return MakeConnectionString(Provider)
        End Get
    End Property

    Private _DatabaseConnectionString As String
    ''' <summary>
    ''' Built for DatabaseProvider, which can differ from Provider when the SQL OLE DB or NuoDB ODBC
    ''' substitution applies, and cached like ExcelConnectionString.
    ''' </summary>
    Public ReadOnly Property DatabaseConnectionString As String
        Get
            If Not String.IsNullOrEmpty(Me._DatabaseConnectionString) Then
                Return Me._DatabaseConnectionString
            End If

            Me._DatabaseConnectionString = MakeConnectionString(DatabaseProvider)
            Return Me._DatabaseConnectionString
        End Get
    End Property

    Public Property UnifiedDatabaseConnectionString As String
        Get
            Return ExcelConnectionString
        End Get
        Set(value As String)
            ' Turns a prefix into a provider name for GetProvider. For example,
            ' OLEDB;Provider=SQLOLEDB;Data Source=x becomes provider System.Data.OleDb and the
            ' string Provider=SQLOLEDB;Data Source=x. Strings that start with Provider=, Driver=
            ' or Dsn= keep their full text.
            Dim providerName As String = Nothing
            If String.IsNullOrEmpty(value) Then
                'We will not allow to delete the connection string.
            ElseIf value.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.OleDb"
                value = value.Substring(6)
            ElseIf value.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.Odbc"
                value = value.Substring(5)
            ElseIf value.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.OleDb"
            ElseIf value.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.Odbc"
            ElseIf value.StartsWith("Dsn=", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.Odbc"
            ElseIf True Then
                ' Any other value is read as "providerName;rest". For example, MyProv;Server=a
                ' gives MyProv and Server=a. With no semicolon, or one at position 0, the provider
                ' name stays Nothing and the whole value is passed on.
                Dim idx As Integer = value.IndexOf(";")
                If idx > 0 Then
                    providerName = value.Substring(0, idx)
                    value = value.Substring(idx + 1)
                End If
            End If
            SetConnectionString(providerName, value)
        End Set
    End Property

    Private Function MakeConnectionString(provider As DbProvider) As String
        ' Web providers have no database form, so the web string from ExcelConnectionString is
        ' used.
        If provider.ProviderType = DbProviderType.GaltarioWeb Then
            Return ExcelConnectionString
        End If

        ' For NuoDB ODBC through a DSN, server and database always come from the DSN. A blank user
        ' name or password falls back to the DSN's.
        If Me._Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso Me._Provider.ProviderClassType = DbProviderClassType.Dsn Then
            Dim dsnServer As String = Me._Provider.DsnServer
            Dim dsnDatabase As String = Me._Provider.DsnDatabase
            Dim userNameValue As String = If(String.IsNullOrEmpty(UserName), Me._Provider.DsnUserName, UserName)
            Dim passwordValue As String = If(String.IsNullOrEmpty(Password), Me._Provider.DsnPassword, Password)
            Return ConnectionStringBuilder.DatabaseConnectionString(provider, dsnServer, dsnDatabase, FullFileName, userNameValue, passwordValue, Specific, Encrypt, Trust)
        End If

        ' Specific reaches the builder only when building for the connection's own provider. A
        ' substituted DatabaseProvider gets no specific options, because they were read for the
        ' original provider's keywords. The NuoDB DSN branch above is the one case that still
        ' passes them.
        If provider Is Me._Provider Then
            Return ConnectionStringBuilder.DatabaseConnectionString(provider, Server, Database, FullFileName, UserName, Password, Specific, Encrypt, Trust)
        End If
        Return ConnectionStringBuilder.DatabaseConnectionString(provider, Server, Database, FullFileName, UserName, Password, Nothing, Encrypt, Trust)
    End Function

    ''' <summary>
    ''' The single entry point for loading a string. The order matters: the caches are cleared, the
    ''' flag is raised so setter notifications are queued, all parts are cleared, the provider is
    ''' resolved, then the string is either stored raw or parsed. At the end the flag is dropped and
    ''' the queue is flushed.
    ''' </summary>
    Friend Sub SetConnectionString(providerName As String, connectionString As String)
        ResetConnectionString()
        ' Must be set before ResetConnectionProperties so that its many setter notifications are
        ' queued rather than raised one by one.
        ConnectionStringChanging = True
        ResetConnectionProperties()
        Try
            ' The Provider setter also clears Specific, so every branch below that sets Specific
            ' has to run after this line.
            Provider = DbProviders.GetProvider(providerName, connectionString)

            ' Nothing to parse when the string is empty or is just the provider name. The parts
            ' keep their reset values, except that a provider offering passwords but no integrated
            ' security switches to SqlPassword.
            If String.IsNullOrEmpty(connectionString) OrElse String.Equals(Provider.ProviderName, connectionString, StringComparison.Ordinal) Then
                If Not Me._Provider.Server.IsIntegratedSecuritySupported AndAlso Me._Provider.Server.IsPasswordSupported Then
                    Authentication = AuthenticationType.SqlPassword
                End If
            ElseIf Me._Provider.ServerType = DbServerType.Unknown Then
                ' For an unknown server type the string cannot be split into parts, so it is kept
                ' verbatim in both caches. Both connection string getters then return it unchanged
                ' while the parts stay empty.
                Me._ExcelConnectionString = connectionString
                Me._DatabaseConnectionString = connectionString
            ElseIf Me._Provider.ProviderType = DbProviderType.GaltarioWeb Then
                ' Web connections take their authentication from the provider default, and their
                ' fields from the Data Source, Type, Version, Accept and UserAgent terms. The raw
                ' string is cached as given, not rebuilt.
                If Me._Provider.Server.IsIntegratedSecurityByDefault Then
                    Authentication = AuthenticationType.WindowsAuthentication
                Else
                    Authentication = AuthenticationType.SqlPassword
                End If
                Me.ServiceUrl = DbConnectionStrings.GetStringValue(connectionString, "Data Source=")
                Me.Type = DbConnectionStrings.GetStringValue(connectionString, "Type=")
                Me.Version = DbConnectionStrings.GetNullableInteger(connectionString, "Version=")
                Me.Accept = DbConnectionStrings.GetStringValue(connectionString, "Accept=")
                Me.UserAgent = DbConnectionStrings.GetStringValue(connectionString, "UserAgent=")

                Me._ExcelConnectionString = connectionString
                Me._DatabaseConnectionString = connectionString
            ElseIf Me._Provider.ProviderType = DbProviderType.GaltarioText Then
                ' For the text provider, the Server term holds the file name. Only FirstRow and
                ' DateFormat survive into Specific, in that order and joined with ";", for example
                ' FirstRow=v1;DateFormat=v2.
                Me.FileName = DbConnectionStrings.Server(connectionString)
                Me.CodePage = DbConnectionStrings.CodePage(connectionString)
                Dim sb As New StringBuilder
                For Each name As String In {"FirstRow=", "DateFormat="}
                    Dim value As String = DbConnectionStrings.GetStringValue(connectionString, name)
                    If Not String.IsNullOrEmpty(value) Then
                        If sb.Length > 0 Then
                            sb.Append(";"c)
                        End If
                        sb.Append(name)
                        sb.Append(value)
                    End If
                Next
                Me.Specific = sb.ToString()

                Me._ExcelConnectionString = connectionString
                Me._DatabaseConnectionString = connectionString
            Else
                ' Every other server type is taken apart keyword by keyword.
                ParseDbConnectionString(Provider, connectionString)
            End If
        Finally
            ' In Finally, so the flag is always cleared. If a step throws, the two notifications
            ' below are skipped and the queued names stay in DelayedEvents until the next
            ' ExcelConnectionString notice flushes them.
            ConnectionStringChanging = False
        End Try
        ' This call takes the flush branch of NotifyPropertyChanged; the DatabaseConnectionString
        ' call after it raises that name again.
        NotifyPropertyChanged(NameOf(ExcelConnectionString))
        NotifyPropertyChanged(NameOf(DatabaseConnectionString))
    End Sub

    ''' <summary>
    ''' Fills the parts from a provider connection string. It prefers the provider's own
    ''' DbConnectionStringBuilder, so keyword aliases and quoting follow that provider. If the
    ''' factory is missing or the builder rejects the text, it falls back to the DbConnectionStrings
    ''' helpers. Afterwards it fills gaps, settles authentication, appends the port and moves values
    ''' into FileName for file-based providers.
    ''' </summary>
    Friend Sub ParseDbConnectionString(provider As DbProvider, connectionString As String)
        Dim providerName = provider.ProviderName
        Dim cb As System.Data.Common.DbConnectionStringBuilder = Nothing
        'Default values
        Dim defaultvalues As New Dictionary(Of String, Object)
        Try
            ' A missing factory is recorded as ProviderNotInstalled in DbLastExecuteStatus, and
            ' parsing continues by the fallback route.
            Dim factory = DynamicAssemblyLoader.GetFactory(provider.ProviderName, DbLastExecuteStatus.LastMessage)
            If factory Is Nothing Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.ProviderNotInstalled
            Else
                cb = factory.CreateConnectionStringBuilder()
            End If

            'Take set values
            If cb IsNot Nothing Then
                'Take default values
                Select Case provider.ProviderClassType
                    ' For ODBC and OLE DB the provider's default string is loaded first, so its
                    ' keywords count as defaults. Other builders contribute whatever keys a fresh
                    ' builder exposes.
                    Case DbProviderClassType.Odbc, DbProviderClassType.OleDb
                        cb.ConnectionString = provider.DefaultConnectionString
                    Case Else
                        'Nothing
                End Select
                For Each key As String In cb.Keys
                    defaultvalues(key) = cb(key)
                Next

                ' The same prefixes handled by UnifiedDatabaseConnectionString, plus
                ' "providerName;", are stripped because the builder would reject them as keywords.
                If connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
                    cb.ConnectionString = connectionString.Substring(6)
                ElseIf connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                    cb.ConnectionString = connectionString.Substring(5)
                ElseIf connectionString.StartsWith(providerName & ";", StringComparison.OrdinalIgnoreCase) Then
                    cb.ConnectionString = connectionString.Substring(providerName.Length + 1)
                Else
                    cb.ConnectionString = connectionString
                End If
            End If
        Catch ex As Exception
            ' Any failure while building or assigning discards the builder, which sends parsing
            ' down the helper-based fallback below.
            cb = Nothing
        End Try
        Dim dataSource As String = Nothing
        Dim integratedSecurity As Boolean = False
        Dim port As String = Nothing
        If cb IsNot Nothing Then
            Dim specificSb As New StringBuilder
            Dim value1 As Object = Nothing
            Dim value2 As Object = Nothing
            For Each key As String In cb.Keys
                ' The second lookup, with spaces removed, covers builders whose Keys spelling
                ' differs from the spelling TryGetValue accepts.
                If cb.TryGetValue(key, value1) OrElse cb.TryGetValue(key.Replace(" ", ""), value1) Then
                    Select Case key.ToLowerInvariant()
                        ' Data Source is held aside rather than assigned. After the loop it
                        ' becomes Server only when a database was also found, or FileName for
                        ' providers without a server.
                        Case "data source"
                            dataSource = value1
                        Case "server", "hostname", "location", "host", "account"
                            Me.Server = value1
                        ' DBQ names a file for the file-based server types and a server for all
                        ' others.
                        Case "dbq"
                            Select Case provider.ServerType
                                Case DbServerType.DBF, DbServerType.FoxPro
                                    Me.FileName = value1
                                Case DbServerType.Excel
                                    Me.FileName = value1
                                Case DbServerType.CSV
                                    Me.FileName = value1
                                Case Else
                                    Me.Server = value1
                            End Select
                        ' Held aside and appended to Server after all server sources have been
                        ' tried.
                        Case "port"
                            port = value1
                        Case "database", "initial catalog", "db"
                            Me.Database = value1
                        Case "initial file name", "attachdbfilename"
                            Me.FileName = value1
                        ' Marks authentication as explicit even when the value is false, so the
                        ' inference after the loop is skipped.
                        Case "integrated security", "trusted_connection"
                            If DbConnectionStrings.GetBooleanValue(value1) Then
                                Me.Authentication = AuthenticationType.WindowsAuthentication
                            Else
                                Me.Authentication = AuthenticationType.SqlPassword
                            End If
                            integratedSecurity = True
                        ' An unrecognized value leaves Authentication unchanged but still counts
                        ' as explicit.
                        Case "authentication"
                            If value1 IsNot Nothing Then
                                Dim auth = GetAuthentication(value1.ToString)
                                If auth IsNot Nothing Then
                                    Me.Authentication = auth.Value
                                End If
                            End If
                            integratedSecurity = True
                        ' Setting a user name runs SetAuthentication, which can switch Windows
                        ' authentication to SqlPassword.
                        Case "uid", "user id", "userid", "user", "uic", "username"
                            Me.UserName = value1
                        Case "pwd", "password"
                            Me.Password = value1
                        Case "codepage"
                            Me.CodePage = value1
                        Case "encrypt"
                            Me.Encrypt = DbConnectionStrings.GetBooleanValue(value1)
                        Case "trustservercertificate"
                            Me.Trust = DbConnectionStrings.GetBooleanValue(value1)
                        Case "service_name"
                            'Nothing
                        Case "provider", "driver", "dsn"
                            'Nothing
                        Case Else
                            'Ignore default values in Specific
                            If defaultvalues.TryGetValue(key, value2) Then
                                ' A value is left out of Specific when it matches the default.
                                ' Exactly one Nothing counts as different, while two Nothing
                                ' values compare equal through CStr. For example, Connect
                                ' Timeout=30 against a default of 15 is kept, and 15 against 15 is
                                ' skipped.
                                If value1 Is Nothing Xor value2 Is Nothing Then
                                    'Not the same.
                                ElseIf CStr(value1) = CStr(value2) Then
                                    Continue For
                                End If
                            End If

                            If specificSb.Length > 0 Then
                                specificSb.Append(";"c)
                            End If
                            'Add quotes if value contains ";"
                            If value1 IsNot Nothing AndAlso CStr(value1).IndexOf(";"c) >= 0 Then
                                ' Wrapping in quotes keeps a value that contains ";" from
                                ' splitting into two terms when Specific is parsed again.
                                specificSb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}=""{1}""", key, value1)
                            Else
                                specificSb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0}={1}", key, value1)
                            End If
                    End Select
                End If
            Next
            ' When every remaining key matched a default, Specific stays Nothing, as left by the
            ' reset.
            If specificSb.Length > 0 Then
                Me.Specific = specificSb.ToString()
            End If
            'MsSql
            Me.Encrypt = DbConnectionStrings.Encrypt(connectionString)
            ' Encrypt and Trust are read again from the raw string, overriding whatever the loop
            ' set from the builder.
            Me.Trust = DbConnectionStrings.Trust(connectionString)
        Else
            ' Without a builder, the individual terms are read straight from the raw string.
            Me.UserName = DbConnectionStrings.UserName(connectionString)
            Me.Password = DbConnectionStrings.Password(connectionString)
            Me.CodePage = DbConnectionStrings.CodePage(connectionString)
            Me.Encrypt = DbConnectionStrings.Encrypt(connectionString)
            Me.Trust = DbConnectionStrings.Trust(connectionString)
            port = DbConnectionStrings.Port(connectionString)
        End If
        ' Server falls back only for providers that support a server. Data Source is used only
        ' alongside a known Database; otherwise the helper reads the server from the raw string.
        If String.IsNullOrEmpty(Me.Server) AndAlso provider.Server.IsServerSupported Then
            If Not String.IsNullOrEmpty(dataSource) AndAlso Not String.IsNullOrEmpty(Me.Database) Then
                Me.Server = dataSource
            Else
                Me.Server = DbConnectionStrings.Server(connectionString)
            End If
        End If
        ' Database and FileName are filled from the raw string only when the loop found neither.
        ' Data Source becomes the file name for providers that have no server.
        If String.IsNullOrEmpty(Me.Database) AndAlso String.IsNullOrEmpty(Me.FileName) Then
            Me.Database = DbConnectionStrings.Database(connectionString)
            Me.FileName = DbConnectionStrings.FileName(connectionString)
            If String.IsNullOrEmpty(Me.FileName) AndAlso Not String.IsNullOrEmpty(dataSource) AndAlso Not provider.Server.IsServerSupported Then
                Me.FileName = dataSource
            End If
        End If
        If Not integratedSecurity Then
            ' The raw _UserName and _Password fields are read because the getters return Nothing
            ' under Windows authentication. Windows is chosen when integrated security is
            ' supported and either the string requests it or it is the default and no credentials
            ' were given.
            If Me._Provider.Server.IsIntegratedSecuritySupported AndAlso (DbConnectionStrings.IntergatedSecurity(connectionString) OrElse (Me._Provider.Server.IsIntegratedSecurityByDefault AndAlso String.IsNullOrEmpty(Me._UserName) AndAlso String.IsNullOrEmpty(Me._Password))) Then
                Authentication = AuthenticationType.WindowsAuthentication
            Else
                Authentication = AuthenticationType.SqlPassword
            End If
        End If
        If Not String.IsNullOrEmpty(port) Then
            ' The field is written directly, so no Server notification is queued and the port is
            ' not run through the setter.
            Me._Server = DbConnectionStrings.AddPort(Me._Server, port, Me._Provider.Server.PortDelimiter)
        End If
        ' The web-service fields belong to GaltarioWeb connections, which SetConnectionString
        ' handles before reaching this method.
        Me.ServiceUrl = Nothing
        Me.Type = Nothing
        Me.Version = Nothing
        Me.Accept = Nothing
        Me.UserAgent = Nothing
        ' For file-based providers without a server, a value parsed as a server is really the file
        ' name, so it moves over. The line after clears the field directly.
        If Me._Provider.Server.IsFileNameSupported AndAlso Not Me._Provider.Server.IsServerSupported AndAlso String.IsNullOrEmpty(Me._FileName) AndAlso Not String.IsNullOrEmpty(Me._Server) Then
            Me.FileName = Me._Server
            Me._Server = Nothing
        End If
        ' Likewise, a value parsed as a database becomes the file name when the provider has files
        ' but no databases.
        If Me._Provider.Server.IsFileNameSupported AndAlso Not Me._Provider.Server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(Me._FileName) AndAlso Not String.IsNullOrEmpty(Me._Database) Then
            Me.FileName = Me._Database
            Me._Database = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared switch, False unless set; together with AllowChangeSqlOleDbToNet it enables provider
    ''' substitution in DatabaseProvider.
    ''' </summary>
    Friend Shared Property DefaultChangeSqlOleDbToNet As Boolean

    ''' <summary>
    ''' True only inside SetConnectionString; it makes NotifyPropertyChanged queue names instead of
    ''' raising them or clearing caches.
    ''' </summary>
    Private ConnectionStringChanging As Boolean = False
    ''' <summary>
    ''' Names queued while ConnectionStringChanging is set, flushed on the next
    ''' ExcelConnectionString notice.
    ''' </summary>
    Private ReadOnly DelayedEvents As New List(Of String)

    Friend Property AllowChangeSqlOleDbToNet As Boolean = True
    ''' <summary>
    ''' The provider used for DatabaseConnectionString. When both switches allow it, SQLOLEDB in the
    ''' provider ID maps to the SQL Server .NET provider, and NuoDB ODBC maps to the NuoDB .NET
    ''' provider when that provider is available. In all other cases it returns the connection's own
    ''' provider.
    ''' </summary>
    Friend ReadOnly Property DatabaseProvider As DbProvider
        Get
            If Not AllowChangeSqlOleDbToNet OrElse Not DefaultChangeSqlOleDbToNet Then
                Return Me._Provider
            ElseIf Provider.ProviderID.IndexOf("Provider=SQLOLEDB", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return DbProviders.SqlServerNetProvider
            ElseIf Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso DbProviders.NuoDbNetProvider IsNot Nothing Then
                Return DbProviders.NuoDbNetProvider
            End If
            Return Me._Provider
        End Get
    End Property

    Private _Provider As DbProvider
    Friend Property Provider As DbProvider
        Get
            Return Me._Provider
        End Get
        Set(value As DbProvider)
            ' A null value falls back to GetProvider's default, so _Provider is never left Nothing
            ' here. Changing the provider clears Specific, while Server, Database and FileName
            ' keep their stored values.
            If Not DbProvider.Equals(Me._Provider, value) Then
                Me._Provider = If(value, DbProviders.GetProvider(DirectCast(Nothing, String)))
                NotifyPropertyChanged(NameOf(Provider))
                Specific = Nothing
            End If
        End Set
    End Property

    Private _Server As String
    Public Property Server As String
        Get
            Return Me._Server
        End Get
        Set(value As String)
            ' Empty strings are stored as Nothing, so "" and Nothing count as the same value and
            ' cause no notification.
            If value = String.Empty Then value = Nothing
            If Not Me._Server = value Then
                Me._Server = value
                NotifyPropertyChanged(NameOf(Server))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the DSN's server when no server is set and the provider is a DSN.
    ''' </summary>
    Public Property ActualServer As String
        Get
            If Not String.IsNullOrEmpty(Me._Server) Then
                Return Me._Server
            End If

            If Not Provider.IsDsn Then
                Return Nothing
            End If

            Return Provider.DsnServer
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            Me.Server = value
        End Set
    End Property

    Private _Database As String
    Public Property Database As String
        Get
            ' Hides the stored database when the provider has no databases; the field keeps it, so
            ' it shows again after switching to a provider that does.
            Return If(Me._Provider.Server.IsDatabaseSupported, Me._Database, Nothing)
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._Database, value, StringComparison.Ordinal) Then
                Me._Database = value
                NotifyPropertyChanged(NameOf(Database))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The order is: nothing when the provider has no databases, then the set database, then the
    ''' DSN's database.
    ''' </summary>
    Public Property ActualDatabase As String
        Get
            If Not Me._Provider.Server.IsDatabaseSupported Then
                Return Nothing
            End If

            If Not String.IsNullOrEmpty(Me._Database) Then
                Return Me._Database
            End If

            If Not Provider.IsDsn Then
                Return Nothing
            End If

            Return Provider.DsnDatabase
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            Me.Database = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName As String
        Get
            ' Hidden like Database when the provider does not support file names.
            Return If(Me._Provider.Server.IsFileNameSupported, Me._FileName, Nothing)
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._FileName, value, StringComparison.Ordinal) Then
                Me._FileName = value
                NotifyPropertyChanged(NameOf(FileName))
            End If
        End Set
    End Property

    Private _CurrentDirectory As String
    ''' <summary>
    ''' The base directory that GetFullFileName uses to complete bare file names.
    ''' </summary>
    Friend Property CurrentDirectory As String
        Get
            Return Me._CurrentDirectory
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._CurrentDirectory, value, StringComparison.Ordinal) Then
                Me._CurrentDirectory = value
                NotifyPropertyChanged(NameOf(CurrentDirectory))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Normalizes by removing spaces and quotes and lowercasing, so "Active Directory Password" and
    ''' ActiveDirectoryPassword both map to ActiveDirectoryPassword. Windows authentication and
    ''' unknown text return Nothing, and callers then keep their current value.
    ''' </summary>
    Friend Shared Function GetAuthentication(value As String) As AuthenticationType?
        If value Is Nothing Then
            Return Nothing
        End If

        Select Case value.Replace(" ", "").Replace("""", "").ToLowerInvariant()
            Case "activedirectorypassword"
                Return AuthenticationType.ActiveDirectoryPassword
            Case "activedirectoryintegrated"
                Return AuthenticationType.ActiveDirectoryIntegrated
            Case "sqlpassword"
                Return AuthenticationType.SqlPassword
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' WindowsAuthentication is the first value and therefore the default for a new instance.
    ''' </summary>
    Friend Enum AuthenticationType
        WindowsAuthentication
        SqlPassword
        ActiveDirectoryPassword
        ActiveDirectoryIntegrated
    End Enum

    ''' <summary>
    ''' True only for SQL Server reached through the SQL Server .NET provider, its .NET Core variant
    ''' or ODBC 13.
    ''' </summary>
    Friend ReadOnly Property IsActiveDirectoryAuthenticationSupported As Boolean
        Get
            Return Me.Provider.ServerType = DbServerType.SqlServer _
                AndAlso ((
                    Me.Provider.ProviderType = DbProviderType.SqlServerNet _
                    OrElse Me.Provider.ProviderType = DbProviderType.SqlServerNetCore _
                ) OrElse (
                    Me.Provider.ProviderType = DbProviderType.SqlServerOdbc13
                ))
        End Get
    End Property

    Private _Authentication As AuthenticationType
    Friend Property Authentication As AuthenticationType
        Get
            Return Me._Authentication
        End Get
        Set(value As AuthenticationType)
            If Me._Authentication <> value Then
                Me._Authentication = value
                NotifyPropertyChanged(NameOf(Authentication))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A DSN's own authentication setting wins when GetAuthentication recognizes it; otherwise the
    ''' stored value is returned.
    ''' </summary>
    Public Property ActualAuthentication As AuthenticationType
        Get
            If Provider.IsDsn Then
                Dim authString = Provider.DsnAuthentication
                Dim auth = GetAuthentication(authString)
                If auth IsNot Nothing Then
                    Return auth.Value
                End If
            End If
            'Default
            Return Me._Authentication
        End Get
        Set(value As AuthenticationType)
            Authentication = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps Authentication consistent after a credential change. With no user name and no
    ''' password, SqlPassword turns into Windows authentication where that is supported. With any
    ''' credential present, Windows turns into SqlPassword where passwords are supported. Active
    ''' Directory modes are never changed here.
    ''' </summary>
    Private Sub SetAuthentication()
        If String.IsNullOrEmpty(Me._UserName) AndAlso String.IsNullOrEmpty(Me._Password) Then
            'Integrated Security
            If Me._Authentication = AuthenticationType.SqlPassword AndAlso Me.Provider.Server.IsIntegratedSecuritySupported Then
                Authentication = AuthenticationType.WindowsAuthentication
            End If
            Return
        End If

        If Me._Authentication = AuthenticationType.WindowsAuthentication Then
            If Me.Provider.Server.IsPasswordSupported Then
                Authentication = AuthenticationType.SqlPassword
            End If
        End If
    End Sub

    Private _UserName As String
    Public Property UserName As String
        Get
            ' Under Windows or Active Directory Integrated authentication the stored name is
            ' hidden, so the connection strings built from these getters carry no user name; the
            ' field keeps it.
            Return If(Me._Authentication = AuthenticationType.WindowsAuthentication OrElse Me._Authentication = AuthenticationType.ActiveDirectoryIntegrated, Nothing, Me._UserName)
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._UserName, value, StringComparison.Ordinal) Then
                Me._UserName = value
                NotifyPropertyChanged(NameOf(UserName))
                SetAuthentication()
            End If
        End Set
    End Property

    Private _Password As String
    Public Property Password As String
        Get
            ' Hidden under the same two authentication modes as UserName, and for the same reason.
            Return If(Me._Authentication = AuthenticationType.WindowsAuthentication OrElse Me._Authentication = AuthenticationType.ActiveDirectoryIntegrated, Nothing, Me._Password)
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._Password, value, StringComparison.Ordinal) Then
                Me._Password = value
                NotifyPropertyChanged(NameOf(Password))
                SetAuthentication()
            End If
        End Set
    End Property

    Private _Encrypt As Boolean
    Public Property Encrypt As Boolean
        Get
            Return Me._Encrypt
        End Get
        Set(value As Boolean)
            If Me._Encrypt <> value Then
                Me._Encrypt = value
                NotifyPropertyChanged(NameOf(Encrypt))
            End If
        End Set
    End Property

    Private _Trust As Boolean
    Public Property Trust As Boolean
        Get
            Return Me._Trust
        End Get
        Set(value As Boolean)
            If Me._Trust <> value Then
                Me._Trust = value
                NotifyPropertyChanged(NameOf(Trust))
            End If
        End Set
    End Property

    Private _CodePage As String
    Public Property CodePage As String
        Get
            Return Me._CodePage
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not String.Equals(Me._CodePage, value, StringComparison.Ordinal) Then
                Me._CodePage = value
                NotifyPropertyChanged(NameOf(CodePage))
            End If
        End Set
    End Property

    Private _Specific As String
    ''' <summary>
    ''' The getter adds the code page and Active Directory terms to the stored text. The setter
    ''' copies a CodePage= term found in the new text into CodePage.
    ''' </summary>
    Public Property Specific As String
        Get
            Return GetSpecific(Provider, Me._Specific)
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Me._Specific <> value Then
                Me._Specific = value
                NotifyPropertyChanged(NameOf(Specific))
                Dim codePageValue As String = Nothing
                ' Keeps CodePage in step when the options text carries its own code page term;
                ' text without the term leaves CodePage unchanged.
                If DbConnectionStrings.ContainsTerm(value, CodePageTerm, codePageValue) Then
                    CodePage = codePageValue
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same stored options, with the authentication term spelled for DatabaseProvider instead
    ''' of Provider.
    ''' </summary>
    Public ReadOnly Property DatabaseSpecific As String
        Get
            Return GetSpecific(DatabaseProvider, Me._Specific)
        End Get
    End Property

    Private Const CodePageTerm = "CodePage="
    ''' <summary>
    ''' Rewrites the options for a given provider. CodePage replaces or removes the CodePage= term,
    ''' and an Active Directory mode puts an Authentication term in front: without spaces for ODBC
    ''' 13, with spaces for every other provider.
    ''' </summary>
    Private Function GetSpecific(provider As DbProvider, specific As String) As String
        ' The separator is decided from the text passed in, before the code page term is changed.
        Dim semicolon As String = If(String.IsNullOrEmpty(specific), "", ";")
        If Not String.IsNullOrEmpty(CodePage) Then
            specific = DbConnectionStrings.ChangeTermValue(specific, CodePageTerm, CodePage, True)
        Else
            specific = DbConnectionStrings.RemoveTerm(specific, CodePageTerm)
        End If

        Select Case Authentication
            Case AuthenticationType.ActiveDirectoryIntegrated
                Select Case provider.ProviderType
                    Case DbProviderType.SqlServerOdbc13
                        Return "Authentication=ActiveDirectoryIntegrated" & semicolon & specific
                    Case Else
                        Return "Authentication=Active Directory Integrated" & semicolon & specific
                End Select
            Case AuthenticationType.ActiveDirectoryPassword
                Select Case provider.ProviderType
                    Case DbProviderType.SqlServerOdbc13
                        Return "Authentication=ActiveDirectoryPassword" & semicolon & specific
                    Case Else
                        Return "Authentication=Active Directory Password" & semicolon & specific
                End Select
        End Select
        Return specific
    End Function

    Public Property AuthData As Object

    Public ReadOnly Property IsOData As Boolean

    Public ReadOnly Property IsDBGate As Boolean

    Private _ServiceUrl As String
    Public Property ServiceUrl As String
        Get
            Return Me._ServiceUrl
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not Me._ServiceUrl = value Then
                Me._ServiceUrl = value
                NotifyPropertyChanged(NameOf(ServiceUrl))
            End If
        End Set
    End Property

    Private _Type As String
    Public Property Type As String
        Get
            Return Me._Type
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not Me._Type = value Then
                Me._Type = value
                ' The OData and DBGate flags are recomputed case-insensitively on each change of
                ' Type; DatabaseKey uses them.
                Me._IsOData = String.Equals(Me._Type, "odata", StringComparison.OrdinalIgnoreCase)
                Me._IsDBGate = String.Equals(Me._Type, "dbgate", StringComparison.OrdinalIgnoreCase)
                NotifyPropertyChanged(NameOf(Type))
            End If
        End Set
    End Property

    Private _Version As Integer?
    Public Property Version As Integer?
        Get
            Return Me._Version
        End Get
        Set(value As Integer?)
            ' Shared Equals on the nullable values, so Nothing against a number counts as a
            ' change.
            If Not Equals(Me._Version, value) Then
                Me._Version = value
                NotifyPropertyChanged(NameOf(Version))
            End If
        End Set
    End Property

    Private _Accept As String
    Public Property Accept As String
        Get
            Return Me._Accept
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not Me._Accept = value Then
                Me._Accept = value
                NotifyPropertyChanged(NameOf(Accept))
            End If
        End Set
    End Property

    Private _UserAgent As String
    Public Property UserAgent As String
        Get
            Return Me._UserAgent
        End Get
        Set(value As String)
            If value = String.Empty Then value = Nothing
            If Not Me._UserAgent = value Then
                Me._UserAgent = value
                NotifyPropertyChanged(NameOf(UserAgent))
            End If
        End Set
    End Property

    Friend Property DbFormatLoadQuery As String
    Friend Property DbFormatSaveQuery As String

    ''' <summary>
    ''' Checks run in order: the provider must save to a database; a required server must come from
    ''' Server or the DSN; then integrated authentication or a DSN is enough; otherwise a user name
    ''' and, where required, a password must be present.
    ''' </summary>
    Friend ReadOnly Property IsServerCredentialsOk As Boolean
        Get
            Dim dbServer = Provider.Server
            If Not dbServer.IsSaveToDB Then
                Return False
            End If
            If (dbServer.IsServerSupported AndAlso String.IsNullOrEmpty(Server) AndAlso dbServer.IsServerRequired AndAlso
                String.IsNullOrEmpty(Provider.DsnServer)) Then
                Return False
            End If
            If dbServer.IsIntegratedSecuritySupported AndAlso (Authentication = AuthenticationType.WindowsAuthentication OrElse Authentication = AuthenticationType.ActiveDirectoryIntegrated) Then
                Return True
            End If
            If Provider.IsDsn Then
                Return True
            End If
            ' UserName is Nothing under Windows authentication, so a provider that has a user name
            ' but no integrated security fails here while Authentication is still Windows.
            If dbServer.IsUserNameSupported AndAlso String.IsNullOrEmpty(UserName) Then
                Return False
            End If
            If dbServer.IsPasswordSupported AndAlso dbServer.IsPasswordRequired AndAlso String.IsNullOrEmpty(Password) Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds on IsServerCredentialsOk. When the provider supports both databases and files, either
    ''' one, or the DSN database, is enough.
    ''' </summary>
    Friend ReadOnly Property IsDatabaseCredentialsOk As Boolean
        Get
            If Not IsServerCredentialsOk Then
                Return False
            End If
            If Not Me._Provider.Server.IsDatabaseSupported AndAlso Not Me._Provider.Server.IsFileNameSupported Then
                Return True
            End If
            If Me._Provider.Server.IsDatabaseSupported AndAlso Me._Provider.Server.IsFileNameSupported Then
                Return Not String.IsNullOrEmpty(Database) OrElse Not String.IsNullOrEmpty(FileName) OrElse Not String.IsNullOrEmpty(Provider.DsnDatabase)
            End If
            If Me._Provider.Server.IsDatabaseSupported Then
                Return Not String.IsNullOrEmpty(Database) OrElse Not String.IsNullOrEmpty(Provider.DsnDatabase)
            End If
            If Me._Provider.Server.IsFileNameSupported Then
                Return Not String.IsNullOrEmpty(FileName)
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tests ActualServer, so a server that comes only from a DSN is checked as well.
    ''' </summary>
    Friend ReadOnly Property IsSqlAzure As Boolean
        Get
            Dim actualServerName As String = ActualServer
            If String.IsNullOrEmpty(actualServerName) Then
                Return False
            End If
            If DbConnectHelper.IsAzureDatabase(actualServerName) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Friend Shared Function IsLocalhostUrl(url As String) As Boolean
        If String.IsNullOrEmpty(url) Then
            Return False
        End If
        If Not StartsAsUrl(url) Then
            Return False
        End If
        If url.IndexOf("https://localhost/", StringComparison.Ordinal) >= 0 _
            OrElse url.IndexOf("http://localhost/", StringComparison.Ordinal) >= 0 _
            OrElse url.IndexOf("https://127.0.0.1/", StringComparison.Ordinal) >= 0 _
            OrElse url.IndexOf("http://127.0.0.1/", StringComparison.Ordinal) >= 0 Then
            Return True
        End If
        Return False
    End Function

    Friend Shared Function StartsAsUrl(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If
        If 7 > value.Length Then
            Return False
        End If
        If value(6) <> "/"c OrElse value(0) <> "h"c OrElse value(1) <> "t"c OrElse value(2) <> "t"c OrElse value(3) <> "p"c Then
            Return False
        End If
        ' A seven-character https:/ fails, because it falls through to the http test, which needs
        ' : at index 4.
        If value(4) = "s"c AndAlso value.Length > 7 Then
            Return value(5) = ":"c AndAlso value(7) = "/"c
        End If
        Return value(4) = ":"c AndAlso value(5) = "/"c
    End Function

    Friend Shared Function IsLocalhostServer(server As String) As Boolean
        If String.IsNullOrEmpty(server) Then
            Return False
        End If
        If server.StartsWith(".", StringComparison.Ordinal) Then
            If server.Equals(".", StringComparison.Ordinal) _
                OrElse server.StartsWith(".\", StringComparison.Ordinal) Then
                Return True
            End If
        End If
        If server.StartsWith("localhost", StringComparison.Ordinal) Then
            If server.Equals("localhost", StringComparison.Ordinal) _
                 OrElse server.StartsWith("localhost\", StringComparison.Ordinal) _
                 OrElse server.StartsWith("localhost;", StringComparison.Ordinal) _
                 OrElse server.StartsWith("localhost:", StringComparison.Ordinal) Then
                Return True
            End If
        End If
        If server.StartsWith("127.0.0.1", StringComparison.Ordinal) Then
            If server.Equals("127.0.0.1", StringComparison.Ordinal) _
                 OrElse server.StartsWith("127.0.0.1\", StringComparison.Ordinal) _
                 OrElse server.StartsWith("127.0.0.1;", StringComparison.Ordinal) _
                 OrElse server.StartsWith("127.0.0.1:", StringComparison.Ordinal) Then
                Return True
            End If
        End If
        If server.StartsWith("np:\\.\pipe\", StringComparison.Ordinal) _
                 OrElse server.StartsWith("(localdb)\", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The server is tested first; the service URL is used only when there is no server.
    ''' </summary>
    Friend ReadOnly Property IsLocalhost As Boolean
        Get
            Dim actualServerName = ActualServer
            If Not String.IsNullOrEmpty(actualServerName) Then
                Return IsLocalhostServer(actualServerName)
            End If
            If Not String.IsNullOrEmpty(ServiceUrl) Then
                Return IsLocalhostUrl(ServiceUrl)
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property ServerDisplayName As String
        Get
            ' Azure server names are shown lowercased.
            If IsSqlAzure Then
                Return LCase(Me._Server)
            End If
            If Not String.IsNullOrEmpty(Me._Server) Then
                Return Me._Server
            End If
            If Not String.IsNullOrEmpty(Me._ServiceUrl) Then
                Return Me._ServiceUrl
            End If
            If Provider.ProviderClassType = DbProviderClassType.Dsn Then
                Return Provider.DsnServer
            End If
            Return Me._Server
        End Get
    End Property

    ''' <summary>
    ''' Database first, then FileName, then the DSN's database.
    ''' </summary>
    Public ReadOnly Property DatabaseOrFileName As String
        Get
            If Not String.IsNullOrEmpty(Database) Then
                Return Database
            End If
            If Not String.IsNullOrEmpty(FileName) Then
                Return FileName
            End If
            If Provider.ProviderClassType = DbProviderClassType.Dsn Then
                Return Provider.DsnDatabase
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing unless the provider takes file names and one is set; otherwise the name is
    ''' completed with CurrentDirectory.
    ''' </summary>
    Public ReadOnly Property FullFileName As String
        Get
            If Not Me._Provider.Server.IsFileNameSupported OrElse String.IsNullOrEmpty(Me._FileName) Then
                Return Nothing
            End If
            Return GetFullFileName(CurrentDirectory, Me._FileName)
        End Get
    End Property

    Friend Shared Function GetFullFileName(directory As String, fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If
        ' "." and ".\" mean the directory itself, returned with a trailing backslash.
        If fileName = "." OrElse fileName = ".\" Then
            Return directory & "\"
        End If
        ' Names containing "|", and names that already have a directory part, are returned
        ' unchanged, as are all names when no directory is known.
        If String.IsNullOrEmpty(directory) OrElse fileName.IndexOf("|"c) >= 0 OrElse (Not String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(fileName))) Then
            Return fileName
        End If
        ' Makes sure of a trailing backslash before combining. For example, C:\work and a.dbf give
        ' C:\work\a.dbf.
        If directory.EndsWith("\", StringComparison.Ordinal) Then
            Return System.IO.Path.Combine(directory, fileName)
        End If
        Return System.IO.Path.Combine(directory & "\", fileName)
    End Function

    Private _ServerKey As String
    ''' <summary>
    ''' Cached until the next part change. For SQL Server it is the server text up to the first ";".
    ''' In all other cases it is the server type name, a dot, and either the DSN's provider ID (a
    ''' DSN without a server), the service URL (OData) or the server text up to the first ";".
    ''' </summary>
    Friend ReadOnly Property ServerKey As String
        Get
            If Not String.IsNullOrEmpty(Me._ServerKey) Then
                Return Me._ServerKey
            End If
            If Me._Provider.ServerType = DbServerType.SqlServer AndAlso Not String.IsNullOrEmpty(Me._Server) Then
                'Remove port and other info.
                Me._ServerKey = If(Me.Server.IndexOf(";"c) < 0, Me.Server, Me.Server.Substring(0, Me.Server.IndexOf(";"c)))
            ElseIf Me._Provider.IsDsn AndAlso String.IsNullOrEmpty(Me._Server) Then
                Me._ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", Me._Provider.Server.ServerTypeName, Me._Provider.ProviderID)
            ElseIf Me._Provider.ServerType = DbServerType.OData Then
                Me._ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", Me._Provider.Server.ServerTypeName, Me._ServiceUrl)
            Else
                Me._ServerKey = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", Me._Provider.Server.ServerTypeName, If(Not String.IsNullOrEmpty(Me.Server) AndAlso Me.Server.IndexOf(";"c) >= 0, Me.Server.Substring(0, Me.Server.IndexOf(";"c)), Me.Server))
            End If
            Return Me._ServerKey
        End Get
    End Property

    Private _ServerDatabaseKey As String
    ''' <summary>
    ''' For example, SQL Server with server srv;x and database Sales gives srv.Sales.
    ''' </summary>
    Friend ReadOnly Property ServerDatabaseKey As String
        Get
            If Not String.IsNullOrEmpty(Me._ServerDatabaseKey) Then
                Return Me._ServerDatabaseKey
            End If
            Me._ServerDatabaseKey = ServerKey & "." & DatabaseKey
            Return Me._ServerDatabaseKey
        End Get
    End Property

    Private _DatabaseKey As String
    ''' <summary>
    ''' Unlike the other keys, this cache test uses Is Nothing, so an empty key is cached too. Names
    ''' containing a dot are quoted: my.db becomes "my.db". OData and DBGate keys are returned
    ''' without being cached.
    ''' </summary>
    Friend ReadOnly Property DatabaseKey As String
        Get
            If Not Me._DatabaseKey Is Nothing Then
                Return Me._DatabaseKey
            End If
            If Not String.IsNullOrEmpty(Me._Database) AndAlso Me._Provider.Server.IsDatabaseSupported Then
                Me._DatabaseKey = If(Me._Database.IndexOf("."c) >= 0, """" & Me._Database & """", Me._Database)
            ElseIf Not String.IsNullOrEmpty(Me._FileName) AndAlso Me._Provider.Server.IsFileNameSupported Then
                Dim shortName As String
                Try
                    ' Path.GetFileName can throw ArgumentException for names with invalid
                    ' characters; the whole stored name is then used.
                    shortName = System.IO.Path.GetFileName(Me._FileName)
                Catch ex As ArgumentException
                    shortName = Me._FileName
                End Try
                Me._DatabaseKey = If(shortName.IndexOf("."c) >= 0, """" & shortName & """", shortName)
            ElseIf IsOData Then
                Return "OData"
            ElseIf IsDBGate Then
                Return "DBGate"
            Else
                Me._DatabaseKey = String.Empty
            End If
            Return Me._DatabaseKey
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ConnectionString
    End Function

    ''' <summary>
    ''' Same server type and same Server text, ignoring case; two Nothing arguments are equal, and a
    ''' single Nothing is unequal.
    ''' </summary>
    Friend Shared Function ServerEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            Return objA.Provider.ServerType = objB.Provider.ServerType AndAlso
                String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    Friend Shared Function DatabaseEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            ' The database comparison applies only when the first connection's provider supports
            ' databases.
            Return objA.Provider.ServerType = objB.Provider.ServerType AndAlso
                String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase) AndAlso
                (Not objA.Provider.Server.IsDatabaseSupported OrElse
                 String.Equals(objA.Database, objB.Database, StringComparison.OrdinalIgnoreCase))
        End If
    End Function

    Friend Shared Function ConnectionEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            ' Compares the built main connection strings, ignoring case; reading them builds and
            ' caches the strings on both objects.
            Return String.Equals(objA.ExcelConnectionString, objB.ExcelConnectionString, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

End Class
End Namespace
