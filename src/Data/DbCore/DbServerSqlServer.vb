' Describes Microsoft SQL Server to the shared DbServer machinery. The constructor sets capability
' flags and the SQL text templates used to quote names, page results, edit single rows and list
' databases, then builds the column type table. RegisterDataTypes maps each SQL Server type name
' to an Excel category, a DbTypeEx, declaration and literal patterns and value formats. On the
' Excel platform it also attaches cast expressions as ExcelDataType variants. GetSpecificDataTypes
' later decides, per provider and column, whether a query selects the plain type or that variant
' (or SafeDataType), so the table must be registered before it is consulted.
Imports System.Data.Common
Imports Galtario.Data.DbCore

Namespace Data.DbCore

Friend Class DbServerSqlServer
    Inherits DbServer

    ''' <summary>
    ''' Unlike GetDatabases, this query keeps master and applies no HAS_DBACCESS filter, so it can
    ''' also name databases the login cannot open.
    ''' </summary>
    Friend Shared Property GetAzureDatabases As String = "SELECT name FROM sys.databases d WHERE name NOT IN ('model', 'msdb', 'tempdb') ORDER BY name"

    Friend Sub New()
        MyBase.New(DbServerType.SqlServer)

        Name = "Microsoft SQL Server"
        DefaultProvider = "Provider=SQLOLEDB"

        ' SQL Server connection strings separate server and port with a comma, as in
        ' MyServer,1433.
        PortDelimiter = ","

        IsServerSupported = True
        IsServerRequired = False
        IsServerNameCaseSensitive = False
        IsDatabaseSupported = True
        IsDatabaseDiscoverable = True
        IsIntegratedSecuritySupported = True
        IsIntegratedSecurityByDefault = True
        IsUserNameSupported = True
        IsPasswordSupported = True
        IsPasswordRequired = True
        IsCommandTimeoutSupported = True
        IsFileNameSupported = True
        FileNameFilter = "Microsoft SQL Server Databases (*.mdf)|*.mdf|All files (*.*)|*.*"

        IsSqlDB = True
        IsStoredProcedureSupported = True
        IsTransactionSupported = True
        IsMultiCommandsSupported = True

        IsFrameworkSupported = True
        IsQueryListSupported = True
        IsSavingChangesSupported = True

        IsSchemaRequired = True
        IsSchemaSupported = True

        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False

        ' The closing bracket is the delimiter that matches the [{0}] name formats below.
        DelimitedChar = "]"c
        ObjectNameFormat = "[{0}]"
        ColumnNameFormat = "[{0}]"
        ' Named argument form for EXEC calls, where the value follows the equals sign.
        ' CodeParameterFormat gives the bare name, and CommandParameterNameFormat numbers
        ' parameters as @P1, @P2.
        ParameterNameFormat = "@{0} = "
        CodeParameterFormat = "@{0}"
        CommandParameterNameFormat = "@P{0}"
        ' The N prefix makes string literals Unicode.
        StringValueFormat = "N'{0}'"

        SqlParameterPattern = DbServer.SqlServerParameterPattern
        SqlParameterRegex = DbServer.SqlServerParameterRegex

        ' GO separates script batches; the group terminator carries its own line break so groups
        ' can be concatenated directly.
        ScriptGroupTerminator = "GO" & DbServer.CRLF
        ScriptBatchTerminator = "GO"
        ScriptPrintCommand = "-- print"

        ' Functions are run as row sources: with f and "1, 2" this yields SELECT * FROM f (1, 2).
        SelectFunctionFormat = "SELECT * FROM {0} ({1})"
        ExecuteProcedureFormat = "EXEC {0} {1}"
        ' The doubled braces are composite-format escapes, so formatting with p yields {CALL p}.
        OdbcExecuteEmptyProcedureFormat = "{{CALL {0}}}"
        ' This copies the format's current value, so it has to come after SelectFunctionFormat is
        ' assigned.
        ExecuteFormats.Item("FUNCTION") = Me.SelectFunctionFormat

        ' {4} is the row count inside TOP. {0} sits directly between SELECT and FROM, so the
        ' column text must supply its own surrounding spaces.
        SelectTopFormat = "SELECT TOP ({4}){0}FROM{1}{2}{3}"
        ' {5} rows are skipped and {4} returned. SQL Server accepts OFFSET only after an ORDER BY,
        ' so the filled text before it has to end with one.
        SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} OFFSET {5} ROWS FETCH NEXT {4} ROWS ONLY"
        ExpandFromTopSkipFormat = "( SELECT {0}, RowNum = ROW_NUMBER() OVER(PARTITION BY {1} {2}) FROM {3} ) {4}" 'RowNumber

        ' {2} caps how many distinct values come back, and {1} is both the selected and the sort
        ' column.
        SelectFieldValues = "SELECT DISTINCT TOP ({2}) {1} FROM {0} ORDER BY {1}"
        ' @@IDENTITY gives the last identity value produced in the session, including one produced
        ' by a trigger.
        SelectIdentity = "SELECT @@IDENTITY AS LAST_ID"
        SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})" 'RowNumber

        InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2})"
        ' TOP(1) limits each edit to a single row even when the WHERE clause matches several
        ' identical rows; the delete below does the same.
        UpdateRowFormat = "UPDATE TOP(1) {0} SET {1} WHERE {2}"
        DeleteRowFormat = "DELETE TOP(1) FROM {0} WHERE {1}"

        ' These wrap inserts that supply explicit values for an identity column, and each ON needs
        ' its matching OFF for the same table.
        InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & DbServer.CRLF
        InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & DbServer.CRLF

        ' Starts with GO so the print runs in its own batch after the inserted rows; {0} is the
        ' record count.
        PrintTotalFormat = "GO" & DbServer.CRLF & "print 'Processed {0} total records';" & DbServer.CRLF

        GetDatabaseName = "SELECT db_name() AS NAME"
        ' Lists only databases the login can access, leaving out the four system databases.
        GetDatabases = "SELECT name AS NAME , HAS_DBACCESS(name) AS CanConnect FROM sys.databases d WHERE HAS_DBACCESS(name) = 1 AND NOT name IN ('master', 'model', 'msdb', 'tempdb') ORDER BY name"

        InformationSchemaObjectParameters = "INFORMATION_SCHEMA.PARAMETERS"
        ' 0 + NULL yields an int-typed NULL rather than an untyped one, so the numeric metadata
        ' columns keep a numeric type. {0} to {4} fill the schema, routine name, position,
        ' parameter name and data type, and the mode is always IN.
        InformationSchemaObjectParameterFormatString = " N'{0}' AS SPECIFIC_SCHEMA, N'{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, N'{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHARACTER_MAXIMUM_LENGTH, 0 + NULL AS NUMERIC_PRECISION, 0 + NULL AS NUMERIC_SCALE, 0 + NULL AS DATETIME_PRECISION"

        DataTypeNameInt64 = "bigint"
        DataTypeNameDouble = "float"
        DataTypeNameDecimal = "decimal"

        ' Runs last, after every format above has been assigned.
        RegisterDataTypes()
    End Sub

    ''' <summary>
    ''' Each AddDataType call passes the type name, Excel category, DbTypeEx, declaration pattern
    ''' ({1} length, {2},{3} precision and scale), select-column expression, a flag, a literal
    ''' pattern and optionally a .NET format string. Variants built with Clone differ only in the
    ''' select expression.
    ''' </summary>
    Protected Overrides Sub RegisterDataTypes()
        CreateDataTypes()

        DataTypes.IsDataTypeInLowercase = True
        Dim C As String = ColumnNameFormat
        Dim isExcelPlatform As Boolean = DbDataTypes.IsExcelPlatform

        '***** Character strings *****

        DataTypes.AddDataType("nvarchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "N'{0}'")
        DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.AnsiString, "{0}({1})", "[{0}]", True, "N'{0}'")        'varchar, Length?, Latin1_General_100_CI_AI
        DataTypes.AddDataType("nchar", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'")
        DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.AnsiStringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'")

        DataTypes.AddDataType("sysname", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", True, "N'{0}'")             'nvarchar(128) or equivalent

        DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'")
        DataTypes.AddDataType("ntext", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'")

        ' A length of -1 stands for max, so these keys declare as varchar(max) and nvarchar(max).
        ' On the Excel platform they are read through text and ntext casts.
        Dim byType1 As DbDataTypeProperties = DataTypes.AddDataType("varchar(-1)", DbExcelType.String, DbTypeEx.AnsiString, "varchar(max)", "[{0}]", False, "N'{0}'")
        Dim byType2 As DbDataTypeProperties = DataTypes.AddDataType("nvarchar(-1)", DbExcelType.String, DbTypeEx.String, "nvarchar(max)", "[{0}]", False, "N'{0}'")
        If isExcelPlatform Then byType1.ExcelDataType = byType1.Clone("CAST([{0}] AS text) AS [{0}]")
        If isExcelPlatform Then byType2.ExcelDataType = byType2.Clone("CAST([{0}] AS ntext) AS [{0}]")

        '***** Exact numerics *****

        Dim byType3 As DbDataTypeProperties = DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}")
        ' SafeDataType is set on every platform, unlike the Excel-only variants, and reads bit as
        ' tinyint.
        byType3.SafeDataType = byType3.Clone("CAST([{0}] AS tinyint) AS [{0}]")

        DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "[{0}]", True, "{0}", "G")      'P:0, S:0

        '***** Approximate numerics *****

        DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Single, "{0}", "[{0}]", True, "{0}", "G")

        '***** Decimals *****

        DataTypes.AddDataType("smallmoney", DbExcelType.Double, DbTypeEx.Decimal, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, "{0}", "[{0}]", True, "{0}", "G")

        ' Declared as, for example, decimal(18,2). The Excel variants cast to varchar(50), and
        ' GetSpecificDataTypes uses them only above precision 15.
        Dim byType4 As DbDataTypeProperties = DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
        Dim byType5 As DbDataTypeProperties = DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
        If isExcelPlatform Then byType4.ExcelDataType = byType4.Clone("CAST([{0}] AS varchar(50)) AS [{0}]")
        If isExcelPlatform Then byType5.ExcelDataType = byType5.Clone("CAST([{0}] AS varchar(50)) AS [{0}]")

        '***** Date *****

        DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd")   'YYYY-MM-DD


        '***** Date and time *****

        DataTypes.AddDataType("smalldatetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
        Dim byType6 As DbDataTypeProperties = DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        Dim byType7 As DbDataTypeProperties = DataTypes.AddDataType("datetime2", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}({2})", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
        Dim byType7a As DbDataTypeProperties = DataTypes.AddDataType("datetime2(0)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
        Dim byType7b As DbDataTypeProperties = DataTypes.AddDataType("datetime2(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        Dim byType7c As DbDataTypeProperties = DataTypes.AddDataType("datetime2(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
        ' Precision keys reuse fixed entries: 1 and 2 share the three-digit-fraction entry, and 4
        ' to 6 share the seven-digit one. A datetime2(5) value is therefore written with seven
        ' fraction digits.
        DataTypes.AddDataType("datetime2(1)", byType7b)
        DataTypes.AddDataType("datetime2(2)", byType7b)
        DataTypes.AddDataType("datetime2(4)", byType7c)
        DataTypes.AddDataType("datetime2(5)", byType7c)
        DataTypes.AddDataType("datetime2(6)", byType7c)
        ' CONVERT style 121 writes a dashed date with fractional seconds, keeping sub-second
        ' digits as text. All three constants hold this same expression.
        Const strExcelDecimaSeconds As String = "CONVERT(varchar(50),[{0}],121) AS [{0}]"
        Const strSqlServerDateTimeColumn As String = strExcelDecimaSeconds
        Const strSqlServerTimeColumn As String = strExcelDecimaSeconds
        If isExcelPlatform Then byType6.ExcelDataType = byType6.Clone(strExcelDecimaSeconds)
        If isExcelPlatform Then byType7.ExcelDataType = byType7.Clone(strExcelDecimaSeconds)
        ' datetime2(0) has no fraction digits to preserve, so it is cast to datetime instead of
        ' text.
        If isExcelPlatform Then byType7a.ExcelDataType = byType7a.Clone("CAST([{0}] AS datetime) AS [{0}]")
        If isExcelPlatform Then byType7b.ExcelDataType = byType7b.Clone(strExcelDecimaSeconds)
        If isExcelPlatform Then byType7c.ExcelDataType = byType7c.Clone(strExcelDecimaSeconds)

        Dim byType8 As DbDataTypeProperties = DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
        Dim byType8a As DbDataTypeProperties = DataTypes.AddDataType("datetimeoffset(0)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
        Dim byType8b As DbDataTypeProperties = DataTypes.AddDataType("datetimeoffset(3)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff zzz")
        Dim byType8c As DbDataTypeProperties = DataTypes.AddDataType("datetimeoffset(7)", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "[{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
        DataTypes.AddDataType("datetimeoffset(1)", byType8b)
        DataTypes.AddDataType("datetimeoffset(2)", byType8b)
        DataTypes.AddDataType("datetimeoffset(4)", byType8c)
        DataTypes.AddDataType("datetimeoffset(5)", byType8c)
        DataTypes.AddDataType("datetimeoffset(6)", byType8c)
        If isExcelPlatform Then byType8.ExcelDataType = byType8.Clone(strSqlServerDateTimeColumn)
        If isExcelPlatform Then byType8a.ExcelDataType = byType8a.Clone(strSqlServerDateTimeColumn)
        If isExcelPlatform Then byType8b.ExcelDataType = byType8b.Clone(strSqlServerDateTimeColumn)
        If isExcelPlatform Then byType8c.ExcelDataType = byType8c.Clone(strSqlServerDateTimeColumn)

        ' The separators are quoted, as TimeSpan custom format strings require.
        Dim byType8t As DbDataTypeProperties = DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", "[{0}]", True, "'{0}'", "hh':'mm':'ss")   'hh:mm:ss[.nnnn]
        Dim byType8ta As DbDataTypeProperties = DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss")
        Dim byType8tb As DbDataTypeProperties = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss'.'fff")
        Dim byType8tc As DbDataTypeProperties = DataTypes.AddDataType("time(7)", DbExcelType.Time, DbTypeEx.Time, "{0}", "[{0}]", True, "'{0}'", "hh':'mm':'ss'.'fffffff")
        DataTypes.AddDataType("time(1)", byType8tb)
        DataTypes.AddDataType("time(2)", byType8tb)
        DataTypes.AddDataType("time(4)", byType8tc)
        DataTypes.AddDataType("time(5)", byType8tc)
        DataTypes.AddDataType("time(6)", byType8tc)

        If isExcelPlatform Then byType8t.ExcelDataType = byType8t.Clone(strSqlServerTimeColumn)
        If isExcelPlatform Then byType8ta.ExcelDataType = byType8ta.Clone(strSqlServerTimeColumn)
        If isExcelPlatform Then byType8tb.ExcelDataType = byType8tb.Clone(strSqlServerTimeColumn)
        If isExcelPlatform Then byType8tc.ExcelDataType = byType8tc.Clone(strSqlServerTimeColumn)

        '***** Mark-up type *****

        Dim byType8x As DbDataTypeProperties = DataTypes.AddDataType("xml", DbExcelType.String, DbTypeEx.Xml, "{0}", "[{0}]", False, "N'{0}'")
        ' xml is converted to nvarchar(max) first and then to ntext.
        If isExcelPlatform Then byType8x.ExcelDataType = byType8x.Clone("CAST(CAST([{0}] AS nvarchar(max)) AS ntext) AS [{0}]")

        '***** Hardware Data Type *****

        DataTypes.AddDataType("sql_variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "[{0}]", True, "{0}")     'sql_variant

        '***** Unique identifier *****

        Dim byType9 As DbDataTypeProperties = DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", "[{0}]", True, "'{0}'")

        'TimeStamp Data Type
        Dim byTypeTimeStamp As DbDataTypeProperties = DataTypes.AddDataType("timestamp", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}")
        Dim byTypeRowVersion As DbDataTypeProperties = DataTypes.AddDataType("rowversion", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}")
        ' Both are server-generated row stamps, so they are marked read-only.
        byTypeTimeStamp.IsReadOnly = True
        byTypeRowVersion.IsReadOnly = True
        If isExcelPlatform Then byType9.ExcelDataType = byType9.Clone("CAST([{0}] AS char(36)) AS [{0}]")
        ' Style 1 writes binary as 0x-prefixed hex: eight bytes give 16 hex digits plus 0x,
        ' exactly 18 characters.
        If isExcelPlatform Then byTypeTimeStamp.ExcelDataType = byTypeTimeStamp.Clone("CONVERT(char(18),CONVERT(binary(8),[{0}]),1) AS [{0}]")
        If isExcelPlatform Then byTypeRowVersion.ExcelDataType = byTypeRowVersion.Clone("CONVERT(char(18),CONVERT(binary(8),[{0}]),1) AS [{0}]")

        'Hierarchyid Data Type
        DataTypes.AddDataType("hierarchyid", DbExcelType.String, DbTypeEx.Binary, "{0}", "CAST([{0}] AS varchar(892)) AS [{0}]", False, "'{0}'")

        'Spatial Geometry and Geography Data type
        Dim byTypeGeo As DbDataTypeProperties = DataTypes.AddDataType("geography", DbExcelType.String, DbTypeEx.Binary, "{0}", "[{0}].STAsText() AS [{0}]", False, "'{0}'")
        Dim byTypeMtr As DbDataTypeProperties = DataTypes.AddDataType("geometry", DbExcelType.String, DbTypeEx.Binary, "{0}", "[{0}].STAsText() AS [{0}]", False, "'{0}'")
        byTypeGeo.SafeDataType = byTypeGeo.Clone("CAST([{0}].STAsText() AS ntext) AS [{0}]")
        byTypeMtr.SafeDataType = byTypeMtr.Clone("CAST([{0}].STAsText() AS ntext) AS [{0}]")

        'Other Datatype
        Dim byTypeImg As DbDataTypeProperties = DataTypes.AddDataType("image", DbExcelType.Image, DbTypeEx.Image, "{0}", "[{0}]", False, "0x{0}")
        Dim byTypeBin As DbDataTypeProperties = DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", "[{0}]", False, "0x{0}")
        Dim byTypeVar As DbDataTypeProperties = DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", "[{0}]", False, "0x{0}")
        Dim byTypeVarMax As DbDataTypeProperties = DataTypes.AddDataType("varbinary(-1)", DbExcelType.Image, DbTypeEx.Image, "varbinary(max)", "[{0}]", False, "0x{0}")
        ' image is first cast to varbinary(max), because CONVERT style 1 is applied to the
        ' varbinary value.
        If isExcelPlatform Then byTypeImg.ExcelDataType = byTypeImg.Clone("CAST(CONVERT(varchar(max),CAST([{0}] AS varbinary(max)),1) AS text) AS [{0}]") 'AS text, AS varchar(max)
        If isExcelPlatform Then byTypeBin.ExcelDataType = byTypeBin.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")
        If isExcelPlatform Then byTypeVar.ExcelDataType = byTypeVar.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")
        If isExcelPlatform Then byTypeVarMax.ExcelDataType = byTypeVarMax.Clone("CAST(CONVERT(varchar(max),[{0}],1) AS text) AS [{0}]")


        '***** Other data types *****
        DataTypes.AddDataType("table", DbExcelType.NotSupported, DbTypeEx.Object, "{0}")
        DataTypes.AddDataType("cursor", DbExcelType.NotSupported, DbTypeEx.Object, "{0}")

        RegisterVariantDataType()

    End Sub

    ''' <summary>
    ''' Picks which registered variant a query should select. Providers of the .NET class always get
    ''' p, and so does any type with neither ExcelDataType nor SafeDataType; when both exist,
    ''' ExcelDataType wins. Example: with an OLE DB 11 provider on the Excel platform, time(3)
    ''' returns its CONVERT(varchar(50),...,121) clone.
    ''' </summary>
    Protected Friend Overrides Function GetSpecificDataTypes(ByVal provider As DbProvider, ByVal isExcel As Boolean, ByVal p As DbDataTypeProperties, ByVal dataType As String, ByVal maxLength As Long?, ByVal precision As Integer?, ByVal scale As Integer?, ByVal columnDefault As String) As DbDataTypeProperties

        If provider.ProviderClassType = DbProviderClassType.Net Then Return p

        ' ExcelDataType is set only on the Excel platform, so elsewhere only a SafeDataType (bit,
        ' geography, geometry) can be chosen.
        Dim specificType As DbDataTypeProperties = If(p.ExcelDataType, p.SafeDataType)
        If specificType Is Nothing Then Return p

        Select Case p.DbType
            Case DbTypeEx.Decimal
                ' decimal(18,4) returns the varchar(50) cast, while decimal(10,2) or a missing
                ' precision keeps p. money and smallmoney have no variant, so they have already
                ' returned above.
                If precision.HasValue AndAlso precision.Value > 15 Then
                    Select Case p.DataType
                        Case "decimal"
                            Return specificType
                        Case "numeric"
                            Return specificType
                    End Select
                End If
                Return p
            Case DbTypeEx.Binary, DbTypeEx.Image
                ' specificType is known to be non-null at this point, so these cases always return
                ' it.
                Return If(specificType, p)
            Case DbTypeEx.Guid
                Return If(specificType, p)
            Case DbTypeEx.Double
            ' Double and Duration fall through to the provider checks below.
            Case DbTypeEx.Duration
        End Select

        Dim isOleDb As Boolean = provider.ProviderType = DbProviderType.SqlServerOleDb11 OrElse provider.ProviderType = DbProviderType.SqlServerMsOleDbSql
        Dim isOdbc As Boolean = provider.ProviderType = DbProviderType.SqlServerOdbc11 OrElse provider.ProviderType = DbProviderType.SqlServerOdbc13

        If isOleDb OrElse isOdbc Then
            ' This runs before the per-provider blocks, so OLE DB and ODBC 11/13 alike get the
            ' variant for every datetime2 key except datetime2(0), which keeps p.
            If p.DbType = DbTypeEx.DateTime2 Then
                If p.DataType <> "datetime2(0)" Then Return specificType
                Return p
            End If
        End If

        If isOleDb Then
            Select Case p.DbType
                Case DbTypeEx.DateTimeOffset, DbTypeEx.Time
                    Return specificType
                Case DbTypeEx.Xml
                    Return specificType
            End Select
        ElseIf isOdbc Then
            ' ODBC 11 and 13 match on the registered type name rather than on DbType.
            Select Case p.DataType
                Case "datetime"
                    Return specificType
                Case "nvarchar(-1)"
                    Return specificType
                Case "varchar(-1)"
                    Return specificType
                Case "xml"
                    Return specificType
                Case "geography", "geometry"
                    Return specificType
            End Select
        ElseIf provider.ProviderType = DbProviderType.SqlServerOdbc Then
            Select Case p.DataType
                Case "datetime"
                    Return specificType
            End Select
        End If

        Return p
    End Function

End Class

End Namespace
