' Status codes for executing database work, with NotInitialized as member zero and Ok as the only
' member named for success; Canceled, PrimaryKeyViolation and AccessViolationException close the
' list.
Namespace Data.DbCore

Friend Enum DbExecuteStatus

    '' DbServer statuses

    NotInitialized

    Ok

    BadConnectionString

    ServerNotFound

    DatabaseNotFound

    LoginNotFound

    SqlError

    GeneralError

    CertificateNotTrusted

    EncryptionNotSupported

    SysNotSupported

    BracketsNotSupported

    ProviderNotInstalled

    NoPermission

    UnknownProviderName

    EmptyConnectionString

    UnhandledException

    PasswordExpired

    Canceled

    '' Non-critical statuses

    PrimaryKeyViolation

    '' DataStudio statuses

    AccessViolationException

End Enum

End Namespace
