' Describes the IBM DB2 dialect to the shared DbServer code. The constructor sets the capability
' flags, the quoting and parameter formats, and the SQL templates for paging, identity lookup and
' procedure and function calls. Its last step is RegisterDataTypes, which maps each DB2 column
' type name to an Excel type, a DbTypeEx, a declaration format, a select expression and a literal
' format. Some types also get an alternative select expression for Excel or for safe reading. For
' each column, GetSpecificDataTypes later chooses between a type's base properties and that
' alternative, based on the provider and the precision.
#If NETCOREAPP Then
Imports System.Data.Common
#End If

Namespace Data.DbCore
    ''' <exclude />
    Friend Class DbServerDB2
        Inherits DbServer

        Friend Sub New()
            ' The base constructor receives the server type; every property set below overrides
            ' its defaults for DB2.
            MyBase.New(DbServerType.DB2)

            Name = "IBM DB2"
            DefaultProvider = "Provider=IBMDADB2"
            ' The port follows the server name after a colon, as in host:port.
            PortDelimiter = ":"

            ' server
            IsServerSupported = True
            IsServerRequired = True
            IsServerNameCaseSensitive = False

            ' database
            IsDatabaseSupported = True
            IsDatabaseDiscoverable = False

            ' security
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = True

            ' timeOut
            IsCommandTimeoutSupported = True

            ' dialect
            IsSqlDB = True
            IsStoredProcedureSupported = True
            IsTransactionSupported = True
            IsMultiCommandsSupported = False
            IsFrameworkSupported = True
            IsQueryListSupported = True
            IsSavingChangesSupported = True

            ' schema
            IsSchemaRequired = True
            IsSchemaSupported = True

            ' database objects
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False

            ' columns
            IsColumnNameInUppercase = True
            IsColumnNameInLowercase = False

            ' name format
            ObjectNameFormat = """{0}"""
            ColumnNameFormat = """{0}"""
            ' This produces named-argument text: a parameter called Id becomes "Id" => followed by
            ' its value.
            ParameterNameFormat = """{0}"" => "
            ' Parameters in code are written with a colon prefix, as in :Id; command parameters
            ' are named from P{0}, so 1 gives P1.
            CodeParameterFormat = ":{0}"
            CommandParameterNameFormat = "P{0}"
            ' The Oracle parameter pattern and regex are reused because both dialects write
            ' parameters with the same colon prefix.
            SqlParameterPattern = OracleParameterPattern
            SqlParameterRegex = OracleParameterRegex

            ' scripting commands
            ScriptPrintCommand = "echo"

            ' execute formats for procedures and functions
            SelectFunctionFormat = "SELECT * FROM TABLE({0}({1}))"
            ExecuteProcedureFormat = AnsiCallFormat
            ' Scalar functions are selected from SYSIBM.SYSDUMMY1, a one-row table, so the call
            ' returns exactly one value.
            ExecuteFormats.Add("FUNCTION_SCALAR", "SELECT {0} ({1}) FROM SYSIBM.SYSDUMMY1")
            ExecuteFormats.Add("FUNCTION_TABLE", SelectFunctionFormat)
            ' This entry reads the FUNCTION_SCALAR text that is already stored, so it must stay
            ' after the line that adds that entry.
            ExecuteFormats.Add("FUNCTION_SCALAR_NET", ExecuteFormats("FUNCTION_SCALAR"))
            ExecuteFormats.Add("FUNCTION_TABLE_NET", SelectFunctionFormat)

            ' select top clause
            SelectTopFormat = "SELECT{0}FROM{1}{2}{3} FETCH FIRST {4} ROWS ONLY"
            SelectTopSkipFormat = AnsiSelectTopSkipFormat
            OrderByNullFirst = " NULLS FIRST"
            ' The argument order is table {0}, column {1}, limit {2}, and {1} appears twice, so
            ' column Region and limit 50 give distinct Region values ordered by Region, capped at
            ' 50 rows.
            SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} FETCH FIRST {2} ROWS ONLY"
            ' IDENTITY_VAL_LOCAL returns the last identity value generated in the current session,
            ' read through the one-row dummy table.
            SelectIdentity = "SELECT IDENTITY_VAL_LOCAL() AS LAST_ID FROM SYSIBM.SYSDUMMY1"
            ' The total line ends with two CRLFs, so the next script output starts after a blank
            ' line.
            PrintTotalFormat = "echo Processed {0} total records" & vbCrLf & vbCrLf

            ' system function to get the database name
            GetDatabaseName = "SELECT CURRENT_SERVER AS NAME FROM SYSIBM.SYSDUMMY1"

            ' Only the current server is returned. CanConnect is 1 when the user holds DBADM or
            ' CONNECT authority, and no row comes back if SYSCAT.DBAUTH has no entry for
            ' CURRENT_USER.
            GetDatabases = "SELECT CURRENT_SERVER AS NAME, CASE WHEN DBADMAUTH = 'Y' OR CONNECTAUTH = 'Y' THEN 1 ELSE 0 END AS CanConnect FROM SYSCAT.DBAUTH WHERE GRANTEE = CURRENT_USER"

            ' information schema
            InformationSchemaObjectParameters = "SYSCAT.ROUTINEPARMS"
            ' This builds one literal row shaped like SYSCAT.ROUTINEPARMS. {2} is left unquoted so
            ' the ordinal stays numeric, and 0 + NULL produces a numeric NULL column instead of an
            ' untyped NULL.
            InformationSchemaObjectParameterFormatString = " '{0}' AS ROUTINESCHEMA, '{1}' AS ROUTINENAME, {2} AS ORDINAL, 'P' AS ROWTYPE, '{3}' AS PARMNAME, '{4}' AS TYPENAME, 0 + NULL AS LENGTH, 0 + NULL AS SCALE"
            DataTypeNameInt64 = "bigint"
            DataTypeNameDouble = "double"
            DataTypeNameDecimal = "decimal"
            ' This runs last because the type table depends on nothing set after it.
            RegisterDataTypes()
        End Sub

        Protected Overrides Sub RegisterDataTypes()
            ' A TIME value is turned into a fraction of a day. For 06:00:00, MIDNIGHT_SECONDS
            ' gives 21600, and 21600/86400 = 0.25. The 1.0* forces decimal rather than integer
            ' division.
            Const selectTimeFormat = "1.0*MIDNIGHT_SECONDS(""{0}"")/86400 AS ""{0}"""
            ' A 16-byte value is shown as hyphenated hex text in the 8-4-4-4-12 grouping.
            Const selectBinaryCharacterFormat = "VARCHAR_FORMAT_BIT(CAST(""{0}"" AS CHAR(16) FOR BIT DATA),'xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx') AS ""{0}"""
            Const selectXmlFormat = "XMLSERIALIZE(""{0}"" AS CLOB) AS ""{0}"""

            ' The table must be created before any AddDataType call, and every name below is
            ' registered in uppercase.
            CreateDataTypes()
            DataTypes.IsDataTypeInUppercase = True

            Dim isExcel As Boolean = DbDataTypes.IsExcelPlatform
            ' The arguments are, in order: the type name, the Excel type, the DbTypeEx, the
            ' declaration format, the select expression, a flag and the literal format. For
            ' VARCHAR with {1} = 50 the declaration is VARCHAR(50), and a value abc is written as
            ' 'abc'.
            DataTypes.AddDataType("VARCHAR", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("CHARACTER", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
            DataTypes.AddDataType("VARGRAPHIC", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "'{0}'")
            DataTypes.AddDataType("GRAPHIC", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", False, "'{0}'")
            DataTypes.AddDataType("CLOB", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "CLOB('{0}')")
            DataTypes.AddDataType("DBCLOB", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", False, "DBCLOB('{0}')")
            DataTypes.AddDataType("LONG VARCHAR", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")
            DataTypes.AddDataType("LONG VARGRAPHIC", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")

            DataTypes.AddDataType("BOOLEAN", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")

            ' The trailing "G" is the .NET general format string used for numeric values.
            DataTypes.AddDataType("INTEGER", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("TINYINT", DbExcelType.Integer, DbTypeEx.Byte, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("SMALLINT", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("BIGINT", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")
            DataTypes.AddDataType("DOUBLE", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
            ' DECIMAL is declared from {2} and {3}, so precision 10 and scale 2 give
            ' DECIMAL(10,2). Its safe type reads the value as VARCHAR text.
            Dim dbDecimal = DataTypes.AddDataType("DECIMAL", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
            dbDecimal.SafeDataType = dbDecimal.Clone("VARCHAR(""{0}"") AS ""{0}""")
            Dim dbDecFloat = DataTypes.AddDataType("DECFLOAT", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2})", """{0}""", True, "{0}", "G")
            dbDecFloat.SafeDataType = dbDecimal.Clone("VARCHAR(""{0}"") AS ""{0}""")
            DataTypes.AddDataType("REAL", DbExcelType.Double, DbTypeEx.Single, "{0}", """{0}""", True, "{0}", "G")

            ' date time types
            Dim dbTime = DataTypes.AddDataType("TIME", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")
            If isExcel Then dbTime.ExcelDataType = dbTime.Clone(selectTimeFormat)
            DataTypes.AddDataType("Date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")
            Dim selectDateTimeFormat1 As String = "VARCHAR_FORMAT(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF3') AS ""{0}"""
            Dim selectDateTimeFormat2 As String = "VARCHAR_FORMAT(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF7') AS ""{0}"""
            Dim selectDateTimeFormat3 As String = "VARCHAR_FORMAT(""{0}"",'YYYY-MM-DD HH24:MI:SS.FF12') AS ""{0}"""
            ' The bare TIMESTAMP declaration takes its precision from {3}, so 6 gives
            ' TIMESTAMP(6).
            DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({3})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
            DataTypes.AddDataType("TIMESTAMP(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
            Dim dbTimeStamp3 = DataTypes.AddDataType("TIMESTAMP(3)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
            Dim dbTimeStamp7 = DataTypes.AddDataType("TIMESTAMP(7)", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
            ' .NET DateTime formats stop at seven fractional digits, so TIMESTAMP(9) is carried as
            ' a string formatted with FF12.
            Dim dbTimeStamp9 = DataTypes.AddDataType("TIMESTAMP(9)", DbExcelType.String, DbTypeEx.String, "{0}", selectDateTimeFormat3, False, "'{0}'")
            ' On Excel, TIMESTAMP(3) and TIMESTAMP(7) are selected as text with 3 or 7 fractional
            ' digits.
            If isExcel Then dbTimeStamp3.ExcelDataType = dbTimeStamp3.Clone(selectDateTimeFormat1)
            If isExcel Then dbTimeStamp7.ExcelDataType = dbTimeStamp7.Clone(selectDateTimeFormat2)
            ' These names reuse the registered properties: precisions 1 and 2 act as 3; 4 to 6 act
            ' as 7; 8 and 10 to 12 act as 9. A TIMESTAMP(5) column is therefore formatted with
            ' seven fractional digits.
            DataTypes.AddDataType("TIMESTAMP(1)", dbTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(2)", dbTimeStamp3)
            DataTypes.AddDataType("TIMESTAMP(4)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(5)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(6)", dbTimeStamp7)
            DataTypes.AddDataType("TIMESTAMP(8)", dbTimeStamp9)
            DataTypes.AddDataType("TIMESTAMP(10)", dbTimeStamp9)
            DataTypes.AddDataType("TIMESTAMP(11)", dbTimeStamp9)
            DataTypes.AddDataType("TIMESTAMP(12)", dbTimeStamp9)

            ' binary types
            Dim safeBinaryFormat As String = "BINARY(X'{0}')"
            Dim safeBlobFormat As String = "BLOB(X'{0}')"
            Dim selectHexFormat As String = "RAWTOHEX(""{0}"") AS ""{0}"""
            ' Binary literals are written as hex, so the bytes 0A 1B become BINARY(X'0A1B'); on
            ' Excel the value is selected as hex text through RAWTOHEX.
            Dim dbBinary = DataTypes.AddDataType("BINARY", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", """{0}""", False, safeBinaryFormat)
            Dim dbBinary16 = DataTypes.AddDataType("VARBINARY", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, safeBinaryFormat)
            If isExcel Then dbBinary.ExcelDataType = dbBinary.Clone(selectHexFormat)
            If isExcel Then dbBinary16.ExcelDataType = dbBinary.Clone(selectHexFormat)
            DataTypes.AddDataType("BLOB", DbExcelType.Image, DbTypeEx.Image, "{0}", """{0}""", False, safeBlobFormat)

            ' BINARY(16) is treated as a GUID. On Excel it is selected as hyphenated text and its
            ' literals are parsed from hyphenated text. Elsewhere the column is selected as is,
            ' and the literal is 0x followed by the hex digits.
            Dim selectGuidFormat As String = If(isExcel, selectBinaryCharacterFormat, """{0}""")
            Dim guidParameterFormat As String = If(isExcel, "VARCHAR_BIT_FORMAT('{0}','xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx')", "0x{0}")
            DataTypes.AddDataType("BINARY(16)", DbExcelType.Guid, DbTypeEx.Binary, "{0}", selectGuidFormat, False, guidParameterFormat)

            Dim safeXmlFormat As String = "XMLPARSE(DOCUMENT '{0}' PRESERVE WHITESPACE)"
            ' XML literals go through XMLPARSE with whitespace preserved. The safe select
            ' expression serializes the column to CLOB.
            With DataTypes.AddDataType("XML", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, safeXmlFormat)
                .SafeDataType = .Clone(selectXmlFormat)
            End With

            ' DATALINK has no select expression or literal format, and its Excel type is
            ' NotSupported.
            DataTypes.AddDataType("DATALINK", DbExcelType.NotSupported, DbTypeEx.Object, "{0}", Nothing, False)

            RegisterVariantDataType()
        End Sub

        ''' <summary>
        ''' Returns the base properties p for the DB2Net provider. Otherwise it prefers
        ''' ExcelDataType, then SafeDataType, and falls back to p when neither is set. DECIMAL keeps
        ''' p when its precision is known and at most 15, which is within a double's roughly 15
        ''' significant digits. So DECIMAL(10,2) keeps p, while DECIMAL(31,2) or a DECIMAL of
        ''' unknown precision is read as VARCHAR text.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(
                    provider As DbProvider,
                    isExcel As Boolean, p As DbDataTypeProperties,
                    dataType As String,
                    maxLength As Long?,
                    precision As Integer?,
                    scale As Integer?,
                    columnDefault As String) As DbDataTypeProperties

            If provider.ProviderType = DbProviderType.DB2Net Then Return p
            ' specific data type
            Dim selectDataType = If(p.ExcelDataType, p.SafeDataType)
            If selectDataType Is Nothing Then Return p

            Select Case dataType
                Case "DECIMAL"
                    If precision.HasValue AndAlso precision.Value <= 15 Then Return p
            End Select
            Return selectDataType
        End Function

    End Class
End Namespace
