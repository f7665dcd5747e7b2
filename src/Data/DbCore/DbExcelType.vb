' Excel-side value types, from Unknown as member zero to a closing NotSupported member.
Namespace Data.DbCore

Friend Enum DbExcelType

    Unknown

    Binary

    [Boolean]

    [Date]

    [DateTime]

    DateTimeOffset

    [Double]

    Guid

    Image

    [Integer]

    [Object]

    [String]

    Time

    NotSupported

End Enum

End Namespace
