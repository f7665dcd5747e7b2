' Names three provider families (.NET, ODBC and OLE DB), with NET as zero.
Namespace Data.DbCore

Friend Enum DbDataProviderType

    NET

    Odbc

    OleDb

End Enum

End Namespace
