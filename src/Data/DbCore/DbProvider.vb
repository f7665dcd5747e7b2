Namespace Data.DbCore

    ''' <summary>
    ''' One entry of the provider table. Instances come from DbProviders, which hands out one
    ''' instance per provider, so two connections on the same provider share it.
    ''' </summary>
    Friend Class DbProvider

        Friend Sub New(providerName As String, providerID As String, providerType As DbProviderType,
                       providerClassType As DbProviderClassType, defaultConnectionString As String)
            _ProviderName = providerName
            _ProviderID = providerID
            _ProviderType = providerType
            _ProviderClassType = providerClassType
            _ServerType = DbProviderExtensions.ServerType(providerType)
            _DefaultConnectionString = defaultConnectionString
        End Sub

        ''' <summary>
        ''' The ADO.NET invariant name of the factory: "System.Data.OleDb" and "System.Data.Odbc"
        ''' for OLE DB and ODBC providers.
        ''' </summary>
        Friend ReadOnly Property ProviderName As String

        ''' <summary>
        ''' The provider part of a connection string: the invariant name for .NET providers,
        ''' "Provider=..." for OLE DB, "Driver=..." for ODBC and "DSN=..." for a data source.
        ''' </summary>
        Friend ReadOnly Property ProviderID As String

        Friend ReadOnly Property ProviderType As DbProviderType

        Friend ReadOnly Property ProviderClassType As DbProviderClassType

        Friend ReadOnly Property ServerType As DbServerType

        Friend ReadOnly Property Server As DbServer
            Get
                Return DbServer.GetServer(ServerType)
            End Get
        End Property

        Friend ReadOnly Property DefaultConnectionString As String

        ''' <summary>
        ''' Read on each call, because Main sets the DbProviders flags after the table is built.
        ''' </summary>
        Friend ReadOnly Property ShowInConnectionWizard As Boolean
            Get
                Select Case ProviderType
                    Case DbProviderType.NotInitialized, DbProviderType.Unknown
                        Return False
                    Case DbProviderType.SqlServerNet
                        Return DbProviders.ShowSqlClient
                    Case DbProviderType.SnowflakeNet, DbProviderType.SnowflakeOdbc
                        Return DbProviders.ShowSnowflake
                    Case DbProviderType.VfpOleDb, DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                        Return DbProviders.ShowDBF
                    Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc,
                         DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                        Return DbProviders.ShowExcel
                    Case Else
                        Return True
                End Select
            End Get
        End Property

        ''' <summary>
        ''' True when the factory named by ProviderName can be loaded.
        ''' </summary>
        Friend ReadOnly Property Installed As Boolean
            Get
                If String.IsNullOrEmpty(ProviderName) Then Return False
                Dim message As String = Nothing
                Try
                    Return DynamicAssemblyLoader.GetFactory(ProviderName, message) IsNot Nothing
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        Friend ReadOnly Property IsDsn As Boolean
            Get
                Return ProviderClassType = DbProviderClassType.Dsn
            End Get
        End Property

        ' The DSN settings are read from the data source on each call; other providers have none.

        Friend ReadOnly Property DsnServer As String
            Get
                Return If(IsDsn, OdbcTools.DsnServer(ProviderID), Nothing)
            End Get
        End Property

        Friend ReadOnly Property DsnDatabase As String
            Get
                Return If(IsDsn, OdbcTools.DsnDatabase(ProviderID), Nothing)
            End Get
        End Property

        Friend ReadOnly Property DsnUserName As String
            Get
                Return If(IsDsn, OdbcTools.DsnUserName(ProviderID), Nothing)
            End Get
        End Property

        Friend ReadOnly Property DsnPassword As String
            Get
                Return If(IsDsn, OdbcTools.DsnPassword(ProviderID), Nothing)
            End Get
        End Property

        Friend ReadOnly Property DsnAuthentication As String
            Get
                Return If(IsDsn, OdbcTools.DsnAuthentication(ProviderID), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The format that executes a routine of the given object type through this provider's
        ''' class, e.g. "PROCEDURE" under a .NET provider looks up "PROCEDURE_NET" first.
        ''' </summary>
        Friend Function ExecuteFormat(objectTypeName As String) As String
            Return Server.ExecuteFormat(objectTypeName, ProviderClassType)
        End Function

    End Class

End Namespace
