Namespace Data.DbCore

    ''' <summary>
    ''' A class rather than a module, so the name ServerType is not imported into the namespace.
    ''' </summary>
    Friend NotInheritable Class DbProviderExtensions

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The server a provider type connects to; each DbProviderType name starts with it.
        ''' </summary>
        Friend Shared Function ServerType(providerType As DbProviderType) As DbServerType
            ' DbProvider's constructor calls this once and stores the result, so a provider's
            ' ServerType never changes, and DbProvider.Server uses it to pick the DbServer whose
            ' execute formats apply.
            Select Case providerType
                ' NotInitialized is kept apart from Unknown, so the provider DbProviders returns
                ' for a blank connection string gets its own server type.
                Case DbProviderType.NotInitialized
                    Return DbServerType.NotInitialized
                ' Every .NET, OLE DB and ODBC form of a server shares one server type, and only
                ' ProviderClassType tells them apart. For example, a driver name containing "for
                ' SQL Server" gives SqlServerOdbc13, which maps to SqlServer here.
                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore, DbProviderType.SqlServerMsOleDbSql,
                     DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11, DbProviderType.SqlServerOdbc,
                     DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13, DbProviderType.SqlServerOdbcDataDirect
                    Return DbServerType.SqlServer
                Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS,
                     DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS, DbProviderType.OracleOdbcDataDirect
                    Return DbServerType.Oracle
                Case DbProviderType.DB2Net, DbProviderType.DB2OleDb, DbProviderType.DB2OleDbMS,
                     DbProviderType.DB2Odbc, DbProviderType.Db2OdbcDataDirect
                    Return DbServerType.DB2
                Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc, DbProviderType.MySqlOdbcDataDirect
                    Return DbServerType.MySQL
                Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                    Return DbServerType.NuoDB
                Case DbProviderType.PostgreSqlNet, DbProviderType.PostgreSqlOdbc, DbProviderType.PostgreSqlOdbcDataDirect
                    Return DbServerType.PostgreSQL
                Case DbProviderType.SnowflakeNet, DbProviderType.SnowflakeOdbc
                    Return DbServerType.Snowflake
                ' SQL Server Compact gets its own server type, even though its provider type names
                ' also start with SqlServer.
                Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                    Return DbServerType.SqlServerCE
                Case DbProviderType.SQLiteNet, DbProviderType.SQLiteOleDb, DbProviderType.SQLiteOdbc
                    Return DbServerType.SQLite
                ' Visual FoxPro maps to FoxPro rather than DBF, although ShowInConnectionWizard
                ' shows it under ShowDBF together with the dBase providers.
                Case DbProviderType.VfpOleDb
                    Return DbServerType.FoxPro
                Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                    Return DbServerType.DBF
                Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
                    Return DbServerType.Excel
                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                    Return DbServerType.CSV
                Case DbProviderType.GaltarioText
                    Return DbServerType.Text
                Case DbProviderType.GaltarioWeb
                    ' DbServerOData names this provider as its default.
                    Return DbServerType.OData
                ' Unknown and any provider type missing from these cases fall here.
                ' DbProviders.ProviderList drops providers whose server type is Unknown, so a new
                ' DbProviderType value needs its own case to be listed.
                Case Else
                    Return DbServerType.Unknown
            End Select
        End Function

    End Class

End Namespace
