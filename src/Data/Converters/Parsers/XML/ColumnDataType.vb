' Column types for XML parsing: unknown, string or date-time only.
Namespace Data.Converters.Parsers.XML

Friend Enum ColumnDataType

    Unknown

    StringType

    DateTimeType

End Enum

End Namespace
