' Describes Oracle Database to the shared DbServer code. The constructor sets capability flags,
' quoting and parameter formats, and SQL templates: ROWNUM paging, PL/SQL procedure blocks, and
' INSERT ... RETURNING instead of a separate identity query. It ends with RegisterDataTypes. That
' method builds the type table, choosing date and timestamp literal formats by whether the Excel
' platform is active and attaching text-reading alternatives for numbers, time-zone timestamps,
' XML and RAW. GetSessionPreamble produces the ALTER SESSION text that fixes numeric and date
' formats for a session. GetSpecificDataTypes chooses per column between base and alternative
' properties by provider, provider class and precision.
#If NETCOREAPP Then
Imports System.Data.Common
#End If

Namespace Data.DbCore
    ''' <exclude/>
    Friend Class DbServerOracle
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.Oracle)

            ' These settings match DB2's except that database names are not supported and object
            ' names are uppercase.
            Name = "Oracle Database"
            DefaultProvider = "Provider=ORAOLEDB"
            PortDelimiter = ":"
            IsServerSupported = True
            IsServerRequired = True
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = False
            IsDatabaseDiscoverable = False
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = True
            IsCommandTimeoutSupported = True
            IsSqlDB = True
            IsStoredProcedureSupported = True
            IsTransactionSupported = True
            IsMultiCommandsSupported = False
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True
            IsSchemaRequired = True
            IsSchemaSupported = True
            IsDatabaseObjectInUppercase = True
            IsDatabaseObjectInLowercase = False

            ' columns
            IsColumnNameInUppercase = True
            IsColumnNameInLowercase = False

            ' name format
            ObjectNameFormat = """{0}"""
            ColumnNameFormat = """{0}"""
            ParameterNameFormat = """{0}"" => "
            CodeParameterFormat = ":{0}"
            CommandParameterNameFormat = "P{0}"
            ' Parameters are written as :Name, so the shared Oracle parameter regex applies
            ' directly.
            SqlParameterPattern = OracleParameterPattern
            SqlParameterRegex = OracleParameterRegex

            ' scripting commands
            ScriptPrintCommand = "prompt"

            ' execute formats for procedures and functions
            SelectFunctionFormat = "SELECT {0}({1}) FROM DUAL"
            ' Procedures run inside an anonymous PL/SQL block, so procedure s.p with arguments
            ' 1,'a' gives BEGIN s.p(1,'a'); END;.
            ExecuteProcedureFormat = "BEGIN {0}({1}); END;"
            ExecuteFormats.Add("PROCEDURE", ExecuteProcedureFormat)
            ExecuteFormats.Add("PROCEDURE_NET", ExecuteProcedureFormat)
            ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)
            ExecuteFormats.Add("FUNCTION_NET", SelectFunctionFormat)

            ' select top clause
            SelectTopFormat = "SELECT * FROM (SELECT{0}FROM {1}{2}{3}) t WHERE ROWNUM <= {4}"
            ' Oracle's ROWNUM cannot be filtered with > directly, so it is exposed as rnum_ and
            ' filtered one level up. To get rows 21 to 30, {6} = 30 caps the inner query and {5} =
            ' 20 skips the first twenty.
            SelectTopSkipFormat = "SELECT * FROM (SELECT t.*, ROWNUM rnum_ FROM (SELECT{0}FROM {1}{2}{3}) t WHERE ROWNUM <= {6}) t WHERE rnum_ > {5}"
            OrderByNullFirst = " NULLS FIRST"
            SelectFieldValues = "SELECT * FROM (SELECT DISTINCT {1} FROM {0}) WHERE ROWNUM < {2} ORDER BY {1}"
            ' select identity
            SelectIdentity = Nothing
            ' The template is filled with the table, the column list, the values and the columns
            ' to return in {3}.
            InsertReturnRowFormat = "INSERT INTO {0} ({1}) VALUES ({2}) RETURNING {3}"
            PrintTotalFormat = "prompt Processed {0} total records" & vbCrLf & vbCrLf

            ' query used to get the database name
            GetDatabaseName = "SELECT SYS_CONTEXT('USERENV', 'DB_NAME') AS NAME FROM DUAL"

            ' returns the databases visible to the current user
            GetDatabases = "SELECT SYS_CONTEXT('USERENV', 'DB_NAME') AS Name, 1 AS CanConnect FROM SYS.SESSION_PRIVS WHERE PRIVILEGE = 'CREATE SESSION'"

            ' information schema
            InformationSchemaObjectParameters = "SYS.ALL_ARGUMENTS"
            ' This builds one literal row shaped like SYS.ALL_ARGUMENTS, with the parameter
            ' direction fixed to IN and the length and precision columns as numeric NULLs.
            InformationSchemaObjectParameterFormatString = " '{0}' AS OWNER, '{1}' AS OBJECT_NAME, {2} AS POSITION, 'IN' AS IN_OUT, '{3}' AS ARGUMENT_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHAR_LENGTH, 0 + NULL AS DATA_PRECISION, 0 + NULL AS RADIX"

            ' Oracle has no BIGINT, so 64-bit integers use number and doubles use binary_double.
            DataTypeNameInt64 = "number"
            DataTypeNameDouble = "binary_double"
            DataTypeNameDecimal = "decimal"
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Only the exact lowercase value "excel" chooses the first branch. Both branches set '. '
        ''' as the numeric characters, a period for decimals and a space for grouping. The Excel
        ''' text uses a space between date and time and ends with a semicolon and CRLF. The other
        ''' text puts a literal T between date and time, has no terminator, and its NLS_DATE_FORMAT
        ''' has no time part.
        ''' </summary>
        Public Overrides Function GetSessionPreamble(timeZone As String) As String
            If timeZone = "excel" Then
                Return "ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '. ' NLS_DATE_FORMAT='YYYY-MM-DD HH24:MI:SS' NLS_TIMESTAMP_FORMAT='YYYY-MM-DD HH24:MI:SSXFF' NLS_TIMESTAMP_TZ_FORMAT='YYYY-MM-DD HH24:MI:SSXFF TZH:TZM';" & vbCrLf
            Else
                Return "ALTER SESSION SET NLS_NUMERIC_CHARACTERS = '. ' NLS_DATE_FORMAT='YYYY-MM-DD' NLS_TIMESTAMP_FORMAT='YYYY-MM-DD""T""HH24:MI:SSXFF' NLS_TIMESTAMP_TZ_FORMAT='YYYY-MM-DD""T""HH24:MI:SSXFF TZH:TZM'"
            End If
        End Function

        Protected Overrides Sub RegisterDataTypes()
            ' These masks match the Excel session formats. In them, X stands for the radix
            ' character before the FF fractional seconds, and TZH:TZM is the offset, as in +02:00.
            Const safeDateFormat = "TO_DATE('{0}','YYYY-MM-DD')"
            Const safeDateTimeFormat2 = "TO_TIMESTAMP('{0}','YYYY-MM-DD HH24:MI:SS')"
            Const safeDateTimeFormat3 = "TO_TIMESTAMP('{0}','YYYY-MM-DD HH24:MI:SSXFF')"
            Const safeDateTimeFormat4 = "TO_TIMESTAMP_TZ('{0}','YYYY-MM-DD HH24:MI:SS TZH:TZM')"
            Const safeDateTimeFormat5 = "TO_TIMESTAMP_TZ('{0}','YYYY-MM-DD HH24:MI:SSXFF TZH:TZM')"

            CreateDataTypes()
            DataTypes.IsDataTypeInUppercase = True

            Dim isExcel As Boolean = DbDataTypes.IsExcelPlatform
            ' The column is converted with TO_CHAR and read back as text under its own name.
            ' FLOAT, NUMBER and both INTERVAL types use this.
            Dim selectNumberFormat As String = "TO_CHAR(""{0}"") AS ""{0}"""
            ' Outside Excel, every date and timestamp literal is an ANSI timestamp literal, and
            ' DATE uses one too.
            Dim safeDateTimeFormat1 As String = "timestamp'{0}'"

            ' character strings
            DataTypes.AddDataType("NVARCHAR2", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("VARCHAR2", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("NCHAR", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("CHAR", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("CLOB", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "TO_CLOB('{0}')")
            DataTypes.AddDataType("NCLOB", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "TO_NCLOB('{0}')")
            DataTypes.AddDataType("LONG", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")

            ' floating point
            DataTypes.AddDataType("BINARY_DOUBLE", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("BINARY_FLOAT", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")

            ' exact numeric
            Dim dbFloat = DataTypes.AddDataType("FLOAT", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2})", """{0}""", True, "{0}", "G")
            Dim dbNumber = DataTypes.AddDataType("NUMBER", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
            ' These are set whether or not the Excel platform is active; GetSpecificDataTypes
            ' decides by precision whether the text form is used.
            dbFloat.ExcelDataType = dbFloat.Clone(selectNumberFormat)
            dbNumber.ExcelDataType = dbNumber.Clone(selectNumberFormat)
            DataTypes.AddDataType("BOOLEAN", DbExcelType.Boolean, DbTypeEx.Double, "{0}", """{0}""", True, "{0}")

            ' datetime types
            Dim safeDateFormat1 As String = If(isExcel, safeDateFormat, safeDateTimeFormat1)
            Dim safeDateTimeFormat6 As String = If(isExcel, safeDateTimeFormat2, safeDateTimeFormat1)
            Dim safeDateTimeFormat7 As String = If(isExcel, safeDateTimeFormat3, safeDateTimeFormat1)
            Dim safeDateTimeFormat8 As String = If(isExcel, safeDateTimeFormat4, safeDateTimeFormat1)
            Dim safeDateTimeFormat9 As String = If(isExcel, safeDateTimeFormat5, safeDateTimeFormat1)
            DataTypes.AddDataType("DATE", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, safeDateFormat1, "yyyy-MM-dd")

            ' TIMESTAMP(9) and the Excel form of TIMESTAMP(7) are selected as text with FF
            ' fractional digits, because .NET formats stop at seven.
            Dim timestampPlatformFormat As String = "TO_CHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF') AS ""{0}"""
            ' The bare TIMESTAMP declaration takes its precision from {2}, so 6 gives
            ' TIMESTAMP(6).
            DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTime, DbTypeEx.DateTime, "TIMESTAMP({2})", """{0}""", True, safeDateTimeFormat6, "yyyy-MM-dd HH:mm:ss")
            DataTypes.AddDataType("TIMESTAMP(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, safeDateTimeFormat6, "yyyy-MM-dd HH:mm:ss")
            Dim dbTimeStamp3 = DataTypes.AddDataType("TIMESTAMP(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, safeDateTimeFormat7, "yyyy-MM-dd HH:mm:ss.fff")
            Dim dbTimeStamp7 = DataTypes.AddDataType("TIMESTAMP(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, safeDateTimeFormat7, "yyyy-MM-dd HH:mm:ss.fffffff")
            Dim dbTimeStamp9 = DataTypes.AddDataType("TIMESTAMP(9)", DbExcelType.String, DbTypeEx.String, "{0}", timestampPlatformFormat, True, "'{0}'")
            If isExcel Then dbTimeStamp7.ExcelDataType = dbTimeStamp7.Clone(timestampPlatformFormat)
            ' As in the plain scheme, precisions 1 and 2 reuse the (3) properties, 4 to 6 reuse
            ' (7), and 8 reuses (9).
            DataTypes.AddDataType("TIMESTAMP(1)", dbTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(2)", dbTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(4)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(5)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(6)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(8)", dbTimeStamp9)

            ' The local-time-zone family repeats the same precision buckets and aliases with its
            ' own names.
            DataTypes.AddDataType("TIMESTAMP WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime, "TIMESTAMP({2}) WITH LOCAL TIME ZONE", """{0}""", True, safeDateTimeFormat6, "yyyy-MM-dd HH:mm:ss")
            DataTypes.AddDataType("TIMESTAMP(0) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, safeDateTimeFormat6, "yyyy-MM-dd HH:mm:ss")
            Dim dbLocalTimeStamp3 = DataTypes.AddDataType("TIMESTAMP(3) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, safeDateTimeFormat7, "yyyy-MM-dd HH:mm:ss.fff")
            Dim dbLocalTimeStamp7 = DataTypes.AddDataType("TIMESTAMP(7) WITH LOCAL TIME ZONE", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, safeDateTimeFormat7, "yyyy-MM-dd HH:mm:ss.fffffff")
            Dim dbLocalTimeStamp9 = DataTypes.AddDataType("TIMESTAMP(9) WITH LOCAL TIME ZONE", DbExcelType.String, DbTypeEx.String, "{0}", timestampPlatformFormat, True, "'{0}'")
            If isExcel Then dbLocalTimeStamp7.ExcelDataType = dbLocalTimeStamp7.Clone(timestampPlatformFormat)
            DataTypes.AddDataType("TIMESTAMP(1) WITH LOCAL TIME ZONE", dbLocalTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(2) WITH LOCAL TIME ZONE", dbLocalTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(4) WITH LOCAL TIME ZONE", dbLocalTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(5) WITH LOCAL TIME ZONE", dbLocalTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(6) WITH LOCAL TIME ZONE", dbLocalTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(8) WITH LOCAL TIME ZONE", dbLocalTimeStamp9)

            ' Time-zone values are read back as text that includes the TZH:TZM offset, matching
            ' the zzz in the .NET format, as in +02:00.
            Dim selectDateTimeFormat2 As String = "TO_CHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF TZH:TZM') AS ""{0}"""
            Dim selectDateTimeFormat3 As String = "TO_CHAR(""{0}"",'YYYY-MM-DD HH24:MI:SS TZH:TZM') AS ""{0}"""
            Dim dbTimeZone = DataTypes.AddDataType("TIMESTAMP WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "TIMESTAMP({2}) WITH TIME ZONE", """{0}""", True, safeDateTimeFormat8, "yyyy-MM-dd HH:mm:ss zzz")
            Dim dbTimeZone0 = DataTypes.AddDataType("TIMESTAMP(0) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, safeDateTimeFormat8, "yyyy-MM-dd HH:mm:ss zzz")
            Dim dbTimeZone3 = DataTypes.AddDataType("TIMESTAMP(3) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, safeDateTimeFormat9, "yyyy-MM-dd HH:mm:ss.fff zzz")
            Dim dbTimeZone7 = DataTypes.AddDataType("TIMESTAMP(7) WITH TIME ZONE", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", """{0}""", True, safeDateTimeFormat9, "yyyy-MM-dd HH:mm:ss.fffffff zzz")
            Dim dbTimeZone9 = DataTypes.AddDataType("TIMESTAMP(9) WITH TIME ZONE", DbExcelType.String, DbTypeEx.String, "{0}", selectDateTimeFormat2, True, "'{0}'")
            dbTimeZone.SafeDataType = dbTimeZone.Clone(selectDateTimeFormat2)
            ' TIMESTAMP(0) WITH TIME ZONE uses the mask without fractional seconds because it has
            ' none.
            dbTimeZone0.SafeDataType = dbTimeZone0.Clone(selectDateTimeFormat3)
            dbTimeZone3.SafeDataType = dbTimeZone3.Clone(selectDateTimeFormat2)
            dbTimeZone7.SafeDataType = dbTimeZone7.Clone(selectDateTimeFormat2)
            DataTypes.AddDataType("TIMESTAMP(1) WITH TIME ZONE", dbTimeZone3)
            DataTypes.AddDataType("TIMESTAMP(2) WITH TIME ZONE", dbTimeZone3)
            DataTypes.AddDataType("TIMESTAMP(4) WITH TIME ZONE", dbTimeZone7)
            DataTypes.AddDataType("TIMESTAMP(5) WITH TIME ZONE", dbTimeZone7)
            DataTypes.AddDataType("TIMESTAMP(6) WITH TIME ZONE", dbTimeZone7)
            ' Precisions 1 and 2 map to (3), 4 to 6 map to (7), and 8 maps to (9), which is
            ' carried as a string.
            DataTypes.AddDataType("TIMESTAMP(8) WITH TIME ZONE", dbTimeZone9)

            ' XML
            Dim dbXml = DataTypes.AddDataType("XMLTYPE", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "XMLTYPE.CREATEXML('{0}')")
            DataTypes.AddDataType("OPAQUE/XMLTYPE", dbXml)
            ' The safe read calls getClobVal on the column, and the flag marks that the expression
            ' needs the column alias.
            dbXml.SafeDataType = dbXml.Clone("""{0}"".getClobVal() AS ""{0}""")
            dbXml.SafeDataType.AliasRequired = True

            ' binary stream
            Dim dbRaw = DataTypes.AddDataType("RAW", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, "HEXTORAW('{0}')")
            Dim dbRaw16 = DataTypes.AddDataType("RAW(16)", DbExcelType.Guid, DbTypeEx.Binary, "{0}({1})", """{0}""", True, "HEXTORAW('{0}')")
            Dim dbBlob = DataTypes.AddDataType("BLOB", DbExcelType.Image, DbTypeEx.Image, "{0}", """{0}""", False, "HEXTORAW('{0}')")
            ' On Excel, RAW and RAW(16) are selected as hex text through RAWTOHEX; RAW(16) is the
            ' GUID type.
            If isExcel Then dbRaw.ExcelDataType = dbRaw.Clone("RAWTOHEX(""{0}"") AS ""{0}""")
            If isExcel Then dbRaw16.ExcelDataType = dbRaw16.Clone("RAWTOHEX(""{0}"") AS ""{0}""")
            If isExcel Then dbBlob.ExcelDataType = dbBlob.Clone(Nothing)
            DataTypes.AddDataType("LANG RAW", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}", """{0}""", False, "'{0}'")

            ' reserved for oracle internal use
            Dim dbRowId = DataTypes.AddDataType("ROWID", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", """{0}""", False, "'{0}'")
            Dim dbURowId = DataTypes.AddDataType("UROWID", DbExcelType.NotSupported, DbTypeEx.Object, "{0}({1})", """{0}""", False, "'{0}'")
            dbRowId.IsReadOnly = True
            dbURowId.IsReadOnly = True

            ' unsupported in Oracle Provider for ODBC
            DataTypes.AddDataType("INTERVAL YEAR TO MONTH", DbExcelType.String, DbTypeEx.String, "{0}", selectNumberFormat, True, "'{0}'")
            With DataTypes.AddDataType("INTERVAL DAY TO SECOND", DbExcelType.Time, DbTypeEx.Duration, "{0}", """{0}""", False, "'{0}'", "G")
                .SafeDataType = .Clone(selectNumberFormat)
            End With

            ' REF CURSOR maps to DbTypeEx.RefCursor.
            DataTypes.AddDataType("REF CURSOR", DbExcelType.Object, DbTypeEx.RefCursor, "{0}", """{0}""", False, "'{0}'")

            ' BFILE has no select expression or literal format, and its Excel type is
            ' NotSupported.
            DataTypes.AddDataType("BFILE", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False)

            RegisterVariantDataType()
        End Sub

        ''' <summary>
        ''' Returns p for the OracleNet provider. Otherwise it prefers ExcelDataType over
        ''' SafeDataType and returns p when neither is set. For FLOAT, p is kept when the precision
        ''' is missing or at most 49 binary digits, about 14.75 decimal digits (49 × 0.30103).
        ''' NUMBER keeps p only when its precision is known and at most 15. So NUMBER(10,2) keeps p,
        ''' while NUMBER(38) or a NUMBER without precision is read as TO_CHAR text.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(
                    provider As DbProvider,
                    isExcel As Boolean, p As DbDataTypeProperties,
                    dataType As String,
                    maxLength As Long?,
                    precision As Integer?,
                    scale As Integer?,
                    columnDefault As String) As DbDataTypeProperties
            ' select types
            Dim selectDataType As DbDataTypeProperties
            If provider.ProviderType = DbProviderType.OracleNet Then
                Return p
            Else
                selectDataType = If(p.ExcelDataType, p.SafeDataType)
            End If
            If selectDataType Is Nothing Then Return p

            ' compatibility
            If provider.ProviderClassType = DbProviderClassType.OleDb Then
                ' A null dataType gives Nothing here, which If treats as False. With OLE DB,
                ' INTERVAL columns keep their base properties.
                If dataType?.StartsWith("INTERVAL", StringComparison.Ordinal) Then
                    Return p
                End If
            End If

            ' types affected by precision
            Select Case dataType
                Case "FLOAT"
                    If Not precision.HasValue OrElse precision.Value <= 49 Then Return p
                Case "NUMBER"
                    If precision.HasValue AndAlso precision.Value <= 15 Then Return p
            End Select

            Return selectDataType
        End Function

    End Class
End Namespace
