' Lists value types for parsers, with Unknown as member zero.
Namespace Data.Converters.Parsers

Friend Enum DataType

    Unknown

    StringType

    NumberType

    DateTimeType

    IntegerType

    DateType

    TimeType

    BooleanType

End Enum

End Namespace
