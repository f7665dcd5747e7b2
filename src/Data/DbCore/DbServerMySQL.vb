' Describes the MySQL dialect to the shared DbServer machinery. The constructor sets capability
' flags, backtick quoting, parameter syntax and the SQL templates for paging, identity, function
' calls and database discovery, then registers the column data types. RegisterDataTypes maps each
' MySQL type name to a .NET type, a spreadsheet type, and DDL, select and literal formats. It
' keeps references to the binary and UUID entries in private fields. GetSpecificDataTypes later
' uses those references to turn a BINARY(16) column with a UUID default into a UUID type, or to
' swap in a CAST-based entry for providers other than the .NET one.
Imports Galtario.Data.DbCore
Imports Galtario.Data.Providers

Namespace Data.DbCore
Friend Class DbServerMySQL
	Inherits DbServer

	Friend Sub New()
		MyBase.New(DbServerType.MySQL)

		Name = "MySQL"
		DefaultProvider = Nothing

		PortDelimiter = ";Port="

		IsServerSupported = True
		IsServerRequired = False
		IsServerNameCaseSensitive = False

		IsDatabaseSupported = True
		IsDatabaseDiscoverable = True
		IsFileNameSupported = False

		IsIntegratedSecuritySupported = False
		IsIntegratedSecurityByDefault = False

		IsUserNameSupported = True
		IsPasswordSupported = True
		IsPasswordRequired = False
		IsCommandTimeoutSupported = True

		IsSqlDB = True
		IsStoredProcedureSupported = True
		IsTransactionSupported = True
		IsMultiCommandsSupported = False
		IsFrameworkSupported = True
		IsQueryListSupported = True
		IsSavingChangesSupported = True

		IsSchemaRequired = False
		IsSchemaSupported = True
		IsDatabaseObjectInUppercase = False
		' Object names are treated as lowercase, while column names keep their case because both
		' column flags are False.
		IsDatabaseObjectInLowercase = True
		IsColumnNameInUppercase = False
		IsColumnNameInLowercase = False

		DelimitedChar = "`"c

		ObjectNameFormat = "`{0}`"
		ColumnNameFormat = "`{0}`"
		ParameterNameFormat = ""
		CodeParameterFormat = ":{0}"
		' SQL text uses the Oracle-style parameter pattern shared from DbServer, which pairs with
		' CodeParameterFormat so that a parameter named id is written :id.
		SqlParameterPattern = OracleParameterPattern
		SqlParameterRegex = DbServer.OracleParameterRegex

		SelectFunctionFormat = "SELECT {0}({1})"
		ExecuteProcedureFormat = AnsiCallFormat
		' The FUNCTION entry takes the string value SelectFunctionFormat holds at this moment, so
		' it must follow that assignment; a function f with arguments 1,2 becomes SELECT f(1,2).
		ExecuteFormats.Add("FUNCTION", SelectFunctionFormat)

		SelectTopFormat = AnsiSelectTopFormat
		' MySQL's LIMIT puts the offset first, so {5} (rows to skip) comes before {4} (rows to
		' take); skipping 20 and taking 10 gives LIMIT 20,10.
		SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} LIMIT {5},{4}"
		SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"
		' LAST_INSERT_ID reports the value generated on the current connection, so this has to run
		' on the same connection as the insert.
		SelectIdentity = "SELECT LAST_INSERT_ID() AS LAST_ID"

		GetDatabaseName = "SELECT DATABASE() AS NAME"
		GetDatabases = "SHOW DATABASES"

		InformationSchemaObjectParameters = Nothing
		' With no parameter catalog view set, each parameter is described by this select list; 0 +
		' NULL yields a NULL numeric column, so length, precision and scale come back empty but
		' typed as numbers.
		InformationSchemaObjectParameterFormatString = " '{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHARACTER_MAXIMUM_LENGTH, 0 + NULL AS NUMERIC_PRECISION, 0 + NULL AS NUMERIC_SCALE"

		DataTypeNameInt64 = "bigint"
		DataTypeNameDouble = "double precision"
		DataTypeNameDecimal = "decimal"

		_ParamListParser = AddressOf DbMySQL.ParamListParser
		RegisterDataTypes()
	End Sub

	Protected Overrides Sub RegisterDataTypes()
		CreateDataTypes()
		DataTypes.IsDataTypeInLowercase = True
		' When d is True, several types get an ExcelDataType clone that reads the column through a
		' conversion, and the UUID formats below switch to BIN_TO_UUID and UUID_TO_BIN.
		Dim d As Boolean = DbDataTypes.IsExcelPlatform
		' The CAST reuses the column name as its alias, so the result column keeps its original
		' name.
		Dim cf As String = "CAST(`{0}` AS char) AS `{0}`"
		Const f As String = "`{0}`"

		' string primitive DataTypes
		DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", f, True, "'{0}'")
		' In the DDL format {0} is the type name; varchar and char add one value in parentheses
		' ({1}), while the text types take none.
		DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", f, True, "'{0}'")

		DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", f, False, "'{0}'")
		DataTypes.AddDataType("tinytext", DbExcelType.String, DbTypeEx.String, "{0}", f, False, "'{0}'")
		DataTypes.AddDataType("mediumtext", DbExcelType.String, DbTypeEx.String, "{0}", f, False, "'{0}'")
		DataTypes.AddDataType("longtext", DbExcelType.String, DbTypeEx.String, "{0}", f, False, "'{0}'")

		' integer primitive DataTypes
		DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("mediumint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", f, True, "{0}", "G")
		DataTypes.AddDataType("year", DbExcelType.Integer, DbTypeEx.Int16, "{0}({2})", f, True, "{0}", "G")

		' double primitive DataTypes
		DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, "{0}", f, True, "{0}", "G")	' = double precision
		DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", f, True, "{0}", "G")

		' decimal
		Dim dc As DbDataTypeProperties = DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", f, True, "{0}", "G")
		' The char-cast variant of decimal is only picked by GetSpecificDataTypes when the
		' precision exceeds 15.
		If d Then dc.ExcelDataType = dc.Clone(cf)

		' boolean and bit
		Dim bit0 As DbDataTypeProperties = DataTypes.AddDataType("bit", DbExcelType.Integer, DbTypeEx.UInt64, "{0}({2})", f, True, "{0}")
		DataTypes.AddDataType("bit(1)", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", f, True, "{0}")
		If DbDataTypes.IsExcelPlatform Then
			bit0.ExcelDataType = bit0.Clone("CAST(`{0}` AS unsigned) AS `{0}`")
		End If

		' Date
		DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", f, True, "'{0}'", "yyyy-MM-dd")

		' Time datatypes
		DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({2})", f, True, "'{0}'", "HHH:mm:ss")
		DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", f, True, "'{0}'", "HHH:mm:ss")

		Dim t3 As DbDataTypeProperties = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", f, True, "'{0}'", "HHH:mm:ss.fff")
		Dim t6 As DbDataTypeProperties = DataTypes.AddDataType("time(6)", DbExcelType.Time, DbTypeEx.Time, "{0}", f, True, "'{0}'", "HHH:mm:ss.ffffff")
		' SafeDataType is set whatever the platform, so any non-.NET provider reads
		' fractional-second time columns through the char cast.
		t3.SafeDataType = t3.Clone(cf)
		t6.SafeDataType = t6.Clone(cf)
		' Precisions 1 and 2 share the millisecond entry, and 4 and 5 share the microsecond one;
		' time(2) therefore formats values as HHH:mm:ss.fff with three fraction digits.
		DataTypes.AddDataType("time(1)", t3)
		DataTypes.AddDataType("time(2)", t3)
		DataTypes.AddDataType("time(4)", t6)
		DataTypes.AddDataType("time(5)", t6)

		' DateTime
		DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("datetime(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")

		Dim dt3 As DbDataTypeProperties = DataTypes.AddDataType("datetime(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		Dim dt6 As DbDataTypeProperties = DataTypes.AddDataType("datetime(6)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
		' Unlike time and timestamp, fractional datetime columns get their cast only as
		' ExcelDataType and only on the Excel platform.
		If d Then dt3.ExcelDataType = dt3.Clone(cf)
		If d Then dt6.ExcelDataType = dt6.Clone(cf)
		DataTypes.AddDataType("datetime(1)", dt3)
		DataTypes.AddDataType("datetime(2)", dt3)
		DataTypes.AddDataType("datetime(4)", dt6)
		DataTypes.AddDataType("datetime(5)", dt6)

		DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({2})", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")

		Dim ts3 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		Dim ts6 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(6)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", f, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
		' Timestamp follows the same pattern as time: an unconditional safe cast, with precisions
		' 1–2 and 4–5 aliased to the 3- and 6-digit entries.
		ts3.SafeDataType = ts3.Clone(cf)
		ts6.SafeDataType = ts6.Clone(cf)
		DataTypes.AddDataType("timestamp(1)", ts3)
		DataTypes.AddDataType("timestamp(2)", ts3)
		DataTypes.AddDataType("timestamp(4)", ts6)
		DataTypes.AddDataType("timestamp(5)", ts6)

		' enum and set data types
		DataTypes.AddDataType("enum", DbExcelType.String, DbTypeEx.String, "{0}", f, True, "'{0}'")
		DataTypes.AddDataType("set", DbExcelType.String, DbTypeEx.String, "{0}", f, True, "'{0}'")

		' JSON Type
		Dim js As DbDataTypeProperties = DataTypes.AddDataType("json", DbExcelType.String, DbTypeEx.String, "{0}", f, True, "'{0}'")
		' json is also read through the char cast whenever a non-.NET provider is used.
		js.SafeDataType = js.Clone(cf)

		' Geometry
		Dim g As String = "ST_AsText(`{0}`) AS `{0}`"
		' Geometry columns are read as well-known text through ST_AsText and written back through
		' the matching ST_...FromText constructor.
		DataTypes.AddDataType("point", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_PointFromText('{0}')")
		DataTypes.AddDataType("linestring", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_LineStringFromText('{0}')")
		DataTypes.AddDataType("polygon", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_PolygonFromText('{0}')")
		DataTypes.AddDataType("multipoint", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_MultiPointFromText('{0}')")
		DataTypes.AddDataType("multilinestring", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_MultiLineStringFromText('{0}')")
		DataTypes.AddDataType("multipolygon", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_MultiPolygonFromText('{0}')")
		DataTypes.AddDataType("geometry", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_GeometryFromText('{0}')")
		DataTypes.AddDataType("geometrycollection", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_GeometryCollectionFromText('{0}')")
		DataTypes.AddDataType("geomcollection", DbExcelType.String, DbTypeEx.String, "{0}", g, False, "ST_GeometryCollectionFromText('{0}')")

		' UUID values stored in BINARY(16) columns, with the default or the swapped (0, 1) layout
		Dim pu As String = If(d, "BIN_TO_UUID(`{0}`) AS `{0}`", "`{0}`")
		' Off the Excel platform the UUID entries read the raw column and write a hex literal,
		' exactly as plain binary does.
		Dim su As String = If(d, "UUID_TO_BIN('{0}')", "X'{0}'")
		Dim pu0 As String = If(d, "BIN_TO_UUID(`{0}`,0) AS `{0}`", "`{0}`")
		Dim su0 As String = If(d, "UUID_TO_BIN('{0}',0)", "X'{0}'")
		Dim pu1 As String = If(d, "BIN_TO_UUID(`{0}`,1) AS `{0}`", "`{0}`")
		Dim su1 As String = If(d, "UUID_TO_BIN('{0}',1)", "X'{0}'")

		' These three entries are kept in fields because GetSpecificDataTypes returns them instead
		' of the binary entry.
		uuid = DataTypes.AddDataType("uuid", DbExcelType.Guid, DbTypeEx.Binary, "{0}", pu, False, su)
		uuid0 = DataTypes.AddDataType("uuid0", DbExcelType.Guid, DbTypeEx.Binary, "{0}", pu0, False, su0)
		uuid1 = DataTypes.AddDataType("uuid1", DbExcelType.Guid, DbTypeEx.Binary, "{0}", pu1, False, su1)

		' Binary values are written as HEX literals
		Dim p As String = "HEX(`{0}`) AS `{0}`"
		Dim b As DbDataTypeProperties = DataTypes.AddDataType("blob", DbExcelType.Image, DbTypeEx.Image, "{0}", f, False, "X'{0}'")
		' fbin and vbin are compared by reference in GetSpecificDataTypes, so these exact objects
		' must remain the ones registered.
		fbin = DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", f, False, "X'{0}'")
		vbin = DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", f, False, "X'{0}'")
		If d Then b.ExcelDataType = b.Clone(p)
		If d Then fbin.ExcelDataType = fbin.Clone(p)
		If d Then vbin.ExcelDataType = vbin.Clone(p)

		' binary 
		DataTypes.AddDataType("tinyblob", b)
		DataTypes.AddDataType("mediumblob", b)
		DataTypes.AddDataType("longblob", b)

		RegisterVariantDataType()
	End Sub

	''' <summary>
	''' Set only by RegisterDataTypes; they identify the registered binary and UUID entries for
	''' GetSpecificDataTypes.
	''' </summary>
	Private fbin, vbin, uuid, uuid0, uuid1 As DbDataTypeProperties
	''' <summary>
	''' Shared by every instance; when True, the UUID detection in GetSpecificDataTypes applies to
	''' any provider and platform.
	''' </summary>
	Friend Shared UseUUID As Boolean

	''' <summary>
	''' Picks the entry actually used for a column: a UUID entry for matching binary columns, the
	''' plain entry p for .NET providers, or else p's Excel or safe variant unless the column's
	''' precision makes p sufficient.
	''' </summary>
	Protected Friend Overrides Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean,
		p As DbDataTypeProperties, dataType As String, maxLength As Long?, precision As Integer?,
		  scale As Integer?, columnDefault As String) As DbDataTypeProperties

		Dim ldt As DbDataTypeProperties
		' All of these must hold: the .NET-on-Excel case or UseUUID, a length of exactly 16, p
		' being the binary or varbinary entry, and a default containing uuid_to_bin(uuid( in any
		' case.
		If ((provider.ProviderClassType = DbProviderClassType.Net AndAlso DbDataTypes.IsExcelPlatform) OrElse
		UseUUID) AndAlso maxLength IsNot Nothing AndAlso maxLength.Value = 16 AndAlso
		((ReferenceEquals(p, fbin) OrElse ReferenceEquals(p, vbin)) AndAlso
		Not String.IsNullOrEmpty(columnDefault)) AndAlso
		columnDefault.IndexOf("uuid_to_bin(uuid()", StringComparison.OrdinalIgnoreCase) >= 0 Then

			' The default decides the byte layout: uuid_to_bin(uuid(),1) has no "0)" but contains
			' "1)", so it gives uuid1, while uuid_to_bin(uuid()) matches neither and gives uuid;
			' "0)" is tested first.
			If columnDefault.IndexOf("0)", StringComparison.Ordinal) > 0 Then
				Return uuid0
			ElseIf columnDefault.IndexOf("1)", StringComparison.Ordinal) > 0 Then
				Return uuid1
			Else
				Return uuid
			End If
		Else
			If provider.ProviderClassType = DbProviderClassType.Net Then Return p
			ldt = p.ExcelDataType
			' ExcelDataType takes priority over SafeDataType; a type with neither keeps p.
			If ldt Is Nothing Then ldt = p.SafeDataType

			If ldt Is Nothing Then Return p
		End If

		' Only reached from the Else branch, with ldt set; dataType is compared exactly as given.
		Select Case dataType
			Case "decimal"
				' decimal(10,2) keeps p, while decimal(18,4) switches to the cast entry; an
				' unknown precision also keeps p.
				If precision Is Nothing OrElse precision.Value <= 15 Then
					Return p
				End If
			Case "bit"
				If precision Is Nothing OrElse precision.Value = 1 Then
					Return p
				End If
		End Select
		Return ldt
	End Function

End Class
End Namespace
