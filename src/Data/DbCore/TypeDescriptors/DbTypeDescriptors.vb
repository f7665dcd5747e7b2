Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace Data.DbCore.TypeDescriptors

    ''' <summary>
    ''' The shared descriptor instances: one standard descriptor per DbTypeEx, the named
    ''' descriptors the GetSubclass rules switch to, and one map per server from the type names
    ''' readers report (both SQL names and provider names such as "TimeStampTZ" or "FIXED") to
    ''' descriptors. Names are matched without regard to case.
    ''' </summary>
    Friend NotInheritable Class DbTypeDescriptors

        ''' <summary>
        ''' Removes length, precision and scale, so "timestamp(3) with time zone" is looked up as
        ''' "timestamp with time zone" and "NUMBER(10,2)" as "NUMBER".
        ''' </summary>
        Private Shared ReadOnly FacetsRegex As New Regex("\s*\([^)]*\)", RegexOptions.Compiled)

        ''' <summary>
        ''' Built once, the first time the class is used. Its constructor fills every map, so each
        ''' lookup done through DbTypeDescriptor.GetTypeDescriptor reads this one object.
        ''' </summary>
        Friend Shared ReadOnly Instance As New DbTypeDescriptors

        ''' <summary>
        ''' Each of these is created once, by its property initializer, before the constructor body
        ''' runs. The same objects are then handed out on every lookup, rather than a new one being
        ''' built per column.
        ''' </summary>
        Friend ReadOnly Property BigintOracle As New DbTypeBigintOracle
        Friend ReadOnly Property DateTime0MySql As New DbTypeDateTime0MySql
        Friend ReadOnly Property DateTime0Oracle As New DbTypeDateTime0Oracle
        Friend ReadOnly Property DateTime20SqlServer As New DbTypeDateTime20SqlServer
        Friend ReadOnly Property DateTime3Db2 As New DbTypeDateTime3Db2
        Friend ReadOnly Property DateTime3Oracle As New DbTypeDateTime3Oracle
        Friend ReadOnly Property Time0MySql As New DbTypeTime0MySql
        Friend ReadOnly Property Time0PgSql As New DbTypeTime0PgSql
        Friend ReadOnly Property TimeStamp3PgSql As New DbTypeTimeStamp3PgSql
        Friend ReadOnly Property TimeStampTz3PgSql As New DbTypeTimeStampTz3PgSql

        ''' <summary>
        ''' Indexed by DbTypeEx value.
        ''' </summary>
        Private ReadOnly StandardDescriptors As DbTypeDescriptor()
        ''' <summary>
        ''' Filled by NewMap, one case-insensitive dictionary per server. SqlServerCE is not given
        ''' its own dictionary: it points at the SqlServer dictionary object itself, so any entry
        ''' added to one shows in the other.
        ''' </summary>
        Private ReadOnly ServerTypeMaps As New Dictionary(Of DbServerType, Dictionary(Of String, DbTypeDescriptor))
        ''' <summary>
        ''' The standard descriptors by DbTypeEx name, for names no server map has.
        ''' </summary>
        Private ReadOnly TypeExNames As New Dictionary(Of String, DbTypeDescriptor)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Fills the standard descriptors first, because every Add...Types method below reads them
        ''' through Standard.
        ''' </summary>
        Private Sub New()
            ' Each enum value is used directly as an array index. This holds only while the
            ' DbTypeEx values run from 0 to Length-1 with no gaps; a larger value would throw
            ' IndexOutOfRangeException.
            Dim values = CType([Enum].GetValues(GetType(DbTypeEx)), DbTypeEx())
            ReDim StandardDescriptors(values.Length - 1)
            For Each value In values
                StandardDescriptors(value) = New DbTypeDescriptor(value)
                ' Keys are the enum names, such as "Int32" or "AnsiString". The indexer is used,
                ' so if two names share a value, both keys point to the same descriptor.
                TypeExNames(value.ToString()) = StandardDescriptors(value)
            Next
            ' Each call creates and fills only its own server's map. Their order does not matter,
            ' but all of them must run after the loop above.
            AddSqlServerTypes()
            AddPostgreSqlTypes()
            AddMySqlTypes()
            AddOracleTypes()
            AddDb2Types()
            AddNuoDbTypes()
            AddSQLiteTypes()
            AddSnowflakeTypes()
            ' SQL Server Compact reports the SQL Server names.
            ServerTypeMaps(DbServerType.SqlServerCE) = ServerTypeMaps(DbServerType.SqlServer)
        End Sub

        ''' <summary>
        ''' The descriptor of a plain type with no server-specific rule.
        ''' </summary>
        Friend Function Standard(dbType As DbType) As DbTypeDescriptor
            ' Converts the System.Data.DbType with GetDbTypeEx and then indexes the array. The
            ' result is the same shared object the server maps use for that type.
            Return StandardDescriptors(dbType.GetDbTypeEx())
        End Function

        ''' <summary>
        ''' Returns the shared standard instance. For example, SQL Server "int", PostgreSQL "int4"
        ''' and NuoDB "integer" all resolve to one Int32 descriptor object.
        ''' </summary>
        Private Function Standard(dbType As DbTypeEx) As DbTypeDescriptor
            Return StandardDescriptors(dbType)
        End Function

        ''' <summary>
        ''' Looks the name up in the server's map, first as given and then without its
        ''' parenthesised facets. A name that is not there but is a DbTypeEx name ("String",
        ''' "Int32", "DateTime") gives the standard descriptor of that type; anything else the
        ''' Object descriptor.
        ''' </summary>
        Friend Function GetDescriptor(dataType As String, serverType As DbServerType) As DbTypeDescriptor
            ' Nothing, "" and all-blank names return the Object descriptor without looking at any
            ' map.
            If String.IsNullOrWhiteSpace(dataType) Then Return Standard(DbTypeEx.Object)
            ' Only the outer spaces are removed. Inner spacing must match the map exactly, so
            ' "double  precision" with two spaces finds nothing in the PostgreSQL map.
            dataType = dataType.Trim()
            Dim map As Dictionary(Of String, DbTypeDescriptor) = Nothing
            Dim result As DbTypeDescriptor = Nothing
            ' A server with no registered map skips straight to the DbTypeEx-name lookup.
            If ServerTypeMaps.TryGetValue(serverType, map) Then
                ' The exact name wins over any DbTypeEx name. On Oracle, "Decimal" is an ODP.NET
                ' name in the map, so it gives DbTypeNumberOracle and not the standard Decimal
                ' descriptor.
                If map.TryGetValue(dataType, result) Then Return result
                ' Needs a "(" after the first character. On SQL Server, "varchar(max)" misses the
                ' first lookup, becomes "varchar" here, and returns the AnsiString descriptor.
                ' Facets are stripped only for the server map, not for the enum names.
                If dataType.IndexOf("("c) > 0 AndAlso map.TryGetValue(FacetsRegex.Replace(dataType, ""), result) Then Return result
            End If
            ' Reached when the server map has no match. For example, "Int32" on Oracle returns the
            ' standard Int32 descriptor, whereas "Int32(4)" falls through to Object.
            If TypeExNames.TryGetValue(dataType, result) Then Return result
            Return Standard(DbTypeEx.Object)
        End Function

        ''' <summary>
        ''' Registers the map before any entry is added. Calling it twice for one server replaces
        ''' the earlier map.
        ''' </summary>
        Private Function NewMap(serverType As DbServerType) As Dictionary(Of String, DbTypeDescriptor)
            Dim map As New Dictionary(Of String, DbTypeDescriptor)(StringComparer.OrdinalIgnoreCase)
            ServerTypeMaps(serverType) = map
            Return map
        End Function

        ''' <summary>
        ''' Uses the indexer rather than Dictionary.Add. A repeated name therefore keeps the last
        ''' descriptor given instead of throwing.
        ''' </summary>
        Private Shared Sub Add(map As Dictionary(Of String, DbTypeDescriptor), descriptor As DbTypeDescriptor, ParamArray names As String())
            For Each dataType As String In names
                map(dataType) = descriptor
            Next
        End Sub

        Private Sub AddSqlServerTypes()
            Dim map = NewMap(DbServerType.SqlServer)
            ' "udt" and "sysname" are read as Unicode strings, like nvarchar.
            Add(map, Standard(DbTypeEx.String), "nvarchar", "nchar", "ntext", "sysname", "udt")
            Add(map, Standard(DbTypeEx.AnsiString), "varchar", "char", "text")
            Add(map, Standard(DbTypeEx.Boolean), "bit")
            Add(map, Standard(DbTypeEx.Byte), "tinyint")
            Add(map, Standard(DbTypeEx.Int16), "smallint")
            Add(map, Standard(DbTypeEx.Int32), "int", "integer")
            Add(map, Standard(DbTypeEx.Int64), "bigint")
            Add(map, Standard(DbTypeEx.Single), "real")
            Add(map, Standard(DbTypeEx.Double), "float")
            ' money and smallmoney share the standard Decimal descriptor.
            Add(map, Standard(DbTypeEx.Decimal), "decimal", "numeric", "money", "smallmoney")
            Add(map, Standard(DbTypeEx.Guid), "uniqueidentifier")
            ' Each New here makes a descriptor owned by this map alone. Names listed together in
            ' one call share that one instance.
            Add(map, New DbTypeDateSqlServer, "date")
            Add(map, New DbTypeTime0SqlServer, "time")
            Add(map, New DbTypeDateTimeSqlServer, "datetime", "smalldatetime")
            Add(map, New DbTypeDateTime2SqlServer, "datetime2")
            Add(map, New DbTypeDateTimeOffsetSqlServer, "datetimeoffset")
            Add(map, New DbTypeBinarySqlServer, "binary", "varbinary", "image")
            Add(map, New DbTypeTimestampSqlServer, "timestamp", "rowversion")
            Add(map, New DbTypeGeoSqlServer, "geography", "geometry")
            Add(map, New DbTypeHierarchyIdSqlServer, "hierarchyid")
            Add(map, New DbTypeSqlVariantSqlServer, "sql_variant")
            Add(map, New DbTypeXml, "xml")
            ' table and cursor columns get DbTypeUnsupported instead of falling back to Object.
            Add(map, New DbTypeUnsupported, "table", "cursor")
        End Sub

        Private Sub AddPostgreSqlTypes()
            Dim map = NewMap(DbServerType.PostgreSQL)
            Add(map, Standard(DbTypeEx.String), "text", "name", "citext")
            ' varchar gets its own PostgreSQL descriptor, while "text" above uses the plain String
            ' one.
            Add(map, New DbTypeVarcharPgSql, "character varying", "varchar")
            Add(map, New DbTypeCharPgSql, "character", "char", "bpchar")
            Add(map, New DbTypeEnumPgSql, "enum")
            Add(map, Standard(DbTypeEx.Boolean), "boolean", "bool")
            Add(map, Standard(DbTypeEx.Int16), "smallint", "int2", "smallserial")
            Add(map, Standard(DbTypeEx.Int32), "integer", "int", "int4", "serial")
            Add(map, Standard(DbTypeEx.Int64), "bigint", "int8", "bigserial")
            Add(map, Standard(DbTypeEx.Single), "real", "float4")
            Add(map, Standard(DbTypeEx.Double), "double precision", "float8")
            Add(map, Standard(DbTypeEx.Decimal), "numeric", "decimal")
            Add(map, New DbTypeMoneyPgSql, "money")
            Add(map, Standard(DbTypeEx.Guid), "uuid")
            Add(map, Standard(DbTypeEx.Date), "date")
            Add(map, New DbTypeTimeStampPgSql, "timestamp", "timestamp without time zone")
            Add(map, New DbTypeTimeStampTzPgSql, "timestamptz", "timestamp with time zone")
            Add(map, New DbTypeTimePgSql, "time", "time without time zone")
            Add(map, New DbTypeTimeTzPgSql, "timetz", "time with time zone")
            Add(map, New DbTypeIntervalPgSql, "interval")
            Add(map, New DbTypeBitPgSql, "bit")
            Add(map, New DbTypeVarBitPgSql, "bit varying", "varbit")
            ' json and jsonb are two separate instances, each built with its own type name.
            Add(map, New DbTypeJsonPgSql("json"), "json")
            Add(map, New DbTypeJsonPgSql("jsonb"), "jsonb")
            Add(map, New DbTypeXmlPgSql, "xml")
            Add(map, New DbTypeCidrPgSql, "cidr")
            Add(map, New DbTypeInetPgSql, "inet")
            Add(map, New DbTypeMacaddrPgSql, "macaddr", "macaddr8")
            ' One instance per name, nine in all, each created with its own geometric type name.
            For Each geoType In {"point", "line", "lseg", "box", "path", "polygon", "circle", "geometry", "geography"}
                Add(map, New DbTypeGeoPgSql(geoType), geoType)
            Next
            ' bytea uses the general binary descriptor, not a PostgreSQL-specific one.
            Add(map, New DbTypeBinary, "bytea")
            Add(map, New DbTypeCursorPgSql, "refcursor")
        End Sub

        Private Sub AddMySqlTypes()
            Dim map = NewMap(DbServerType.MySQL)
            Add(map, Standard(DbTypeEx.String), "varchar", "char", "text", "tinytext", "mediumtext", "longtext", "enum", "set")
            ' tinyint gets its own MySQL descriptor rather than the standard Byte one, while bool
            ' and boolean below map to plain Boolean.
            Add(map, New DbTypeTinyIntMySql, "tinyint")
            Add(map, Standard(DbTypeEx.Boolean), "bool", "boolean")
            Add(map, Standard(DbTypeEx.Int16), "smallint")
            Add(map, Standard(DbTypeEx.Int32), "int", "integer", "mediumint", "year")
            Add(map, Standard(DbTypeEx.Int64), "bigint")
            Add(map, Standard(DbTypeEx.Single), "float")
            Add(map, Standard(DbTypeEx.Double), "double", "real")
            Add(map, Standard(DbTypeEx.Decimal), "decimal", "numeric")
            Add(map, New DbTypeBitMySql, "bit")
            Add(map, Standard(DbTypeEx.Date), "date")
            Add(map, New DbTypeTimeMySql, "time")
            ' datetime and timestamp share one instance.
            Add(map, New DbTypeDateTimeMySql, "datetime", "timestamp")
            Add(map, New DbTypeJsonMySql, "json")
            Add(map, Standard(DbTypeEx.Guid), "uuid", "uniqueidentifier")
            Add(map, New DbTypeBinary, "binary", "varbinary", "blob", "tinyblob", "mediumblob", "longblob")
            ' The format string wraps the value in ST_GeomFromText, as the {0} convention of
            ' DbTypeDescriptor describes. All nine spatial names share this single instance.
            Add(map, New DbTypeGeoMySql("ST_GeomFromText({0})"), "geometry", "point", "linestring", "polygon", "multipoint",
                "multilinestring", "multipolygon", "geometrycollection", "geomcollection")
            ' sql_variant is left as Object, so values stay as the reader returns them.
            Add(map, Standard(DbTypeEx.Object), "sql_variant")
        End Sub

        Private Sub AddOracleTypes()
            ' The second name of each pair is the one ODP.NET readers report.
            Dim map = NewMap(DbServerType.Oracle)
            ' Keys ignore case, so "NCLOB" and "NClob" are one key; the second assignment stores
            ' the same descriptor again.
            Add(map, Standard(DbTypeEx.String), "VARCHAR2", "NVARCHAR2", "VARCHAR", "CHAR", "NCHAR", "CLOB", "NCLOB", "NClob")
            ' The SQL name NUMBER and the ODP.NET name Decimal share one instance.
            Add(map, New DbTypeNumberOracle, "NUMBER", "Decimal")
            Add(map, New DbTypeFloatOracle, "FLOAT")
            Add(map, Standard(DbTypeEx.Double), "BINARY_DOUBLE", "BinaryDouble", "BINARY_FLOAT", "BinaryFloat")
            Add(map, Standard(DbTypeEx.Boolean), "BOOLEAN")
            Add(map, New DbTypeDateOracle, "DATE")
            ' Plain TIMESTAMP and the local-time-zone names share one descriptor. Only TIMESTAMP
            ' WITH TIME ZONE gets the offset descriptor below.
            Add(map, New DbTypeDateTimeOracle, "TIMESTAMP", "TIMESTAMP WITH LOCAL TIME ZONE", "TimeStampLTZ")
            Add(map, New DbTypeDateTimeOffsetOracle, "TIMESTAMP WITH TIME ZONE", "TimeStampTZ")
            Add(map, New DbTypeIntervalDSOracle, "INTERVAL DAY TO SECOND", "IntervalDS")
            Add(map, New DbTypeIntervalYMOracle, "INTERVAL YEAR TO MONTH", "IntervalYM")
            ' RAW and BLOB use the general binary descriptor, while LONG RAW has its own.
            Add(map, New DbTypeBinary, "RAW", "BLOB")
            Add(map, New DbTypeLongOracle, "LONG")
            Add(map, New DbTypeLongRawOracle, "LONG RAW", "LongRaw")
            Add(map, New DbTypeXmlOracle, "XMLTYPE", "OPAQUE/XMLTYPE")
            Add(map, New DbTypeRowIdOracle, "ROWID", "UROWID")
            Add(map, New DbTypeRefCursorOracle, "REF CURSOR", "RefCursor")
            Add(map, New DbTypeUnsupported, "BFILE")
        End Sub

        Private Sub AddDb2Types()
            Dim map = NewMap(DbServerType.DB2)
            ' All DB2 character and graphic names, including the LONG forms, read as plain
            ' strings.
            Add(map, Standard(DbTypeEx.String), "VARCHAR", "CHARACTER", "CHAR", "VARGRAPHIC", "GRAPHIC", "LONG VARCHAR", "LONG VARGRAPHIC")
            Add(map, New DbTypeBooleanDb2, "BOOLEAN")
            Add(map, Standard(DbTypeEx.Int16), "SMALLINT")
            Add(map, Standard(DbTypeEx.Int32), "INTEGER", "INT")
            Add(map, Standard(DbTypeEx.Int64), "BIGINT")
            Add(map, Standard(DbTypeEx.Single), "REAL")
            Add(map, Standard(DbTypeEx.Double), "DOUBLE", "FLOAT")
            ' DECIMAL and NUMERIC share a DB2-specific instance, while DECFLOAT has its own.
            Add(map, New DbTypeDecimalDb2, "DECIMAL", "NUMERIC")
            Add(map, New DbTypeDecfloatDb2, "DECFLOAT")
            Add(map, Standard(DbTypeEx.Date), "DATE")
            Add(map, Standard(DbTypeEx.Time), "TIME")
            Add(map, New DbTypeDateTimeDb2, "TIMESTAMP")
            Add(map, New DbTypeBinary, "BINARY", "VARBINARY")
            ' BLOB, CLOB and DBCLOB each get their own DB2 descriptor, while BINARY and VARBINARY
            ' use the general binary one.
            Add(map, New DbTypeBlobDb2, "BLOB")
            Add(map, New DbTypeClobDb2, "CLOB")
            Add(map, New DbTypeDbclobDb2, "DBCLOB")
            Add(map, New DbTypeXmlDb2, "XML")
            Add(map, New DbTypeUnsupported, "DATALINK")
        End Sub

        Private Sub AddNuoDbTypes()
            Dim map = NewMap(DbServerType.NuoDB)
            Add(map, Standard(DbTypeEx.String), "string", "varchar", "nvarchar", "char", "nchar", "text", "clob", "enum")
            Add(map, Standard(DbTypeEx.Boolean), "boolean")
            Add(map, Standard(DbTypeEx.Int16), "smallint")
            Add(map, Standard(DbTypeEx.Int32), "integer", "int")
            Add(map, Standard(DbTypeEx.Int64), "bigint")
            Add(map, Standard(DbTypeEx.Double), "double", "float")
            Add(map, Standard(DbTypeEx.Decimal), "decimal", "numeric", "number")
            Add(map, Standard(DbTypeEx.Date), "date")
            Add(map, New DbTypeTimeNuoDB, "time")
            ' timestamp uses the standard DateTime descriptor, while time has a NuoDB-specific
            ' one.
            Add(map, Standard(DbTypeEx.DateTime), "timestamp")
            Add(map, New DbTypeBinaryNuoDB, "blob", "binary", "binary varying", "varbinary")
        End Sub

        Private Sub AddSQLiteTypes()
            Dim map = NewMap(DbServerType.SQLite)
            ' sql_variant, rowversion and hierarchyid are read as text on SQLite.
            Add(map, Standard(DbTypeEx.String), "text", "varchar", "nvarchar", "char", "nchar", "clob", "sql_variant", "rowversion", "hierarchyid")
            Add(map, Standard(DbTypeEx.Boolean), "boolean", "bool", "bit")
            Add(map, Standard(DbTypeEx.Byte), "tinyint")
            ' smallint maps to Int32 here, not Int16.
            Add(map, Standard(DbTypeEx.Int32), "smallint", "int")
            ' An SQLite INTEGER holds 64 bits.
            Add(map, Standard(DbTypeEx.Int64), "integer", "bigint")
            Add(map, Standard(DbTypeEx.Double), "real", "double", "float")
            ' decimal, numeric, money and number share one SQLite-specific instance.
            Add(map, New DbTypeDecimalSQLite, "decimal", "numeric", "money", "number")
            Add(map, New DbTypeGuidSQLite, "guid", "uniqueidentifier")
            Add(map, New DbTypeDateSQLite, "date", "smalldate")
            Add(map, Standard(DbTypeEx.Time), "time")
            Add(map, New DbTypeDateTimeSQLite, "datetime", "smalldatetime", "timestamp", "datetime2")
            Add(map, Standard(DbTypeEx.DateTimeOffset), "datetimeoffset")
            Add(map, New DbTypeBinarySQLite, "blob", "binary", "varbinary")
            ' "any" keeps values as the reader returns them.
            Add(map, Standard(DbTypeEx.Object), "any")
        End Sub

        Private Sub AddSnowflakeTypes()
            ' FIXED, REAL and TEXT are the names the Snowflake .NET reader reports, TYPE_* the
            ' ODBC ones.
            Dim map = NewMap(DbServerType.Snowflake)
            ' GEOGRAPHY and GEOMETRY are read as plain strings on Snowflake.
            Add(map, Standard(DbTypeEx.String), "TEXT", "VARCHAR", "STRING", "CHAR", "CHARACTER", "GEOGRAPHY", "GEOMETRY")
            Add(map, Standard(DbTypeEx.Boolean), "BOOLEAN")
            Add(map, Standard(DbTypeEx.Byte), "TINYINT")
            Add(map, Standard(DbTypeEx.Int16), "SMALLINT")
            Add(map, Standard(DbTypeEx.Int32), "INT", "INTEGER")
            Add(map, Standard(DbTypeEx.Int64), "BIGINT")
            ' REAL maps to Double here, whereas on SQL Server, MySQL's float and PostgreSQL "real"
            ' it maps to Single.
            Add(map, Standard(DbTypeEx.Double), "REAL", "FLOAT", "FLOAT4", "FLOAT8", "DOUBLE", "DOUBLE PRECISION")
            ' FIXED, the reader's name, shares one instance with NUMBER, DECIMAL and NUMERIC.
            Add(map, New DbTypeNumberSnowflake, "FIXED", "NUMBER", "DECIMAL", "NUMERIC")
            Add(map, Standard(DbTypeEx.Date), "DATE", "TYPE_DATE")
            Add(map, New DbTypeTimeSnowflake, "TIME", "TYPE_TIME")
            ' TIMESTAMP, TIMESTAMP_NTZ, DATETIME and the ODBC name share one descriptor. The LTZ
            ' and TZ forms each have their own.
            Add(map, New DbTypeTimeStampSnowflake, "TIMESTAMP", "TIMESTAMP_NTZ", "DATETIME", "TYPE_TIMESTAMP")
            Add(map, New DbTypeTimeStampLtzSnowflake, "TIMESTAMP_LTZ")
            Add(map, New DbTypeTimeStampTzSnowflake, "TIMESTAMP_TZ")
            Add(map, New DbTypeBinary, "BINARY", "VARBINARY")
            ' ARRAY, OBJECT and VARIANT each get a separate Snowflake descriptor.
            Add(map, New DbTypeArraySnowflake, "ARRAY")
            Add(map, New DbTypeObjectSnowflake, "OBJECT")
            Add(map, New DbTypeVariantSnowflake, "VARIANT")
        End Sub

    End Class

End Namespace
