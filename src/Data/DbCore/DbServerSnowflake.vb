' Describes Snowflake to the shared DbServer machinery. The constructor sets the server, database,
' user and password requirements, quoting, colon-style parameters and function-call templates,
' then builds the type registry. RegisterDataTypes maps Snowflake type names, including TIMESTAMP
' variants at each precision from 0 to 9, to entries. Many of those entries get ExcelDataType or
' SafeDataType variants that convert the value to text with TO_VARCHAR or ST_ASTEXT.
' GetSpecificDataTypes chooses these variants for non-.Net providers, except for NUMBER columns
' with a precision of 15 or less. GetSessionPreamble builds the ALTER SESSION statement that sets
' the output formats and the time zone.
Imports Galtario.Data


Namespace Data.DbCore

    Friend Class DbServerSnowflake
        Inherits DbServer

        ''' <summary>
        ''' Every setting is assigned before RegisterDataTypes, which reads ColumnNameFormat.
        ''' </summary>
        Friend Sub New()
            MyBase.New(DbServerType.Snowflake)

            Me.Name = "Snowflake"

            Me.DefaultProvider = "Snowflake.Data"  '.Net

            Me.PortDelimiter = ","

            ' A server name is required. Databases can be named and listed, a user name is
            ' accepted, a password is mandatory, and command timeouts apply.
            Me.IsServerSupported = True
            Me.IsServerRequired = True

            Me.IsServerNameCaseSensitive = False

            Me.IsDatabaseSupported = True
            Me.IsDatabaseDiscoverable = True
            Me.IsIntegratedSecuritySupported = False
            Me.IsIntegratedSecurityByDefault = False
            Me.IsUserNameSupported = True
            Me.IsPasswordSupported = True
            Me.IsPasswordRequired = True
            Me.IsCommandTimeoutSupported = True

            Me.IsSqlDB = True  'DBMS supports SQL queries
            ' Stored procedures and transactions are supported, but several commands in one batch
            ' are not.
            Me.IsStoredProcedureSupported = True
            Me.IsTransactionSupported = True
            Me.IsMultiCommandsSupported = False
            Me.IsFrameworkSupported = True
            Me.IsQueryListSupported = True
            Me.IsSavingChangesSupported = True

            ' Object names are expected to carry a schema.
            Me.IsSchemaRequired = True
            Me.IsSchemaSupported = True

            'https://docs.snowflake.com/en/sql-reference/identifiers-syntax.html
            Me.IsDatabaseObjectInUppercase = False
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            ' Unquoted Snowflake identifiers resolve in upper case, but these formats always quote
            ' names, so they are matched exactly as written, for example "orders" rather than
            ' ORDERS.
            Me.ObjectNameFormat = """{0}"""
            Me.ColumnNameFormat = """{0}"""
            'ParameterNameFormat does not apply to Snowflake
            Me.ParameterNameFormat = ""
            ' A code parameter id is written :id, so the Oracle colon pattern and regex are the
            ' ones that find parameters in query text.
            Me.CodeParameterFormat = ":{0}"
            'parameters of .Net are anonymous
            Me.CommandParameterNameFormat = "@P{0}"

            Me.SqlParameterPattern = OracleParameterPattern
            Me.SqlParameterRegex = DbServer.OracleParameterRegex

            ' With name f and arguments 1, 2 the query is SELECT * FROM TABLE(f(1, 2)), which
            ' reads a table function's rows as a result set.
            Me.SelectFunctionFormat = "SELECT * FROM TABLE({0}({1}))"

            Me.ExecuteProcedureFormat = AnsiCallFormat
            ' Add stores the string the property holds at that moment, so SelectFunctionFormat
            ' must already be set here, and any later reassignment would not reach ExecuteFormats.
            Me.ExecuteFormats.Add("FUNCTION", Me.SelectFunctionFormat)

            Me.SelectTopFormat = AnsiSelectTopFormat

            ' Table t, column c and 100 give SELECT DISTINCT c FROM t ORDER BY c LIMIT 100.
            Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

            Me.GetDatabaseName = "SELECT CURRENT_DATABASE() AS NAME"
            ' Lists databases through the INFORMATION_SCHEMA of SNOWFLAKE_SAMPLE_DATA, ordered by
            ' name.
            Me.GetDatabases = "SELECT DATABASE_NAME FROM SNOWFLAKE_SAMPLE_DATA.INFORMATION_SCHEMA.DATABASES ORDER BY DATABASE_NAME"

            ' number serves both Int64 and Decimal, and float serves Double, and all three are
            ' registered below.
            Me.DataTypeNameInt64 = "number"
            Me.DataTypeNameDouble = "float"
            Me.DataTypeNameDecimal = "number"

            Me.RegisterDataTypes()

        End Sub

        ''' <summary>
        ''' Caches the preamble for the local time zone. It stays empty until the first call to
        ''' GetSessionPreamble without a time zone.
        ''' </summary>
        Private DefaultSessionPreamble As String

        ''' <summary>
        ''' Returns one ALTER SESSION statement. Besides the time zone it sets WKT output for
        ''' geography and seven fractional digits plus offset for TIMESTAMP_LTZ, and seven digits
        ''' matches the fffffff patterns registered below and the 100-nanosecond tick of .NET.
        ''' </summary>
        Public Overrides Function GetSessionPreamble(ByVal timeZone As String) As String

            If Not String.IsNullOrEmpty(timeZone) Then
                ' Given time zone UTC, the statement ends with TIMEZONE = 'UTC'. This string is
                ' rebuilt on every call and is never cached.
                Return "ALTER SESSION SET GEOGRAPHY_OUTPUT_FORMAT='WKT', TIMESTAMP_LTZ_OUTPUT_FORMAT = 'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM', TIMEZONE = '" & timeZone & "'"
            Else
                ' Both null and empty select the local zone, and the lookup runs only once per
                ' instance.
                If String.IsNullOrEmpty(Me.DefaultSessionPreamble) Then
                    ' The IANA name found on the first call is reused by every later call on this
                    ' instance.
                    Me.DefaultSessionPreamble = "ALTER SESSION SET GEOGRAPHY_OUTPUT_FORMAT='WKT', TIMESTAMP_LTZ_OUTPUT_FORMAT = 'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM', TIMEZONE = '" & DbConnectHelper.GetLocalIanaTimeZone() & "'"
                End If
                Return Me.DefaultSessionPreamble
            End If

        End Function

        'https://docs.snowflake.com/en/sql-reference/data-types.html
        Protected Overrides Sub RegisterDataTypes()

            ' Builds the Snowflake type registry, using the same AddDataType arguments as the
            ' other servers. The fifth argument is the column projection, which is either the
            ' plain quoted name or a TO_VARCHAR conversion.
            Me.CreateDataTypes()

            Me.DataTypes.IsDataTypeInLowercase = True

            ' Captured once, so the conditional variant assignments below all see the same value.
            Dim IsExcel As Boolean = DbDataTypes.IsExcelPlatform
            Dim binary_xlf As String = Me.ColumnNameFormat
            ' A column AMOUNT is projected as TO_VARCHAR("AMOUNT") AS "AMOUNT", so the value
            ' arrives as text under its own name.
            Dim string_xlf As String = "TO_VARCHAR(""{0}"") AS ""{0}"""

            Dim varchar_dt = Me.DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
            Dim string_dt = Me.DataTypes.AddDataType("string", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")
            ' text declares a length, unlike string.
            Dim text_dt = Me.DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")  'text is an alias for string
            Dim char_dt = Me.DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
            Dim character_dt = Me.DataTypes.AddDataType("character", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")

            Dim boolean_dt = Me.DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")

            Dim int32_dt = Me.DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            Dim integer_dt = Me.DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            Dim tinyint_dt = Me.DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", """{0}""", True, "{0}", "G")
            ' Here smallint maps to Int16, and tinyint maps to Byte.
            Dim smallint_dt = Me.DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
            Dim bigint_dt = Me.DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

            ' All six floating names map to Double with display format G, so 0.5 is shown as 0.5.
            Dim double_dt = Me.DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")  'float is an alias for double
            Dim double_precision_dt = Me.DataTypes.AddDataType("double precision", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")  'float is an alias for double
            Dim float_dt = Me.DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")  'Snowflake treats FLOAT as double
            Dim float4_dt = Me.DataTypes.AddDataType("float4", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
            Dim float8_dt = Me.DataTypes.AddDataType("float8", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")    'double-precision
            Dim real_dt = Me.DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
            ' decimal, numeric and number declare precision and scale, so a precision of 38 and a
            ' scale of 0 give number(38,0).
            Dim decimal_dt = Me.DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")  'NUMERIC(precision, scale)
            Dim numeric_dt = Me.DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")  'NUMERIC(precision, scale)
            Dim number_dt = Me.DataTypes.AddDataType("number", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")  'decimal is an alias for number
            ' Only number gets a text variant among the numeric types, and GetSpecificDataTypes
            ' narrows its use further by precision.
            If IsExcel Then number_dt.ExcelDataType = number_dt.Clone(string_xlf)

            Dim date_dt = Me.DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")

            'The value is rounded to the precision before conversion to a string.
            'The current setting of the TIME_OUTPUT_FORMAT parameter is used.
            Dim time_xlf = "TO_VARCHAR(""{0}"",'HH24:MI:SS.FF3') AS ""{0}"""
            ' FF3 yields milliseconds and FF7 yields seven digits. Seven is the limit of .NET
            ' ticks, so TIME(9) values come back rounded to that precision.
            Dim time9_xlf = "TO_VARCHAR(""{0}"",'HH24:MI:SS.FF7') AS ""{0}"""

            ' The bare time entry always projects through time9_xlf and displays seven fractional
            ' digits.
            Dim time_dt = Me.DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", time9_xlf, True, "'{0}'", "hh':'mm':'ss'.'fffffff")
            ' Each fixed precision has its own display pattern, so at 13:05:07.1234567 time(0)
            ' shows 13:05:07 and time(3) shows 13:05:07.123.
            Dim time0_dt = Me.DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")   'seconds
            Dim time3_dt = Me.DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fff")  'milliseconds
            Dim time7_dt = Me.DataTypes.AddDataType("time(7)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fffffff")  'nanoseconds
            Dim time9_dt = Me.DataTypes.AddDataType("time(9)", DbExcelType.Time, DbTypeEx.Time, "{0}", time9_xlf, True, "'{0}'", "hh':'mm':'ss'.'fffffff")  'nanoseconds

            ' Under IsExcelPlatform, time(3) and time(7) gain SafeDataType variants with matching
            ' TO_VARCHAR precision, while time(0) keeps its plain projection.
            If IsExcel Then time3_dt.SafeDataType = time3_dt.Clone(time_xlf)
            If IsExcel Then time7_dt.SafeDataType = time7_dt.Clone(time9_xlf)

            'XLFORMAT must match the datetime format configured in the OEM setting but it is undeterminable here. 
            'The below XLFORMAT values work for the various definitions of the ODBC provider but fail for OLEDB.

            Dim datetime_xlf = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3') AS ""{0}"""
            ' These formats are the DATE-and-time counterparts of the time formats, using FF3 and
            ' FF7.
            Dim datetime9_xlf = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7') AS ""{0}"""

            ' Like time, the bare and precision-9 timestamp entries always project through the
            ' seven-digit conversion.
            Dim timestamp_dt = Me.DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", datetime9_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
            Dim timestamp0_dt = Me.DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")  'seconds
            Dim timestamp3_dt = Me.DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")  'milliseconds
            Dim timestamp7_dt = Me.DataTypes.AddDataType("timestamp(7)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds
            Dim timestamp9_dt = Me.DataTypes.AddDataType("timestamp(9)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", datetime9_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds

            If IsExcel Then timestamp3_dt.SafeDataType = timestamp3_dt.Clone(datetime_xlf)
            If IsExcel Then timestamp7_dt.SafeDataType = timestamp7_dt.Clone(datetime9_xlf)

            ' Unregistered precisions are routed to the nearest entry with at least as many
            ' digits. 1 and 2 go to the millisecond entry, 4 to 6 go to the seven-digit entry, and
            ' 8 goes to the 9 entry, so timestamp(5) displays yyyy-MM-dd HH:mm:ss.fffffff.
            Me.DataTypes.AddDataType("timestamp(1)", timestamp3_dt)
            Me.DataTypes.AddDataType("timestamp(2)", timestamp3_dt)
            Me.DataTypes.AddDataType("timestamp(4)", timestamp7_dt)  'Arrow format rounds down to microsecond
            Me.DataTypes.AddDataType("timestamp(5)", timestamp7_dt)
            Me.DataTypes.AddDataType("timestamp(6)", timestamp7_dt)
            Me.DataTypes.AddDataType("timestamp(8)", timestamp9_dt)

            ' TIMESTAMP_NTZ repeats the timestamp layout exactly: base, 0, 3, 7 and 9 entries,
            ' then aliases.
            Dim timestamp_ntz_dt = Me.DataTypes.AddDataType("timestamp_ntz", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", datetime9_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'NTZ = No Time Zone
            Dim timestamp_ntz0_dt = Me.DataTypes.AddDataType("timestamp_ntz(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")  'seconds
            Dim timestamp_ntz3_dt = Me.DataTypes.AddDataType("timestamp_ntz(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")  'milliseconds
            Dim timestamp_ntz7_dt = Me.DataTypes.AddDataType("timestamp_ntz(7)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds
            Dim timestamp_ntz9_dt = Me.DataTypes.AddDataType("timestamp_ntz(9)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", datetime9_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds

            If IsExcel Then timestamp_ntz3_dt.SafeDataType = timestamp_ntz3_dt.Clone(datetime_xlf)
            If IsExcel Then timestamp_ntz7_dt.SafeDataType = timestamp_ntz7_dt.Clone(datetime9_xlf)

            ' The routing is the same as for timestamp: 1 and 2 go to 3, 4 to 6 go to 7, and 8
            ' goes to 9.
            Me.DataTypes.AddDataType("timestamp_ntz(1)", timestamp_ntz3_dt)
            Me.DataTypes.AddDataType("timestamp_ntz(2)", timestamp_ntz3_dt)
            Me.DataTypes.AddDataType("timestamp_ntz(4)", timestamp_ntz7_dt)
            Me.DataTypes.AddDataType("timestamp_ntz(5)", timestamp_ntz7_dt)
            Me.DataTypes.AddDataType("timestamp_ntz(6)", timestamp_ntz7_dt)
            Me.DataTypes.AddDataType("timestamp_ntz(8)", timestamp_ntz9_dt)

            ' These strings are the same text as datetime_xlf and datetime9_xlf, kept under
            ' separate names for the LTZ entries.
            Dim datetime_xlf_ltz = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3') AS ""{0}"""
            Dim datetime9_xlf_ltz = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7') AS ""{0}"""

            ' The LTZ entries format without an offset, and the session preamble sets the
            ' TIMESTAMP_LTZ output format for this family.
            Dim timestamp_ltz_dt = Me.DataTypes.AddDataType("timestamp_ltz", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", datetime9_xlf_ltz, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")   'LTZ = Local Time Zone
            Dim timestamp_ltz0_dt = Me.DataTypes.AddDataType("timestamp_ltz(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")  'seconds
            Dim timestamp_ltz3_dt = Me.DataTypes.AddDataType("timestamp_ltz(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")  'milliseconds
            Dim timestamp_ltz7_dt = Me.DataTypes.AddDataType("timestamp_ltz(7)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds
            Dim timestamp_ltz9_dt = Me.DataTypes.AddDataType("timestamp_ltz(9)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", datetime9_xlf_ltz, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")  'nanoseconds

            ' Under IsExcelPlatform, the precision-3 and precision-7 LTZ entries get SafeDataType
            ' variants, as for the other families.
            If IsExcel Then timestamp_ltz3_dt.SafeDataType = timestamp_ltz3_dt.Clone(datetime_xlf_ltz)
            If IsExcel Then timestamp_ltz7_dt.SafeDataType = timestamp_ltz7_dt.Clone(datetime9_xlf_ltz)

            ' The precision routing is the same as for timestamp and timestamp_ntz.
            Me.DataTypes.AddDataType("timestamp_ltz(1)", timestamp_ltz3_dt)
            Me.DataTypes.AddDataType("timestamp_ltz(2)", timestamp_ltz3_dt)
            Me.DataTypes.AddDataType("timestamp_ltz(4)", timestamp_ltz7_dt)  'Arrow format rounds down to microsecond
            Me.DataTypes.AddDataType("timestamp_ltz(5)", timestamp_ltz7_dt)
            Me.DataTypes.AddDataType("timestamp_ltz(6)", timestamp_ltz7_dt)
            Me.DataTypes.AddDataType("timestamp_ltz(8)", timestamp_ltz9_dt)

            ' TZH:TZM keeps the offset, so a value comes back as text such as 13:05:07.123 +02:00
            ' after the date. The three strings differ only in the number of fractional digits: 0,
            ' 3 or 7.
            Dim datetimeoffset_xlf = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS TZH:TZM') AS ""{0}"""
            Dim datetimeoffset3_xlf = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3 TZH:TZM') AS ""{0}"""
            Dim datetimeoffset7_xlf = "TO_VARCHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7 TZH:TZM') AS ""{0}"""

            ' timestamp_tz maps to DateTimeOffset, and its display patterns end with zzz so the
            ' offset is preserved.
            Dim timestamp_tz_dt = Me.DataTypes.AddDataType("timestamp_tz", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", datetimeoffset7_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")  'TZ = Time Zone
            Dim timestamp_tz0_dt = Me.DataTypes.AddDataType("timestamp_tz(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss zzz")  'seconds
            Dim timestamp_tz3_dt = Me.DataTypes.AddDataType("timestamp_tz(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")  'milliseconds
            Dim timestamp_tz7_dt = Me.DataTypes.AddDataType("timestamp_tz(7)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")  'nanoseconds
            Dim timestamp_tz9_dt = Me.DataTypes.AddDataType("timestamp_tz(9)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", datetimeoffset7_xlf, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")  'nanoseconds

            ' These three SafeDataType assignments have no IsExcelPlatform condition, so
            ' GetSpecificDataTypes can select them for any non-.Net provider.
            timestamp_tz0_dt.SafeDataType = timestamp_tz0_dt.Clone(datetimeoffset_xlf)
            timestamp_tz3_dt.SafeDataType = timestamp_tz3_dt.Clone(datetimeoffset3_xlf)
            timestamp_tz7_dt.SafeDataType = timestamp_tz7_dt.Clone(datetimeoffset7_xlf)

            ' The routing is the same as for the other timestamp families: 1 and 2 go to 3, 4 to 6
            ' go to 7, and 8 goes to 9.
            Me.DataTypes.AddDataType("timestamp_tz(1)", timestamp_tz3_dt)
            Me.DataTypes.AddDataType("timestamp_tz(2)", timestamp_tz3_dt)
            Me.DataTypes.AddDataType("timestamp_tz(4)", timestamp_tz7_dt)  'Arrow format rounds down to microsecond
            Me.DataTypes.AddDataType("timestamp_tz(5)", timestamp_tz7_dt)
            Me.DataTypes.AddDataType("timestamp_tz(6)", timestamp_tz7_dt)
            Me.DataTypes.AddDataType("timestamp_tz(8)", timestamp_tz9_dt)

            ' GUIDs use a quoted literal and, under IsExcelPlatform, are projected as text.
            Dim uniqueidentifier_dt = Me.DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", """{0}""", True, "'{0}'")
            If IsExcel Then uniqueidentifier_dt.ExcelDataType = uniqueidentifier_dt.Clone(string_xlf)

            ' A hex string 0AFF becomes the literal TO_BINARY('0AFF','HEX').
            Dim binary_dt = Me.DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", """{0}""", False, "TO_BINARY('{0}','HEX')")

            If IsExcel Then
                binary_dt.ExcelDataType = binary_dt.Clone(string_xlf)
            End If

            'GEOGRAPHY is a WKT string in SELECT
            Dim geography_dt = Me.DataTypes.AddDataType("geography", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")
            ' ST_ASTEXT projects the geography as text under the column's own name, while the
            ' preamble's WKT setting covers the raw path.
            If IsExcel Then geography_dt.ExcelDataType = geography_dt.Clone("ST_ASTEXT(""{0}"") AS ""{0}""")

            ' object and array are carried as strings, and each is projected through TO_VARCHAR
            ' under IsExcelPlatform.
            Dim object_dt = Me.DataTypes.AddDataType("object", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")
            Dim array_dt = Me.DataTypes.AddDataType("array", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")
            If IsExcel Then object_dt.ExcelDataType = object_dt.Clone(string_xlf)
            If IsExcel Then array_dt.ExcelDataType = array_dt.Clone(string_xlf)

            ' variant maps to Object with a bare literal, and under IsExcelPlatform it is
            ' projected as text.
            Dim variant_dt = Me.DataTypes.AddDataType("variant", DbExcelType.Object, DbTypeEx.Object, "{0}", """{0}""", True, "{0}")
            If IsExcel Then variant_dt.ExcelDataType = variant_dt.Clone(string_xlf)

            ' Runs after all the Snowflake types are registered.
            Me.RegisterVariantDataType()

        End Sub

        ''' <summary>
        ''' Chooses the entry used to read a column. Non-.Net providers get the ExcelDataType
        ''' variant if one exists, else the SafeDataType variant, else the registered entry. The one
        ''' exception is a NUMBER column with a known precision of 15 or less.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties,
                                                                 dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?,
                                                                 columnDefault As String) As DbDataTypeProperties

            'The Snowflake ODBC and OLEDB drivers return the raw value for all types so XLFORMAT must always be overridden
            If provider.ProviderClassType = DbProviderClassType.Net Then
                Return p
            End If

            ' ExcelDataType takes priority over SafeDataType whenever both are set.
            Dim x As DbDataTypeProperties = p.ExcelDataType
            If x Is Nothing Then
                x = p.SafeDataType
            End If
            If x Is Nothing Then
                Return p
            End If

            ' The match is an exact, case-sensitive comparison with NUMBER.
            Select Case dataType
                Case "NUMBER"
                    ' Values of up to 15 digits fit a Double, the DbExcelType of number, so
                    ' NUMBER(12,2) is read raw. NUMBER(38,0), or NUMBER with no known precision,
                    ' falls through to the TO_VARCHAR variant.
                    If precision.HasValue AndAlso (precision.Value <= 15) Then
                        Return p
                    End If
            End Select

            ' Every other type that has a variant is read through it, for example a
            ' timestamp_tz(3) column through TO_VARCHAR with FF3 and TZH:TZM.
            Return x

        End Function

    End Class

End Namespace
