' Lists value kinds for output formatting; Unknown is member zero, and DateTimeUnknown is a
' separate last member.
Namespace Data.Converters.Output

Friend Enum OutputFormatType

    Unknown

    [String]

    [Default]

    DateTime

    [Date]

    Time

    TimeSpan

    DateTimeOffset

    [Double]

    [Integer]

    Currency

    [Boolean]

    Binary

    Guid

    [Object]

    DateTimeUnknown

End Enum

End Namespace
