' Describes SQLite to the shared DbServer machinery. The constructor fills the base-class
' capability flags, identifier and parameter formats and SQL templates, then calls
' RegisterDataTypes. RegisterDataTypes maps SQLite type names, and many names used by other
' databases, onto DbTypeEx and DbExcelType entries with declaration, literal and display formats.
' GetSpecificDataTypes is consulted per column afterwards. For providers that are not .Net class
' types it swaps an entry for its ExcelDataType or SafeDataType variant, and this class creates
' such variants only for the binary types, and only when IsExcelPlatform is true.
Imports Galtario.Data


Namespace Data.DbCore

    Friend Class DbServerSQLite
        Inherits DbServer

        ''' <summary>
        ''' Passes DbServerType.SQLite to the base, and calls RegisterDataTypes only after every
        ''' setting below has been assigned.
        ''' </summary>
        Friend Sub New()
            MyBase.New(DbServerType.SQLite)

            Me.Name = "SQLite"

            Me.DefaultProvider = "System.Data.SQLite"   '.Net or OLEDB
            ' Together these flags describe a file-based connection: no server or database name, a
            ' file name, an optional password, and no user name or integrated security.
            Me.IsServerSupported = False
            Me.IsServerRequired = False
            Me.IsServerNameCaseSensitive = False

            Me.IsDatabaseSupported = False
            Me.IsDatabaseDiscoverable = False
            Me.IsFileNameSupported = True
            Me.IsIntegratedSecuritySupported = False
            Me.IsIntegratedSecurityByDefault = False
            Me.IsUserNameSupported = False
            Me.IsPasswordSupported = True
            Me.IsPasswordRequired = False
            Me.IsCommandTimeoutSupported = False

            Me.IsFileNameSupported = True
            ' Uses the pipe-separated description|pattern pairs of .NET file dialog filters,
            ' listing *.db first and then all files.
            Me.FileNameFilter = "SQLite Databases (*.db)|*.db|All files (*.*)|*.*"

            Me.IsSqlDB = True
            Me.IsStoredProcedureSupported = False
            Me.IsTransactionSupported = True
            Me.IsMultiCommandsSupported = False
            Me.IsFrameworkSupported = True
            Me.IsQueryListSupported = True
            Me.IsSavingChangesSupported = True

            Me.IsSchemaRequired = False
            Me.IsSchemaSupported = False

            'https://www.sqlite.org/lang_keywords.html
            Me.IsDatabaseObjectInUppercase = False
            ' All four case flags are False, so object and column names are neither upper- nor
            ' lower-cased.
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            ' Names are wrapped in double quotes, so a table Order Items is written as "Order
            ' Items" and keeps its spaces and case.
            Me.ObjectNameFormat = """{0}"""
            Me.ColumnNameFormat = """{0}"""
            'ParameterNameFormat does not apply to SQLite
            Me.ParameterNameFormat = ""
            'SQLite supports only @ in query
            Me.CodeParameterFormat = "@{0}"
            'parameters in .Net are nameless
            Me.CommandParameterNameFormat = "@P{0}"

            ' CodeParameterFormat turns a name id into @id, which is why the @-style SqlServer
            ' pattern and regex are reused to find parameters in query text.
            ' CommandParameterNameFormat names command parameters by position, so index 1 gives
            ' @P1.
            Me.SqlParameterPattern = SqlServerParameterPattern
            Me.SqlParameterRegex = DbServer.SqlServerParameterRegex

            Me.SelectTopFormat = AnsiSelectTopFormat
            Me.SelectTopSkipFormat = AnsiSelectTopSkipFormat

            ' Filled positionally with table, column and row limit: table t, column c and 100 give
            ' SELECT DISTINCT c FROM t ORDER BY c LIMIT 100.
            Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"

            ' last_insert_rowid() reports the rowid of the most recent insert on the same
            ' connection, so this query must run on the connection that did the insert, after it.
            Me.SelectIdentity = "SELECT last_insert_rowid() AS LAST_ID"
            ' {0} is the ORDER BY list, for example ROW_NUMBER() OVER(ORDER BY "Id").
            Me.SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})"

            Me.InformationSchemaObjectParameters = Nothing

            Me.GetDatabaseName = "PRAGMA database_list;"

            ' Builds a one-row parameter description from literals. Only ORDINAL_POSITION is
            ' unquoted, so main, p, 1, @a and int give 'main' AS SPECIFIC_SCHEMA, 'p' AS
            ' SPECIFIC_NAME, 1 AS ORDINAL_POSITION, '@a' AS PARAMETER_NAME, 'int' AS DATA_TYPE.
            Me.InformationSchemaObjectParameterFormatString = "'{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE"

            ' Each of these three names is also registered as a type in RegisterDataTypes: bigint,
            ' double and decimal.
            Me.DataTypeNameInt64 = "bigint"
            Me.DataTypeNameDouble = "double"
            Me.DataTypeNameDecimal = "decimal"

            Me.RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Builds the SQLite type registry. The long AddDataType overload creates an entry from a
        ''' name, DbExcelType, DbTypeEx, declaration format, quoted column format, a flag, a literal
        ''' format and an optional display format. The two-argument overload registers another name
        ''' against an entry returned earlier.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()

            ' Runs before any AddDataType call, because every later line goes through
            ' Me.DataTypes.
            Me.CreateDataTypes()

            Me.DataTypes.IsDataTypeInLowercase = True

            ' Read once, so the binary block near the end can decide whether to attach hex
            ' projections.
            Dim IsExcel As Boolean = DbDataTypes.IsExcelPlatform

            'https://www.sqlite.org/datatype3.html

            Dim varchar_dt = Me.DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
            ' The literal format '{0}' wraps text in single quotes, so abc becomes 'abc'. char is
            ' kept apart from varchar because it maps to StringFixedLength.
            Dim char_dt = Me.DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
            Dim ntext_dt = Me.DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")

            ' Each alias below points at an entry created above, so nvarchar and varchar2 take
            ' varchar's DbTypeEx and formats, and the rest follow char or text.
            Me.DataTypes.AddDataType("nvarchar", varchar_dt)
            Me.DataTypes.AddDataType("varchar2", varchar_dt)  'https://www.sqlite.org/lang_keywords.html
            Me.DataTypes.AddDataType("nchar", char_dt)
            Me.DataTypes.AddDataType("ntext", ntext_dt)
            Me.DataTypes.AddDataType("longtext", ntext_dt)
            Me.DataTypes.AddDataType("memo", ntext_dt)
            Me.DataTypes.AddDataType("note", ntext_dt)
            Me.DataTypes.AddDataType("xml", ntext_dt)
            Me.DataTypes.AddDataType("sysname", ntext_dt)
            Me.DataTypes.AddDataType("string", ntext_dt)
            Me.DataTypes.AddDataType("clob", ntext_dt)
            Me.DataTypes.AddDataType("dbclob", ntext_dt)   'IBM Informix

            ' The boolean literal format is a bare {0}, with no quotes.
            Dim boolean_dt = Me.DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")
            Me.DataTypes.AddDataType("bool", boolean_dt)
            Me.DataTypes.AddDataType("logical", boolean_dt)  'Firebird
            Me.DataTypes.AddDataType("yesno", boolean_dt)    'MS Access

            ' bit is a separate entry, but it has the same settings as boolean.
            Me.DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")

            ' The display format G prints numbers without group separators, so 1234.5 is shown as
            ' 1234.5.
            Me.DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", """{0}""", True, "{0}", "G")

            ' Here smallint reads as Int32, the same as integer.
            Dim int16_dt = Me.DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            Dim int32_dt = Me.DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
            'SQLite returns LONG from COUNT()
            Dim int64_dt = Me.DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

            ' int and mediumint resolve to integer (Int32), while identity, long and counter below
            ' resolve to bigint (Int64).
            Me.DataTypes.AddDataType("int", int32_dt)
            Me.DataTypes.AddDataType("mediumint", int32_dt)
            'MS Access
            Me.DataTypes.AddDataType("identity", int64_dt)
            Me.DataTypes.AddDataType("long", int64_dt)
            Me.DataTypes.AddDataType("counter", int64_dt) 'MS Access

            Dim double_dt = Me.DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")

            ' The declaration uses positions 2 and 3 and skips 1, so a precision of 18 and a scale
            ' of 2 produce decimal(18,2). money is declared by its bare name.
            Dim decimal_dt = Me.DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
            Dim money_dt = Me.DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Decimal, "{0}", """{0}""", True, "{0}", "G") 'MS Access

            Dim number_dt = Me.DataTypes.AddDataType("number", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")

            ' float, real and single all resolve to the double entry, which maps to Double with
            ' display format G.
            Me.DataTypes.AddDataType("float", double_dt)
            Me.DataTypes.AddDataType("real", double_dt)
            Me.DataTypes.AddDataType("single", double_dt)  'Sybase SQL Anywhere has real and double precision synonymous
            ' numeric shares decimal's declaration with precision and scale.
            Me.DataTypes.AddDataType("numeric", decimal_dt)

            Me.DataTypes.AddDataType("smallmoney", money_dt)
            Me.DataTypes.AddDataType("currency", money_dt)  'MS Access

            ' The separators are quoted because .NET TimeSpan custom formats need that, whereas
            ' the DateTime patterns below accept bare colons. A value of 13:05:07.25 is shown as
            ' 13:05:07.250.
            Me.DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fff")
            Me.DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")
            Me.DataTypes.AddDataType("smalldate", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")  'IBM Informix
            ' datetime and timestamp keep milliseconds (.fff), while smalldatetime below stops at
            ' whole seconds.
            Me.DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
            Me.DataTypes.AddDataType("smalldatetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")  'IBM Informix
            Me.DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
            Me.DataTypes.AddDataType("datetime2", DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
            ' zzz appends the UTC offset, such as +02:00.
            Me.DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}({2})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")

            'https://msdn.microsoft.com/en-us/library/ms173829.aspx
            'The sql_variant data type can store any SQL-defined data type, except text, ntext, timestamp, and sql_variant values.
            Me.DataTypes.AddDataType("sql_variant", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")
            ' These names are handled as plain quoted strings.
            Me.DataTypes.AddDataType("rowversion", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")
            Me.DataTypes.AddDataType("hierarchyid", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")

            ' GUIDs get a single-quoted literal, and uniqueidentifier resolves to this entry.
            Dim guid_dt = Me.DataTypes.AddDataType("guid", DbExcelType.Guid, DbTypeEx.Guid, "{0}", """{0}""", True, "'{0}'")

            Me.DataTypes.AddDataType("uniqueidentifier", guid_dt)

            ' Filled with hex digits such as 0AFF, the literal becomes X'0AFF', which is SQLite's
            ' blob literal form.
            Dim blob_dt = Me.DataTypes.AddDataType("blob", DbExcelType.Image, DbTypeEx.Image, "{0}", """{0}""", False, "X'{0}'") 'IBM Informix; Sybase SQL Anywhere; BLOB, TINYBLOB, MEDIUMBLOB and LONGBLOB are used as well
            ' binary maps to DbExcelType.Binary and declares a length. varbinary also declares a
            ' length but maps to Image, like blob.
            Dim binary_dt = Me.DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", """{0}""", False, "X'{0}'") 'fixed length
            Dim varbinary_dt = Me.DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", """{0}""", False, "X'{0}'")

            ' These names all resolve to the blob entry.
            Me.DataTypes.AddDataType("image", blob_dt)
            Me.DataTypes.AddDataType("raw", blob_dt)  'max length 2000 bytes in Oracle, longer BLOBs are stored in OLE object
            Me.DataTypes.AddDataType("oleobject", blob_dt)
            Me.DataTypes.AddDataType("general", blob_dt)  'MS Access

            ' Projects a column Photo as HEX("Photo") AS "Photo", which turns the bytes into hex
            ' text under the same column name.
            Dim image_xlf As String = "HEX(""{0}"") AS ""{0}"""

            ' Only under IsExcelPlatform do the three binary entries gain the variants that
            ' GetSpecificDataTypes returns for non-.Net providers.
            If IsExcel Then

                blob_dt.ExcelDataType = blob_dt.Clone(image_xlf)
                binary_dt.ExcelDataType = binary_dt.Clone(image_xlf)
                varbinary_dt.ExcelDataType = varbinary_dt.Clone(image_xlf)

            End If

            ' any maps to Object, with a bare literal.
            Me.DataTypes.AddDataType("any", DbExcelType.Object, DbTypeEx.Object, "{0}", """{0}""", True, "{0}")

            ' Runs after all the explicit types are registered.
            Me.RegisterVariantDataType()

        End Sub

        ''' <summary>
        ''' Picks the entry used for a column. .Net provider class types keep the registered entry.
        ''' Any other provider gets the ExcelDataType variant, else the SafeDataType variant, else
        ''' the original entry. The other arguments are not consulted here.
        ''' </summary>
        Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties,
                                                                 dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?,
                                                                 columnDefault As String) As DbDataTypeProperties

            If provider.ProviderClassType = DbProviderClassType.Net Then
                Return p
            End If

            ' For example, a blob column read through a non-.Net provider after the
            ' IsExcelPlatform setup gets the HEX projection.
            Dim x As DbDataTypeProperties = p.ExcelDataType
            If x Is Nothing Then
                x = p.SafeDataType
            End If
            If x Is Nothing Then
                ' Reached by each type to which this class gives neither variant.
                Return p
            End If
            Return x

        End Function

    End Class

End Namespace
