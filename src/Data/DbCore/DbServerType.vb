' Target server and file kinds, with NotInitialized as zero and Unknown after it.
Namespace Data.DbCore

Friend Enum DbServerType

    NotInitialized

    Unknown

    SqlServer

    PostgreSQL

    MySQL

    Oracle

    DB2

    NuoDB

    Snowflake

    SqlServerCE

    SQLite

    OData

    DBGate

    Text

    DBF

    FoxPro

    Excel

    CSV

End Enum

End Namespace
