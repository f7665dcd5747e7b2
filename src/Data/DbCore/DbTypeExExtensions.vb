' Translates DbTypeEx values to a display name, a System.Data.DbType, a .NET type and a flag that
' is True only for the four string kinds, by indexing parallel arrays with the enum's integer
' value. It also translates .NET types and DbType values back to DbTypeEx. The four
' DbTypeEx-indexed arrays must hold one entry per member in the enum's numeric order; inserting a
' member means inserting an entry at the same position in each, or every later lookup shifts by
' one. A value outside an array's range throws IndexOutOfRangeException. Several members collapse
' onto one DbType or .NET type, so the conversions are not inverses.
Imports System.Runtime.CompilerServices

Namespace Data.DbCore

    Friend Module DbTypeExExtensions

        ''' <summary>
        ''' Entry n is the name Name returns for the member whose value is n; the 51 entries run
        ''' from Untyped to NotSupported, matching the position comments in the arrays below.
        ''' </summary>
        Private ReadOnly Names As String() = {
            DbTypeExNames.Untyped,
            DbTypeExNames.AnsiString,
            DbTypeExNames.AnsiStringFixedLength,
            DbTypeExNames.Binary,
            DbTypeExNames.BitArray,
            DbTypeExNames.Boolean,
            DbTypeExNames.Byte,
            DbTypeExNames.Currency,
            DbTypeExNames.Date,
            DbTypeExNames.DateTime,
            DbTypeExNames.DateTime2,
            DbTypeExNames.DateTimeOffset,
            DbTypeExNames.Decimal,
            DbTypeExNames.Double,
            DbTypeExNames.Duration,
            DbTypeExNames.Guid,
            DbTypeExNames.Image,
            DbTypeExNames.Int16,
            DbTypeExNames.Int32,
            DbTypeExNames.Int64,
            DbTypeExNames.Json,
            DbTypeExNames.Object,
            DbTypeExNames.RefCursor,
            DbTypeExNames.SByte,
            DbTypeExNames.Single,
            DbTypeExNames.Stream,
            DbTypeExNames.String,
            DbTypeExNames.StringFixedLength,
            DbTypeExNames.Time,
            DbTypeExNames.UInt16,
            DbTypeExNames.UInt32,
            DbTypeExNames.UInt64,
            DbTypeExNames.VarNumeric,
            DbTypeExNames.Xml,
            DbTypeExNames.Geography,
            DbTypeExNames.GeographyCollection,
            DbTypeExNames.GeographyLineString,
            DbTypeExNames.GeographyMultiLineString,
            DbTypeExNames.GeographyMultiPoint,
            DbTypeExNames.GeographyMultiPolygon,
            DbTypeExNames.GeographyPoint,
            DbTypeExNames.GeographyPolygon,
            DbTypeExNames.Geometry,
            DbTypeExNames.GeometryCollection,
            DbTypeExNames.GeometryLineString,
            DbTypeExNames.GeometryMultiLineString,
            DbTypeExNames.GeometryMultiPoint,
            DbTypeExNames.GeometryMultiPolygon,
            DbTypeExNames.GeometryPoint,
            DbTypeExNames.GeometryPolygon,
            DbTypeExNames.NotSupported
        }

        ''' <summary>
        ''' Spatial kinds are sent as AnsiString, Duration as Time, and Untyped, RefCursor and
        ''' NotSupported as Object, so GetDbType loses these distinctions. For example, Geography
        ''' gives AnsiString, which GetDbTypeEx(DbType) turns back into AnsiString, not Geography.
        ''' </summary>
        Private ReadOnly DbTypeExToDbType As DbType() = {
            DbType.Object,              'Untyped,
            DbType.AnsiString,          'AnsiString
            DbType.AnsiStringFixedLength,  'AnsiStringFixedLength
            DbType.Binary,              'Binary
            DbType.Binary,              'BitArray
            DbType.Boolean,             'Boolean
            DbType.Byte,                'Byte
            DbType.Currency,            'Currency
            DbType.Date,                'Date
            DbType.DateTime,            'DateTime
            DbType.DateTime2,           'DateTime2
            DbType.DateTimeOffset,      'DateTimeOffset
            DbType.Decimal,             'Decimal
            DbType.Double,              'Double
            DbType.Time,                'Duration
            DbType.Guid,                'Guid
            DbType.Binary,              'Image
            DbType.Int16,               'Int16
            DbType.Int32,               'Int32
            DbType.Int64,               'Int64
            DbType.String,              'Json
            DbType.Object,              'Object
            DbType.Object,              'RefCursor
            DbType.SByte,               'SByte
            DbType.Single,              'Single
            DbType.Binary,              'Stream
            DbType.String,              'String
            DbType.StringFixedLength,   'StringFixedLength
            DbType.Time,                'Time
            DbType.UInt16,              'UInt16
            DbType.UInt32,              'UInt32
            DbType.UInt64,              'UInt64
            DbType.VarNumeric,          'VarNumeric
            DbType.Xml,                 'Xml
            DbType.AnsiString,          'Geography
            DbType.AnsiString,          'GeographyCollection
            DbType.AnsiString,          'GeographyLineString
            DbType.AnsiString,          'GeographyMultiLineString
            DbType.AnsiString,          'GeographyMultiPoint
            DbType.AnsiString,          'GeographyMultiPolygon
            DbType.AnsiString,          'GeographyPoint
            DbType.AnsiString,          'GeographyPolygon
            DbType.AnsiString,          'Geometry
            DbType.AnsiString,          'GeometryCollection
            DbType.AnsiString,          'GeometryLineString
            DbType.AnsiString,          'GeometryMultiLineString
            DbType.AnsiString,          'GeometryMultiPoint
            DbType.AnsiString,          'GeometryMultiPolygon
            DbType.AnsiString,          'GeometryPoint
            DbType.AnsiString,          'GeometryPolygon
            DbType.Object               'NotSupported
        }

        ''' <summary>
        ''' Example: BitArray yields Byte(), and Byte() looked up with GetDbTypeEx(System.Type)
        ''' gives Binary, so the BitArray kind does not survive a round trip even though the
        ''' BitArray class itself maps to BitArray. VarNumeric is read as Double and Currency as
        ''' Decimal.
        ''' </summary>
        Private ReadOnly DbTypeExToType As System.Type() = {
            GetType(Object),            'Untyped,
            GetType(String),            'AnsiString
            GetType(String),            'AnsiStringFixedLength
            GetType(Byte()),            'Binary,
            GetType(Byte()),            'BitArray
            GetType(Boolean),           'Boolean
            GetType(Byte),              'Byte
            GetType(Decimal),           'Currency
            GetType(Date),              'Date
            GetType(Date),              'DateTime
            GetType(Date),              'DateTime2
            GetType(DateTimeOffset),    'DateTimeOffset
            GetType(Decimal),           'Decimal
            GetType(Double),            'Double
            GetType(TimeSpan),          'Duration
            GetType(Guid),              'Guid
            GetType(Byte()),            'Image
            GetType(Int16),             'Int16
            GetType(Int32),             'Int32
            GetType(Int64),             'Int64
            GetType(String),            'Json
            GetType(Object),            'Object
            GetType(Object),            'RefCursor
            GetType(SByte),             'SByte
            GetType(Single),            'Single
            GetType(Byte()),            'Stream
            GetType(String),            'String
            GetType(String),            'StringFixedLength
            GetType(TimeSpan),          'Time
            GetType(UInt16),            'UInt16
            GetType(UInt32),            'UInt32
            GetType(UInt64),            'UInt64
            GetType(Double),            'VarNumeric
            GetType(String),            'Xml
            GetType(String),       'Geography
            GetType(String),       'GeographyCollection
            GetType(String),       'GeographyLineString
            GetType(String),       'GeographyMultiLineString
            GetType(String),       'GeographyMultiPoint
            GetType(String),       'GeographyMultiPolygon
            GetType(String),       'GeographyPoint
            GetType(String),       'GeographyPolygon
            GetType(String),       'Geometry
            GetType(String),       'GeometryCollection
            GetType(String),       'GeometryLineString
            GetType(String),       'GeometryMultiLineString
            GetType(String),       'GeometryMultiPoint
            GetType(String),       'GeometryMultiPolygon
            GetType(String),       'GeometryPoint
            GetType(String),       'GeometryPolygon
            GetType(Object)             'NotSupported
        }


        ''' <summary>
        ''' Indexed by the numeric value of System.Data.DbType, not by DbTypeEx. DbType has no
        ''' member with value 24, so Untyped fills that slot to keep Xml at 25, DateTime2 at 26 and
        ''' DateTimeOffset at 27; for example, DbType.Xml reads index 25 and yields DbTypeEx.Xml.
        ''' </summary>
        Private ReadOnly DbTypeToDbTypeEx As DbTypeEx() = {
            DbTypeEx.AnsiString,
            DbTypeEx.Binary,
            DbTypeEx.Byte,
            DbTypeEx.Boolean,
            DbTypeEx.Currency,
            DbTypeEx.Date,
            DbTypeEx.DateTime,
            DbTypeEx.Decimal,
            DbTypeEx.Double,
            DbTypeEx.Guid,
            DbTypeEx.Int16,
            DbTypeEx.Int32,
            DbTypeEx.Int64,
            DbTypeEx.Object,
            DbTypeEx.SByte,
            DbTypeEx.Single,
            DbTypeEx.String,
            DbTypeEx.Time,
            DbTypeEx.UInt16,
            DbTypeEx.UInt32,
            DbTypeEx.UInt64,
            DbTypeEx.VarNumeric,
            DbTypeEx.AnsiStringFixedLength,
            DbTypeEx.StringFixedLength,
            DbTypeEx.Untyped,
            DbTypeEx.Xml,
            DbTypeEx.DateTime2,
            DbTypeEx.DateTimeOffset
        }

        ''' <summary>
        ''' Built once when the module initializes; neither builder function reads another field, so
        ''' the textual order of these two fields does not matter.
        ''' </summary>
        Private ReadOnly TypeToDbTypeEx As Dictionary(Of System.Type, DbTypeEx) = GetTypeToDbTypeEx()

        ''' <summary>
        ''' One flag per DbTypeEx member, in the same order as Names.
        ''' </summary>
        Private ReadOnly IsLikables As Boolean() = GetIsLikable()

        Private Function GetTypeToDbTypeEx() As Dictionary(Of System.Type, DbTypeEx)
            ' Keys are exact types: a subclass, or any array other than Byte(), is not found, and
            ' GetDbTypeEx falls back to Object.
            Dim result = New Dictionary(Of System.Type, DbTypeEx)

            result(GetType(Byte)) = DbTypeEx.Byte
            result(GetType(SByte)) = DbTypeEx.SByte
            result(GetType(Int16)) = DbTypeEx.Int16
            result(GetType(UInt16)) = DbTypeEx.UInt16
            result(GetType(Int32)) = DbTypeEx.Int32
            result(GetType(UInt32)) = DbTypeEx.UInt32
            result(GetType(Int64)) = DbTypeEx.Int64
            result(GetType(UInt64)) = DbTypeEx.UInt64
            result(GetType(Single)) = DbTypeEx.Single
            result(GetType(Double)) = DbTypeEx.Double
            result(GetType(Decimal)) = DbTypeEx.Decimal
            result(GetType(Boolean)) = DbTypeEx.Boolean
            result(GetType(String)) = DbTypeEx.String
            ' A single character maps to the fixed-length string kind.
            result(GetType(Char)) = DbTypeEx.StringFixedLength
            result(GetType(Guid)) = DbTypeEx.Guid
            ' Date maps to DateTime rather than Date or DateTime2, and TimeSpan to Duration rather
            ' than Time.
            result(GetType(Date)) = DbTypeEx.DateTime
            result(GetType(DateTimeOffset)) = DbTypeEx.DateTimeOffset
            result(GetType(TimeSpan)) = DbTypeEx.Duration
            result(GetType(Byte())) = DbTypeEx.Binary
            result(GetType(System.Collections.BitArray)) = DbTypeEx.BitArray

            ' Nullable(Of T) is a distinct System.Type from T, so each value type needs its own
            ' entry; String and Byte() are reference types and need none.
            result(GetType(Byte?)) = DbTypeEx.Byte
            result(GetType(SByte?)) = DbTypeEx.SByte
            result(GetType(Int16?)) = DbTypeEx.Int16
            result(GetType(UInt16?)) = DbTypeEx.UInt16
            result(GetType(Int32?)) = DbTypeEx.Int32
            result(GetType(UInt32?)) = DbTypeEx.UInt32
            result(GetType(Int64?)) = DbTypeEx.Int64
            result(GetType(UInt64?)) = DbTypeEx.UInt64
            result(GetType(Single?)) = DbTypeEx.Single
            result(GetType(Double?)) = DbTypeEx.Double
            result(GetType(Decimal?)) = DbTypeEx.Decimal
            result(GetType(Boolean?)) = DbTypeEx.Boolean
            result(GetType(Char?)) = DbTypeEx.StringFixedLength
            result(GetType(Guid?)) = DbTypeEx.Guid
            result(GetType(Date?)) = DbTypeEx.DateTime
            result(GetType(DateTimeOffset?)) = DbTypeEx.DateTimeOffset
            result(GetType(TimeSpan?)) = DbTypeEx.Duration

            Return result
        End Function

        ''' <summary>
        ''' Only AnsiString, AnsiStringFixedLength, String and StringFixedLength are True; Json, Xml
        ''' and the spatial kinds are False even though GetNetType reports them as String.
        ''' </summary>
        Private Function GetIsLikable() As Boolean()
            Return {
                False,      'Untyped
                True,       'AnsiString
                True,       'AnsiStringFixedLength
                False,      'Binary
                False,      'BitArray
                False,      'Boolean
                False,      'Byte
                False,      'Currency
                False,      'Date
                False,      'DateTime
                False,      'DateTime2
                False,      'DateTimeOffset
                False,      'Decimal
                False,      'Double
                False,      'Duration
                False,      'Guid
                False,      'Image
                False,      'Int16
                False,      'Int32
                False,      'Int64
                False,      'Json
                False,      'Object
                False,      'RefCursor
                False,      'SByte
                False,      'Single
                False,      'Stream
                True,       'String
                True,       'StringFixedLength
                False,      'Time
                False,      'UInt16
                False,      'UInt32
                False,      'UInt64
                False,      'VarNumeric
                False,      'Xml
                False,      'Geography
                False,      'GeographyCollection
                False,      'GeographyLineString
                False,      'GeographyMultiLineString
                False,      'GeographyMultiPoint
                False,      'GeographyMultiPolygon
                False,      'GeographyPoint
                False,      'GeographyPolygon
                False,      'Geometry
                False,      'GeometryCollection
                False,      'GeometryLineString
                False,      'GeometryMultiLineString
                False,      'GeometryMultiPoint
                False,      'GeometryMultiPolygon
                False,      'GeometryPoint
                False,      'GeometryPolygon
                False       'NotSupported
            }
        End Function

        <Extension>
        Friend Function Name(type As DbTypeEx) As String
            ' The returned name depends on Names staying aligned, position by position, with the
            ' DbTypeEx values.
            Return Names(type)
        End Function

        <Extension>
        Friend Function GetDbType(type As DbTypeEx) As DbType
            ' Example: Duration gives DbType.Time; passing that to GetDbTypeEx(DbType) gives Time,
            ' not Duration.
            Return DbTypeExToDbType(type)
        End Function

        <Extension>
        Friend Function GetNetType(type As DbTypeEx) As System.Type
            ' Spatial kinds come back as String, and Untyped, Object, RefCursor and NotSupported
            ' come back as Object.
            Return DbTypeExToType(type)
        End Function

        <Extension>
        Friend Function IsLikable(type As DbTypeEx) As Boolean
            Return IsLikables(type)
        End Function

        <Extension>
        Friend Function GetDbTypeEx(type As System.Type) As DbTypeEx
            Dim result As DbTypeEx
            ' TryGetValue throws on a Nothing key, so the type must not be Nothing; an unmapped
            ' type is not an error and yields Object.
            If TypeToDbTypeEx.TryGetValue(type, result) Then
                Return result
            Else
                Return DbTypeEx.Object
            End If
        End Function

        <Extension>
        Friend Function GetDbTypeEx(type As DbType) As DbTypeEx
            ' Example: DbType.Date, value 5, yields DbTypeEx.Date; any DbType value above 27 lies
            ' past the array's end and throws.
            Return DbTypeToDbTypeEx(type)
        End Function

    End Module

End Namespace
