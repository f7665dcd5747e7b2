Imports System.Collections.Generic
Imports System.Linq

Namespace Data.DbCore

    ''' <summary>
    ''' The provider table. It recognises the provider of a connection string and lists the
    ''' providers of this machine. Each provider has one instance: the .NET providers are fixed,
    ''' OLE DB, ODBC and DSN providers are made on first use and kept.
    ''' </summary>
    Friend NotInheritable Class DbProviders

        Private Const OleDbProviderName As String = "System.Data.OleDb"
        Private Const OdbcProviderName As String = "System.Data.Odbc"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shows the System.Data.SqlClient provider in the provider list.
        ''' </summary>
        Friend Shared Property ShowSqlClient As Boolean
        Friend Shared Property ShowSnowflake As Boolean
        ''' <summary>
        ''' Shows the dBase and FoxPro providers, and asks DbProviderList for the Jet and ACE dBase
        ''' forms.
        ''' </summary>
        Friend Shared Property ShowDBF As Boolean
        ''' <summary>
        ''' Shows the Excel and CSV providers, and asks DbProviderList for the Jet and ACE Excel and
        ''' text forms.
        ''' </summary>
        Friend Shared Property ShowExcel As Boolean

        Friend Shared ReadOnly Property NotInitializedProvider As DbProvider =
            New DbProvider(String.Empty, String.Empty, DbProviderType.NotInitialized, DbProviderClassType.NotInitialized, String.Empty)

        ''' <summary>
        ''' Returned for every connection string whose provider is not recognised.
        ''' </summary>
        Private Shared ReadOnly UnknownProvider As New DbProvider(String.Empty, String.Empty, DbProviderType.Unknown, DbProviderClassType.Unknown, String.Empty)

        ''' <summary>
        ''' The .NET providers by invariant name, in DbProviderType order. The invariant name is
        ''' also the ProviderID and the default connection string.
        ''' </summary>
        Private Shared ReadOnly NetProviderList As IList(Of DbProvider) = {
            NetProvider("System.Data.SqlClient", DbProviderType.SqlServerNet),
            NetProvider("Microsoft.Data.SqlClient", DbProviderType.SqlServerNetCore),
            NetProvider("Oracle.ManagedDataAccess.Client", DbProviderType.OracleNet),
            NetProvider("Oracle.DataAccess.Client", DbProviderType.OracleNet),
            NetProvider("IBM.Data.DB2.Core", DbProviderType.DB2Net),
            NetProvider("IBM.Data.DB2", DbProviderType.DB2Net),
            NetProvider("MySqlConnector", DbProviderType.MySqlNet),
            NetProvider("MySql.Data.MySqlClient", DbProviderType.MySqlNet),
            NetProvider("NuoDb.Data.Client", DbProviderType.NuoDbNet),
            NetProvider("Npgsql", DbProviderType.PostgreSqlNet),
            NetProvider("Snowflake.Data", DbProviderType.SnowflakeNet),
            NetProvider("System.Data.SqlServerCe.4.0", DbProviderType.SqlServerCeNet),
            NetProvider("System.Data.SQLite", DbProviderType.SQLiteNet),
            NetProvider("Galtario.Data.Text", DbProviderType.GaltarioText, DbProviderClassType.Text),
            NetProvider("Galtario.Data.Web", DbProviderType.GaltarioWeb, DbProviderClassType.Web)
        }

        Private Shared ReadOnly NetProviders As IDictionary(Of String, DbProvider) =
            NetProviderList.ToDictionary(Function(p) p.ProviderName, StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' OLE DB, ODBC and DSN providers made so far, keyed by provider type and ProviderID.
        ''' </summary>
        Private Shared ReadOnly Providers As New Dictionary(Of String, DbProvider)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly ProvidersLock As New Object

        ''' <summary>
        ''' OLE DB provider names, matched at the start of the Provider= value (so "SQLOLEDB.1" and
        ''' "SQLNCLI11" match). Jet and ACE are told apart by their Extended Properties.
        ''' </summary>
        Private Shared ReadOnly OleDbNames As (Name As String, ProviderType As DbProviderType)() = {
            ("MSOLEDBSQL", DbProviderType.SqlServerMsOleDbSql),
            ("SQLOLEDB", DbProviderType.SqlServerOleDb),
            ("SQLNCLI", DbProviderType.SqlServerOleDb11),
            ("OraOLEDB", DbProviderType.OracleOleDb),
            ("MSDAORA", DbProviderType.OracleOleDbMS),
            ("IBMDADB2", DbProviderType.DB2OleDb),
            ("DB2OLEDB", DbProviderType.DB2OleDbMS),
            ("MySQLProv", DbProviderType.MySqlOleDb),
            ("Microsoft.SQLSERVER.CE.OLEDB", DbProviderType.SqlServerCeOleDb),
            ("OleSQLite", DbProviderType.SQLiteOleDb),
            ("VFPOLEDB", DbProviderType.VfpOleDb)
        }

        ''' <summary>
        ''' ODBC driver names, matched by the first part they contain, in this order.
        ''' </summary>
        Private Shared ReadOnly OdbcNames As (Name As String, ProviderType As DbProviderType)() = {
            ("for SQL Server", DbProviderType.SqlServerOdbc13),
            ("SQL Server Native Client", DbProviderType.SqlServerOdbc11),
            ("SQL Server", DbProviderType.SqlServerOdbc),
            ("Microsoft ODBC for Oracle", DbProviderType.OracleOdbcMS),
            ("Oracle", DbProviderType.OracleOdbc),
            ("DB2", DbProviderType.DB2Odbc),
            ("MySQL", DbProviderType.MySqlOdbc),
            ("NuoDB", DbProviderType.NuoDbOdbc),
            ("PostgreSQL", DbProviderType.PostgreSqlOdbc),
            ("Snowflake", DbProviderType.SnowflakeOdbc),
            ("SQLite", DbProviderType.SQLiteOdbc),
            ("dBase", DbProviderType.DbfOdbc),
            ("Excel", DbProviderType.ExcelOdbc),
            ("Text", DbProviderType.CsvOdbc)
        }

        ''' <summary>
        ''' DataDirect drivers ("DataDirect 8.0 SQL Server Wire Protocol") by the server they name.
        ''' </summary>
        Private Shared ReadOnly DataDirectNames As (Name As String, ProviderType As DbProviderType)() = {
            ("SQL Server", DbProviderType.SqlServerOdbcDataDirect),
            ("Oracle", DbProviderType.OracleOdbcDataDirect),
            ("DB2", DbProviderType.Db2OdbcDataDirect),
            ("MySQL", DbProviderType.MySqlOdbcDataDirect),
            ("PostgreSQL", DbProviderType.PostgreSqlOdbcDataDirect)
        }

        ''' <summary>
        ''' The first installed of the System.Data.SqlClient and Microsoft.Data.SqlClient
        ''' providers; Microsoft.Data.SqlClient when neither is.
        ''' </summary>
        Friend Shared ReadOnly Property SqlServerNetProvider As DbProvider
            Get
                Dim provider As DbProvider = NetProviders("System.Data.SqlClient")
                If provider.Installed Then Return provider
                Return NetProviders("Microsoft.Data.SqlClient")
            End Get
        End Property

        ''' <summary>
        ''' Nothing while the NuoDB .NET provider is not installed.
        ''' </summary>
        Friend Shared ReadOnly Property NuoDbNetProvider As DbProvider
            Get
                Dim provider As DbProvider = NetProviders("NuoDb.Data.Client")
                Return If(provider.Installed, provider, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Recognises "&lt;invariant name&gt;;...", "OLEDB;..." and "ODBC;..." prefixes, and
        ''' strings with a Provider=, Driver= or DSN= term. Nothing or blank gives the not
        ''' initialized provider, anything else unrecognised a provider with ServerType Unknown.
        ''' </summary>
        Friend Shared Function GetProvider(connectionString As String) As DbProvider
            If String.IsNullOrWhiteSpace(connectionString) Then Return NotInitializedProvider

            ' A first part without '=' names the provider, e.g. "Npgsql;Host=127.0.0.1".
            Dim semicolon As Integer = connectionString.IndexOf(";"c)
            Dim prefix As String = If(semicolon < 0, connectionString, connectionString.Substring(0, semicolon)).Trim()
            If prefix.IndexOf("="c) < 0 Then
                Return If(GetNamedProvider(prefix, If(semicolon < 0, Nothing, connectionString.Substring(semicolon + 1))), UnknownProvider)
            End If

            If Not String.IsNullOrEmpty(DbConnectionStrings.GetStringValue(connectionString, "Provider=")) Then Return GetOleDbProvider(connectionString)
            Return GetOdbcProvider(connectionString)
        End Function

        ''' <summary>
        ''' The provider a configuration names, e.g. providerName "System.Data.SQLite". For
        ''' System.Data.OleDb and System.Data.Odbc the connection string picks the provider. A
        ''' missing or unknown name leaves the choice to the connection string.
        ''' </summary>
        Friend Shared Function GetProvider(providerName As String, connectionString As String) As DbProvider
            If String.IsNullOrWhiteSpace(providerName) Then Return GetProvider(connectionString)
            Return If(GetNamedProvider(providerName, connectionString), GetProvider(connectionString))
        End Function

        ''' <summary>
        ''' The .NET providers, then the OLE DB providers, ODBC drivers and DSNs of this machine
        ''' that are recognised. ShowDBF and ShowExcel pick the Jet and ACE forms.
        ''' </summary>
        Friend Shared Function ProviderList() As IList(Of DbProvider)
            Dim list As New List(Of DbProvider)(NetProviderList)
            For Each item As KeyValuePair(Of String, String) In DbProviderList.GetProviders(ShowDBF, ShowExcel)
                Dim provider As DbProvider = GetProvider(item.Key)
                ' .NET providers are already listed, and a DSN may be both a system and a user one.
                If provider.ServerType <> DbServerType.Unknown AndAlso Not list.Contains(provider) Then
                    list.Add(provider)
                End If
            Next
            Return list
        End Function

        Private Shared Function NetProvider(providerName As String, providerType As DbProviderType,
                                            Optional providerClassType As DbProviderClassType = DbProviderClassType.Net) As DbProvider
            Return New DbProvider(providerName, providerName, providerType, providerClassType, providerName)
        End Function

        ''' <summary>
        ''' Nothing for a name that is neither OLE DB, ODBC nor a known .NET provider.
        ''' </summary>
        Private Shared Function GetNamedProvider(providerName As String, connectionString As String) As DbProvider
            providerName = providerName.Trim()
            Select Case providerName.ToUpperInvariant()
                Case "OLEDB", OleDbProviderName.ToUpperInvariant()
                    Return GetOleDbProvider(connectionString)
                Case "ODBC", OdbcProviderName.ToUpperInvariant()
                    Return GetOdbcProvider(connectionString)
            End Select
            Dim provider As DbProvider = Nothing
            NetProviders.TryGetValue(providerName, provider)
            Return provider
        End Function

        Private Shared Function GetOleDbProvider(connectionString As String) As DbProvider
            Dim name As String = DbConnectionStrings.GetStringValue(connectionString, "Provider=")
            If String.IsNullOrEmpty(name) Then Return UnknownProvider
            Dim extendedProperties As String = DbConnectionStrings.GetStringValue(connectionString, "Extended Properties=")

            Dim providerType As DbProviderType = DbProviderType.Unknown
            If name.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) Then
                providerType = FileProviderType(extendedProperties, DbProviderType.DbfJetOleDb, DbProviderType.ExcelJetOleDb, DbProviderType.CsvJetOleDb)
            ElseIf name.StartsWith("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) Then
                providerType = FileProviderType(extendedProperties, DbProviderType.DbfAceOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.CsvAceOleDb)
            Else
                For Each item In OleDbNames
                    If name.StartsWith(item.Name, StringComparison.OrdinalIgnoreCase) Then
                        providerType = item.ProviderType
                        Exit For
                    End If
                Next
            End If
            If providerType = DbProviderType.Unknown Then Return UnknownProvider

            Dim providerID As String = "Provider=" & name
            ' Jet and ACE serve dBase, Excel and text files, so their defaults carry the Extended
            ' Properties that ConnectionStringBuilder writes for them.
            Dim defaultConnectionString As String = providerID
            Select Case providerType
                Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb
                    defaultConnectionString &= ";Extended Properties=dBASE IV"
                Case DbProviderType.ExcelJetOleDb
                    defaultConnectionString &= ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""
                Case DbProviderType.ExcelAceOleDb
                    defaultConnectionString &= ";Extended Properties=""Excel 12.0;HDR=YES;IMEX=1"""
                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb
                    defaultConnectionString &= ";Extended Properties=""text;HDR=Yes;FMT=Delimited"""
            End Select
            Return GetCachedProvider(OleDbProviderName, providerID, providerType, DbProviderClassType.OleDb, defaultConnectionString)
        End Function

        Private Shared Function FileProviderType(extendedProperties As String, dbf As DbProviderType, excel As DbProviderType, csv As DbProviderType) As DbProviderType
            If String.IsNullOrEmpty(extendedProperties) Then Return DbProviderType.Unknown
            If extendedProperties.IndexOf("dBASE", StringComparison.OrdinalIgnoreCase) >= 0 Then Return dbf
            If extendedProperties.IndexOf("Excel", StringComparison.OrdinalIgnoreCase) >= 0 Then Return excel
            If extendedProperties.IndexOf("text", StringComparison.OrdinalIgnoreCase) >= 0 Then Return csv
            Return DbProviderType.Unknown
        End Function

        ''' <summary>
        ''' A Driver= term wins over a DSN= term. A DSN's type comes from the driver it is
        ''' registered with.
        ''' </summary>
        Private Shared Function GetOdbcProvider(connectionString As String) As DbProvider
            Dim name As String = DbConnectionStrings.GetStringValue(connectionString, "Driver=")
            If Not String.IsNullOrEmpty(name) Then
                Dim providerType As DbProviderType = OdbcDriverType(name)
                If providerType = DbProviderType.Unknown Then Return UnknownProvider
                ' Braces keep a driver name with ';' in one term.
                Dim providerID As String = "Driver={" & name & "}"
                Return GetCachedProvider(OdbcProviderName, providerID, providerType, DbProviderClassType.Odbc, providerID)
            End If
            name = DbConnectionStrings.GetStringValue(connectionString, "DSN=")
            If Not String.IsNullOrEmpty(name) Then
                Dim providerType As DbProviderType = OdbcDriverType(OdbcTools.DsnDriver(name))
                If providerType = DbProviderType.Unknown Then Return UnknownProvider
                Dim providerID As String = "DSN=" & name
                Return GetCachedProvider(OdbcProviderName, providerID, providerType, DbProviderClassType.Dsn, providerID)
            End If
            Return UnknownProvider
        End Function

        Private Shared Function OdbcDriverType(driverName As String) As DbProviderType
            If String.IsNullOrEmpty(driverName) Then Return DbProviderType.Unknown
            Dim names = If(driverName.IndexOf("DataDirect", StringComparison.OrdinalIgnoreCase) >= 0, DataDirectNames, OdbcNames)
            For Each item In names
                If driverName.IndexOf(item.Name, StringComparison.OrdinalIgnoreCase) >= 0 Then Return item.ProviderType
            Next
            Return DbProviderType.Unknown
        End Function

        Private Shared Function GetCachedProvider(providerName As String, providerID As String, providerType As DbProviderType,
                                                  providerClassType As DbProviderClassType, defaultConnectionString As String) As DbProvider
            Dim key As String = providerType.ToString() & "|" & providerID
            SyncLock ProvidersLock
                Dim provider As DbProvider = Nothing
                If Not Providers.TryGetValue(key, provider) Then
                    provider = New DbProvider(providerName, providerID, providerType, providerClassType, defaultConnectionString)
                    Providers.Add(key, provider)
                End If
                Return provider
            End SyncLock
        End Function

    End Class

End Namespace
