' Describes how the program talks to PostgreSQL: which features it supports, the SQL templates it
' fills in, the catalog queries it uses, and how each server type maps to .NET and Excel types.
' The constructor sets every capability flag and format string first and only then calls
' RegisterDataTypes, so the type table is built after the formats are in place.
' GetSpecificDataTypes later uses that table to pick an alternative column projection for non-.NET
' providers. GetSessionPreamble supplies the time-zone statement for a session and caches the
' local default per instance.
Option Strict On
Option Explicit On
Option Infer Off

Imports Galtario.Data


Namespace Data.DbCore

    Friend Class DbServerPostgreSQL
        Inherits DbServer

        ''' <summary>
        ''' Read only inside the constructor, so it has to be set before an instance is created.
        ''' Changing it afterwards does not affect instances that already exist.
        ''' </summary>
        Friend Shared Property DisabledPostgreSQL11 As Boolean

        Friend Sub New()
            '========================================
            'リレーショナルデータベース管理システム
            '========================================
            MyBase.New(DbServerType.PostgreSQL)

            Name = "PostgreSQL"
            DefaultProvider = Nothing
            ' The connection-string fragment placed before a port number, so a port of 5432 is
            ' appended as ";Port=5432".
            PortDelimiter = ";Port="

            IsServerSupported = True
            IsServerRequired = False
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = True
            IsDatabaseDiscoverable = True
            IsFileNameSupported = False
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = True 'UserName=
            IsPasswordSupported = True 'Password=
            IsPasswordRequired = True 'Password=*
            IsCommandTimeoutSupported = True
            IsSqlDB = True 'SQL データベース

            IsStoredProcedureSupported = True
            IsTransactionSupported = True
            IsMultiCommandsSupported = False
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True

            IsSchemaRequired = False
            IsSchemaSupported = True
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False

            ' Identifiers are wrapped in double quotes, which keeps their case in PostgreSQL. For
            ' example, Orders becomes "Orders" rather than being folded to orders.
            ObjectNameFormat = """{0}"""
            ColumnNameFormat = """{0}"""
            ParameterNameFormat = ""

            ' In SQL text, parameters are written with a colon prefix, for example :id. For
            ' commands they are renamed by position, so parameter 1 becomes @P1.
            CodeParameterFormat = ":{0}" 'コマンド パラメータ
            CommandParameterNameFormat = "@P{0}" 'コマンド パラメータの置換

            ' The colon-prefixed parameter syntax is recognised with the pattern and regex shared
            ' with the Oracle definition.
            SqlParameterPattern = OracleParameterPattern
            SqlParameterRegex = OracleParameterRegex

            ' {0} is the function name and {1} its argument list, so a function fn with arguments
            ' 1, 2 gives SELECT * FROM fn(1, 2).
            SelectFunctionFormat = "SELECT * FROM {0}({1})"
            ExecuteProcedureFormat = AnsiCallFormat
            ' With the flag set, procedures are run through SELECT * FROM ... like functions
            ' instead of the ANSI call format. The "PROCEDURE" entry registered below takes
            ' whichever value was chosen here.
            If DisabledPostgreSQL11 Then ExecuteProcedureFormat = SelectFunctionFormat
            ' The ODBC procedure format always stays on the ANSI call format, whatever the flag
            ' says.
            OdbcExecuteProcedureFormat = AnsiCallFormat
            ExecuteFormats.Add("PROCEDURE", ExecuteProcedureFormat)
            ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)

            SelectTopFormat = AnsiSelectTopFormat
            SelectTopSkipFormat = AnsiSelectTopSkipFormat
            OrderByNullFirst = " NULLS FIRST"
            ' {0} is the table, {1} the column and {2} the row limit. Table t, column c and limit
            ' 100 give SELECT DISTINCT c FROM t ORDER BY c LIMIT 100.
            SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"
            ' {0} is the schema, {1} the table and {2} the serial column. pg_get_serial_sequence
            ' resolves the sequence behind that column. currval returns the value that sequence
            ' last produced in the current session, so it fails if the session has not yet drawn a
            ' value from it.
            SelectIdentity = "SELECT currval(pg_get_serial_sequence('{0}.{1}','{2}')) AS LAST_ID" 'シーケンス オブジェクトを求める
            ' The total is written as a SQL line comment, so the generated script stays
            ' executable. A total of 10 gives "-- print Processed 10 total records;".
            PrintTotalFormat = "-- print Processed {0} total records;" & vbNewLine

            GetDatabaseName = "SELECT current_database() AS name"
            ' Template databases are excluded, so only databases that can actually be used are
            ' listed.
            GetDatabases = "SELECT datname FROM pg_database WHERE datistemplate = false"

            ' Joins each parameter to its routine and returns routine_name under the alias
            ' specific_name. Callers can then match parameters on the plain routine name. The
            ' subquery is parenthesised so it can stand in place of a table name.
            InformationSchemaObjectParameters = "(" &
                  "SELECT p.specific_schema, r.routine_name AS specific_name, p.ordinal_position, p.parameter_mode, p.parameter_name, " &
                  "p.data_type, p.character_maximum_length, p.numeric_precision, p.numeric_scale, p.datetime_precision " &
                  "FROM information_schema.parameters p " &
                  "INNER JOIN information_schema.routines r " &
                  "ON r.specific_schema = p.specific_schema " &
                  "AND r.specific_name = p.specific_name" &
                  ")"
            ' Builds one literal parameter row with the same columns as the subquery above. {0} is
            ' the schema, {1} the routine, {2} the ordinal, {3} the parameter name and {4} the
            ' data type, and the mode is fixed to 'in'. 0 + NULL yields a numeric-typed NULL, so
            ' the row still lines up with the numeric size columns.
            InformationSchemaObjectParameterFormatString = " '{0}' as specific_schema, '{1}' as specific_name, {2} as ordinal_position, 'in' as parameter_mode, '{3}' as parameter_name, " &
                  "'{4}' as data_type, 0 + NULL AS character_maximum_length, 0 + NULL AS numeric_precision, 0 + NULL AS numeric_scale, 0 + NULL AS datetime_precision"

            DataTypeNameInt64 = "bigint"
            DataTypeNameDouble = "double precision"
            DataTypeNameDecimal = "decimal"
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Caches the default time-zone statement for this instance. It stays empty until
        ''' GetSessionPreamble is first called without a time zone.
        ''' </summary>
        Private DefaultSessionPreamble As String

        ''' <summary>
        ''' An explicit time zone produces a fresh statement on every call and leaves the cache
        ''' alone. For example, Asia/Tokyo gives SET SESSION TIME ZONE 'Asia/Tokyo'. With no zone
        ''' given, the local IANA zone is looked up once and reused.
        ''' </summary>
        Public Overrides Function GetSessionPreamble(ByVal timeZone As String) As String
            If Not String.IsNullOrEmpty(timeZone) Then Return "SET SESSION TIME ZONE '" & timeZone & "'"
            If String.IsNullOrEmpty(DefaultSessionPreamble) Then DefaultSessionPreamble = "SET SESSION TIME ZONE '" & DbConnectHelper.GetLocalIanaTimeZone() & "'"
            Return DefaultSessionPreamble
        End Function

        ''' <summary>
        ''' Each AddDataType call takes the server type name, the Excel type, the .NET type, a
        ''' declaration format, a column projection, a flag, a literal format and a .NET format
        ''' string. In the declaration format, {1} is the length and {2} and {3} are precision and
        ''' scale. For example, numeric with precision 10 and scale 2 is declared as numeric(10,2).
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            'データ型
            CreateDataTypes()
            ' The flag is set right after the table is created, before any type is added.
            DataTypes.IsDataTypeInLowercase = True

            Dim excel As Boolean = DbDataTypes.IsExcelPlatform

            ' Projects a column as text while keeping its name. For example, a column ts becomes
            ' CAST("ts" AS varchar) AS "ts".
            Dim safeFormat As String = "CAST(""{0}"" AS varchar) AS ""{0}"""

            DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("character varying", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'", CType(Nothing, String))

            DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("character", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'", CType(Nothing, String))

            DataTypes.AddDataType("name", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))

            DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}", CType(Nothing, String))

            ' The "G" format writes numbers with no grouping separators, so they can be pasted
            ' directly into the {0} literal.
            DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("oid", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

            DataTypes.AddDataType("serial", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("smallserial", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("bigserial", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

            DataTypes.AddDataType("double precision", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")

            DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
            Dim money As DbDataTypeProperties = DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, "{0}", """{0}""", True, "{0}", "G")
            ' Money output depends on the server's currency settings. The alternative projection
            ' therefore casts through numeric before varchar, for example CAST(CAST("price" AS
            ' numeric) AS varchar) AS "price". This alternative is attached on every platform, not
            ' only for Excel.
            money.SafeDataType = money.Clone("CAST(CAST(""{0}"" AS numeric) AS varchar) AS ""{0}""")

            ' Unlike p3 and p6, p0 and p1 get no alternative projection. Their values are read as
            ' the mapped .NET time type.
            Dim p0 As DbDataTypeProperties = DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'ffffff")
            Dim p1 As DbDataTypeProperties = DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")
            Dim p3 As DbDataTypeProperties = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fff")
            Dim p6 As DbDataTypeProperties = DataTypes.AddDataType("time(6)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'ffffff")
            p3.SafeDataType = p3.Clone(safeFormat)
            p6.SafeDataType = p6.Clone(safeFormat)
            ' Precisions with no entry of their own borrow the next wider pattern. time(1) and
            ' time(2) use three fractional digits, and time(4) and time(5) use six. A time(2)
            ' value of 12:34:56.789 is therefore written as '12:34:56.789', and the server rounds
            ' it. These aliases are added after the alternative projections are set on p3 and p6.
            DataTypes.AddDataType("time(1)", p3)
            DataTypes.AddDataType("time(2)", p3)
            DataTypes.AddDataType("time(4)", p6)
            DataTypes.AddDataType("time(5)", p6)
            ' The long form without time zone reuses the same entries as the short time names. p0
            ' keeps the declaration format with precision.
            DataTypes.AddDataType("time without time zone", p0)
            DataTypes.AddDataType("time without time zone(0)", p1)
            DataTypes.AddDataType("time without time zone(1)", p3)
            DataTypes.AddDataType("time without time zone(2)", p3)
            DataTypes.AddDataType("time without time zone(3)", p3)
            DataTypes.AddDataType("time without time zone(4)", p6)
            DataTypes.AddDataType("time without time zone(5)", p6)
            DataTypes.AddDataType("time without time zone(6)", p6)
            ' Time with a time zone has no matching .NET time type, so it is handled as plain
            ' text.
            Dim timeTz As DbDataTypeProperties = DataTypes.AddDataType("time with time zone", DbExcelType.String, DbTypeEx.String, "{0}({2})", """{0}""", True, "'{0}'", CType(Nothing, String))

            DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")

            ' In the fixed .NET patterns, ffffff gives microseconds and fff gives milliseconds.
            ' These match PostgreSQL's six and three fractional digits.
            Dim t0 As DbDataTypeProperties = DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
            Dim t1 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
            Dim t3 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
            Dim t6 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(6)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
            ' Of the plain timestamps, only the six-digit entry gets a text projection, and only
            ' when running on the Excel platform. timestamp(4) and timestamp(5) are registered
            ' after this assignment.
            If excel Then t6.ExcelDataType = t6.Clone(safeFormat)
            DataTypes.AddDataType("timestamp(1)", t3)
            DataTypes.AddDataType("timestamp(2)", t3)
            DataTypes.AddDataType("timestamp(4)", t6)
            DataTypes.AddDataType("timestamp(5)", t6)
            DataTypes.AddDataType("timestamp without time zone", t0)
            DataTypes.AddDataType("timestamp without time zone(0)", t1)
            DataTypes.AddDataType("timestamp without time zone(1)", t3)
            DataTypes.AddDataType("timestamp without time zone(2)", t3)
            DataTypes.AddDataType("timestamp without time zone(3)", t3)
            DataTypes.AddDataType("timestamp without time zone(4)", t6)
            DataTypes.AddDataType("timestamp without time zone(5)", t6)
            DataTypes.AddDataType("timestamp without time zone(6)", t6)
            ' zzz writes the offset as +09:00, which PostgreSQL accepts in a timestamptz literal.
            Dim tz0 As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
            Dim tz1 As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
            Dim tz3 As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
            Dim tz6 As DbDataTypeProperties = DataTypes.AddDataType("timestamp with time zone(6)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
            ' On the Excel platform, every timestamp-with-time-zone entry is read as text, so the
            ' offset is not lost. The tz3 and tz6 aliases below are added afterwards.
            If excel Then tz0.ExcelDataType = tz0.Clone(safeFormat)
            If excel Then tz1.ExcelDataType = tz1.Clone(safeFormat)
            If excel Then tz3.ExcelDataType = tz3.Clone(safeFormat)
            If excel Then tz6.ExcelDataType = tz6.Clone(safeFormat)
            DataTypes.AddDataType("timestamp with time zone(1)", tz3)
            DataTypes.AddDataType("timestamp with time zone(2)", tz3)
            DataTypes.AddDataType("timestamp with time zone(4)", tz6)
            DataTypes.AddDataType("timestamp with time zone(5)", tz6)

            DataTypes.AddDataType("unknown", DbExcelType.Object, DbTypeEx.Object, "{0}", """{0}""", True, "{0}", CType(Nothing, String))
            ' A cursor has no column projection and no literal form, so it cannot be selected or
            ' written as a value.
            DataTypes.AddDataType("refcursor", DbExcelType.String, DbTypeEx.String, "{0}", CType(Nothing, String), False, CType(Nothing, String), CType(Nothing, String))
            DataTypes.AddDataType("enum", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))

            Dim uuid As DbDataTypeProperties = DataTypes.AddDataType("uuid", DbExcelType.Guid, DbTypeEx.Guid, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            Dim cidr As DbDataTypeProperties = DataTypes.AddDataType("cidr", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))
            Dim inet As DbDataTypeProperties = DataTypes.AddDataType("inet", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))
            Dim macaddr As DbDataTypeProperties = DataTypes.AddDataType("macaddr", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))
            ' These types are read as text only on the Excel platform. On other platforms, uuid
            ' keeps its Guid mapping.
            If excel Then uuid.ExcelDataType = uuid.Clone(safeFormat)
            If excel Then cidr.ExcelDataType = cidr.Clone(safeFormat)
            If excel Then inet.ExcelDataType = inet.Clone(safeFormat)
            If excel Then macaddr.ExcelDataType = macaddr.Clone(safeFormat)

            ' Interval uses the text cast as its normal column projection, so it is read as
            ' varchar on every platform and provider.
            Dim interval As DbDataTypeProperties = DataTypes.AddDataType("interval", DbExcelType.String, DbTypeEx.String, "{0}", safeFormat, True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("bit", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("bit varying", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("box", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("circle", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("line", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("lseg", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("path", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("point", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("polygon", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("json", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("jsonb", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'", CType(Nothing, String))
            DataTypes.AddDataType("xml", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'", CType(Nothing, String))

            ' The literal uses PostgreSQL's \x hex input form for bytea, so the value filled into
            ' {0} must be hex digits.
            DataTypes.AddDataType("bytea", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, "'\x{0}'", CType(Nothing, String))

            ' Runs last, after all the named types are registered.
            RegisterVariantDataType()
        End Sub

        Protected Friend Overrides Function GetSpecificDataTypes(ByVal provider As DbProvider, ByVal isExcel As Boolean, ByVal p As DbDataTypeProperties, ByVal dataType As String, ByVal maxLength As Long?, ByVal precision As Integer?, ByVal scale As Integer?, ByVal columnDefault As String) As DbDataTypeProperties
            '========================================
            'リレーショナルデータベース管理システム
            '========================================
            If provider.ProviderClassType = DbProviderClassType.Net Then Return p
            ' For any provider other than a .NET one, the Excel projection wins over the safe one.
            ' Types with neither keep their normal entry. For example, money read through ODBC
            ' gets the numeric-to-varchar cast, while through a .NET provider it is returned
            ' unchanged by the check above.
            Dim special As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
            If special Is Nothing Then Return p
            Return special
        End Function

    End Class

End Namespace
