' Lists output format choices, with Auto as member zero and so the default.
Namespace Data.Converters.Output

Friend Enum OutputDataFormat

    Auto

    TXT

    CSV

    HTM

    XML

    JSON

    ToFiles

End Enum

End Namespace
