' Concrete provider choices, each member joining a database or file format such as SQL Server,
' Oracle, Excel or CSV with an access route such as .NET, OLE DB or ODBC.
Namespace Data.DbCore

Friend Enum DbProviderType

    ''' <summary>
    ''' Member zero, so an unset provider reads as NotInitialized rather than Unknown.
    ''' </summary>
    NotInitialized

    Unknown

    SqlServerNet

    SqlServerNetCore

    SqlServerMsOleDbSql

    SqlServerOleDb

    SqlServerOleDb11

    SqlServerOdbc

    SqlServerOdbc11

    SqlServerOdbc13

    SqlServerOdbcDataDirect

    OracleNet

    OracleOleDb

    OracleOleDbMS

    OracleOdbc

    OracleOdbcMS

    OracleOdbcDataDirect

    DB2Net

    DB2OleDb

    DB2OleDbMS

    DB2Odbc

    Db2OdbcDataDirect

    MySqlNet

    MySqlOleDb

    MySqlOdbc

    MySqlOdbcDataDirect

    NuoDbNet

    NuoDbOdbc

    PostgreSqlNet

    PostgreSqlOdbc

    PostgreSqlOdbcDataDirect

    SnowflakeNet

    SnowflakeOdbc

    SqlServerCeNet

    SqlServerCeOleDb

    SQLiteNet

    SQLiteOleDb

    SQLiteOdbc

    VfpOleDb

    DbfJetOleDb

    DbfAceOleDb

    DbfOdbc

    ExcelJetOleDb

    ExcelAceOleDb

    ExcelOdbc

    CsvJetOleDb

    CsvAceOleDb

    CsvOdbc

    GaltarioText

    GaltarioWeb

End Enum

End Namespace
