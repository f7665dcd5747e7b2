' Names HTML table node levels, from Root down to Cell.
Namespace Data.Converters.Parsers.HTML

Friend Enum HtmlNodeType

    Root

    Table

    Row

    Cell

End Enum

End Namespace
