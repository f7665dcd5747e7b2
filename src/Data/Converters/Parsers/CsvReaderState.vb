' Names positions in a CSV file, declared in order from FileStart to FileEnd.
Namespace Data.Converters.Parsers

Friend Enum CsvReaderState

    FileStart

    RowStart

    ColumnStart

    ColumnEnd

    RowEnd

    FileEnd

End Enum

End Namespace
