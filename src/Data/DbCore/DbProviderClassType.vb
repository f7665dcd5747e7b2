' Provider families, with NotInitialized at zero, kept apart from Unknown.
Namespace Data.DbCore

Friend Enum DbProviderClassType

    NotInitialized

    Unknown

    Net

    OleDb

    Odbc

    Dsn

    Web

    Text

End Enum

End Namespace
