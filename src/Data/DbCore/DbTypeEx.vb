' Extended column data types covering the usual scalar, string, temporal and binary kinds plus
' JSON, XML, cursors and spatial types; Untyped is member zero and NotSupported is the last.
Namespace Data.DbCore

Friend Enum DbTypeEx

    Untyped

    AnsiString

    AnsiStringFixedLength

    Binary

    BitArray

    [Boolean]

    [Byte]

    Currency

    [Date]

    DateTime

    DateTime2

    DateTimeOffset

    [Decimal]

    [Double]

    Duration

    Guid

    Image

    Int16

    Int32

    Int64

    Json

    [Object]

    RefCursor

    [SByte]

    [Single]

    Stream

    [String]

    StringFixedLength

    Time

    UInt16

    UInt32

    UInt64

    VarNumeric

    Xml

    ''' <summary>
    ''' Geography and Geometry each open a family of shape-specific members that follows them.
    ''' </summary>
    Geography

    GeographyCollection

    GeographyLineString

    GeographyMultiLineString

    GeographyMultiPoint

    GeographyMultiPolygon

    GeographyPoint

    GeographyPolygon

    Geometry

    GeometryCollection

    GeometryLineString

    GeometryMultiLineString

    GeometryMultiPoint

    GeometryMultiPolygon

    GeometryPoint

    GeometryPolygon

    NotSupported

End Enum

End Namespace
