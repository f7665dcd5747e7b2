' SKELETON: to be written
Namespace Data.Converters.Parsers.JSON
    Friend Class ParserMetadata
    End Class
    Friend Class ColumnData
    End Class
    Friend Class ParserContext
    End Class
End Namespace
