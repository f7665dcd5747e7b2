' Holds the string names of the DbTypeEx kinds, each value spelled exactly as its identifier.
' DbTypeExExtensions.Name returns these through its Names array, so changing a value changes every
' displayed type name.
Namespace Data.DbCore

    Friend Class DbTypeExNames
        Public Const Untyped = "Untyped"
        Public Const AnsiString = "AnsiString"
        Public Const AnsiStringFixedLength = "AnsiStringFixedLength"
        Public Const Binary = "Binary"
        Public Const BitArray = "BitArray"
        ''' <summary>
        ''' Brackets escape identifiers that are Visual Basic keywords or type names, such as
        ''' Boolean, Date and Object; the string values themselves carry no brackets.
        ''' </summary>
        Public Const [Boolean] = "Boolean"
        Public Const [Byte] = "Byte"
        Public Const Currency = "Currency"
        Public Const [Date] = "Date"
        Public Const [DateTime] = "DateTime"
        Public Const DateTime2 = "DateTime2"
        Public Const DateTimeOffset = "DateTimeOffset"
        Public Const [Decimal] = "Decimal"
        Public Const [Double] = "Double"
        ''' <summary>
        ''' Duration and Time both exist because the .NET type TimeSpan maps to Duration in
        ''' DbTypeExExtensions, while DbType.Time maps back to Time.
        ''' </summary>
        Public Const Duration = "Duration"
        Public Const Guid = "Guid"
        Public Const Image = "Image"
        Public Const Int16 = "Int16"
        Public Const Int32 = "Int32"
        Public Const Int64 = "Int64"
        Public Const Json = "Json"
        Public Const [Object] = "Object"
        Public Const RefCursor = "RefCursor"
        Public Const [SByte] = "SByte"
        Public Const [Single] = "Single"
        Public Const Stream = "Stream"
        Public Const [String] = "String"
        Public Const StringFixedLength = "StringFixedLength"
        Public Const Time = "Time"
        Public Const UInt16 = "UInt16"
        Public Const UInt32 = "UInt32"
        Public Const UInt64 = "UInt64"
        Public Const VarNumeric = "VarNumeric"
        Public Const Xml = "Xml"
        ''' <summary>
        ''' The sixteen spatial names that follow are sent as AnsiString and read as String by
        ''' DbTypeExExtensions.
        ''' </summary>
        Public Const Geography = "Geography"
        Public Const GeographyCollection = "GeographyCollection"
        Public Const GeographyLineString = "GeographyLineString"
        Public Const GeographyMultiLineString = "GeographyMultiLineString"
        Public Const GeographyMultiPoint = "GeographyMultiPoint"
        Public Const GeographyMultiPolygon = "GeographyMultiPolygon"
        Public Const GeographyPoint = "GeographyPoint"
        Public Const GeographyPolygon = "GeographyPolygon"
        Public Const Geometry = "Geometry"
        Public Const GeometryCollection = "GeometryCollection"
        Public Const GeometryLineString = "GeometryLineString"
        Public Const GeometryMultiLineString = "GeometryMultiLineString"
        Public Const GeometryMultiPoint = "GeometryMultiPoint"
        Public Const GeometryMultiPolygon = "GeometryMultiPolygon"
        Public Const GeometryPoint = "GeometryPoint"
        Public Const GeometryPolygon = "GeometryPolygon"
        ''' <summary>
        ''' NotSupported is the last entry of the Names array and maps to DbType.Object and to the
        ''' Object .NET type.
        ''' </summary>
        Public Const NotSupported = "NotSupported"
    End Class

End Namespace
