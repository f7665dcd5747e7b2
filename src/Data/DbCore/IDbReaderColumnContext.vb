' Per-column reader state: a conversion delegate, which receives this context back, plus date and
' time precision flags.
Namespace Data.DbCore

Friend Interface IDbReaderColumnContext

    Property GetValue As DbReaderValueFunction

    Property DateTimeChecked As Boolean

    Property TimeSpanChecked As Boolean

    Property HasMicroseconds As Boolean

    Property HasMilliseconds As Boolean

End Interface

End Namespace
