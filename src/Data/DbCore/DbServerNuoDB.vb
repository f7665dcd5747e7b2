' Describes the NuoDB dialect. The constructor sets capability flags, double-quoted identifiers,
' :name parameters in SQL text with @P-style command parameters, LIMIT/OFFSET paging and a
' parameter catalog in SYSTEM.PROCEDURECOLUMNS, then registers the data types. RegisterDataTypes
' maps each type name to a .NET type, a spreadsheet type, and DDL, select and literal formats,
' reusing one entry for neighbouring fractional-second precisions. Unlike the MySQL server, it
' does not override GetSpecificDataTypes and attaches no Excel or safe variants.
Imports Galtario.Data.DbCore
Imports Galtario.Data.Providers

Namespace Data.DbCore
Friend Class DbServerNuoDB
	Inherits DbServer

	Friend Sub New()
		MyBase.New(DbServerType.NuoDB)

		Name = "NuoDB"
		DefaultProvider = Nothing

		' Host and port are separated by a colon here, not by a connection-string key as in MySQL.
		PortDelimiter = ":"
		IsServerSupported = True
		IsServerRequired = False
		IsServerNameCaseSensitive = False

		IsDatabaseSupported = True
		IsDatabaseDiscoverable = False
		IsFileNameSupported = False

		IsIntegratedSecuritySupported = False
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

		IsSchemaRequired = False
		IsSchemaSupported = True
		IsDatabaseObjectInUppercase = False
		IsDatabaseObjectInLowercase = False
		IsColumnNameInUppercase = False
		IsColumnNameInLowercase = False

		' string format for object and column name
		ObjectNameFormat = """{0}"""
		ColumnNameFormat = """{0}"""
		ParameterNameFormat = ""
		CodeParameterFormat = ":{0}"
		' Commands name their parameters by filling {0}, so a value of 1 gives @P1, while SQL text
		' keeps the :name form.
		CommandParameterNameFormat = "@P{0}"
		SqlParameterPattern = OracleParameterPattern
		SqlParameterRegex = DbServer.OracleParameterRegex

		ExecuteProcedureFormat = AnsiCallFormat

		SelectFormat = "SELECT {0}FROM{1}{2}{3}"
		SelectTopFormat = "SELECT {0}FROM{1}{2}{3} LIMIT {4}"
		' {4} is the number of rows to take and {5} the number to skip; taking 10 after skipping
		' 20 gives LIMIT 10 OFFSET 20.
		SelectTopSkipFormat = "SELECT {0}FROM{1}{2}{3} LIMIT {4} OFFSET {5}"
		SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1} LIMIT {2}"
		' The identity is the column's current maximum over the whole table, using schema {0},
		' table {1} and column {2}.
		SelectIdentity = "SELECT MAX(""{2}"") AS LAST_ID FROM ""{0}"".""{1}"""

		' The query selects from DUAL so that it has a table to read from.
		GetDatabaseName = "SELECT DATABASE() AS NAME FROM DUAL"
		GetDatabases = "SHOW DATABASES;"

		InformationSchemaObjectParameters = "SYSTEM.PROCEDURECOLUMNS"
		' The aliases follow the PROCEDURECOLUMNS column names, so these synthesized rows line up
		' with rows read from that view.
		InformationSchemaObjectParameterFormatString = " '{0}' AS SCHEMA, '{1}' AS PROCEDURENAME, {2} AS ORDINAL, 'IN' AS PARAMETER_MODE, '{3}' AS NAME, '{4}' AS DATATYPENAME, 0 + NULL AS LENGTH, 0 + NULL AS PRECISION, 0 + NULL AS SCALE"

		DataTypeNameInt64 = "bigint"
		DataTypeNameDouble = "double"
		DataTypeNameDecimal = "decimal"

		RegisterDataTypes()

	End Sub

	Protected Overrides Sub RegisterDataTypes()
		CreateDataTypes()
		DataTypes.IsDataTypeInLowercase = True

		' boolean
		DataTypes.AddDataType("boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", """{0}""", True, "{0}")

		' integer primitive DataTypes
		DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", """{0}""", True, "{0}", "G")
		DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", """{0}""", True, "{0}", "G")
		DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", """{0}""", True, "{0}", "G")

		' double primitive DataTypes
		DataTypes.AddDataType("double", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")
		DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", """{0}""", True, "{0}", "G")

		' decimal
		DataTypes.AddDataType("decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
		DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")
		DataTypes.AddDataType("number", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", """{0}""", True, "{0}", "G")

		' string primitive DataTypes
		DataTypes.AddDataType("string", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")
		DataTypes.AddDataType("varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
		DataTypes.AddDataType("nvarchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", """{0}""", True, "'{0}'")
		DataTypes.AddDataType("char", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")
		DataTypes.AddDataType("nchar", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", """{0}""", True, "'{0}'")

		DataTypes.AddDataType("text", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")
		DataTypes.AddDataType("clob", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", False, "'{0}'")

		' Used for precisions beyond seven digits, whose values are read back as text.
		Dim cf As String = "CAST(""{0}"" AS STRING) AS ""{0}"""

		' time
		DataTypes.AddDataType("time", DbExcelType.Time, DbTypeEx.Time, "{0}({3})", """{0}""", True, "'{0}'", "hh':'mm':'ss")
		DataTypes.AddDataType("time(0)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss")
		Dim t3 As DbDataTypeProperties = DataTypes.AddDataType("time(3)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fff")
		Dim t7 As DbDataTypeProperties = DataTypes.AddDataType("time(7)", DbExcelType.Time, DbTypeEx.Time, "{0}", """{0}""", True, "'{0}'", "hh':'mm':'ss'.'fffffff")
		' time(9) is registered as a String with the cast select, so these values are never parsed
		' as times.
		Dim t9 As DbDataTypeProperties = DataTypes.AddDataType("time(9)", DbExcelType.String, DbTypeEx.String, "{0}", cf, True, "'{0}'")
		' Precisions map to three, seven or nine-digit entries: time(5) uses t7 and formats
		' hh':'mm':'ss'.'fffffff, and time(8) falls to the string entry.
		DataTypes.AddDataType("time(1)", t3)
		DataTypes.AddDataType("time(2)", t3)
		DataTypes.AddDataType("time(4)", t7)
		DataTypes.AddDataType("time(5)", t7)
		DataTypes.AddDataType("time(6)", t7)
		DataTypes.AddDataType("time(8)", t9)
		DataTypes.AddDataType("time(9)", t9)

		DataTypes.AddDataType("date", DbExcelType.Date, DbTypeEx.Date, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd")

		' timestamp, fractional second precision up to 9
		DataTypes.AddDataType("timestamp", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}({3})", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("timestamp(0)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss")

		Dim ts3 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		Dim ts7 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(7)", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", """{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		' As with time, precisions 8 and 9 are read as strings through the cast.
		Dim ts9 As DbDataTypeProperties = DataTypes.AddDataType("timestamp(9)", DbExcelType.String, DbTypeEx.String, "{0}", cf, True, "'{0}'")
		DataTypes.AddDataType("timestamp(1)", ts3)
		DataTypes.AddDataType("timestamp(2)", ts3)
		DataTypes.AddDataType("timestamp(4)", ts7)
		DataTypes.AddDataType("timestamp(5)", ts7)
		DataTypes.AddDataType("timestamp(6)", ts7)
		DataTypes.AddDataType("timestamp(7)", ts7)
		DataTypes.AddDataType("timestamp(8)", ts9)
		DataTypes.AddDataType("timestamp(9)", ts9)

		' enum datatype is kept as a string column
		DataTypes.AddDataType("enum", DbExcelType.String, DbTypeEx.String, "{0}", """{0}""", True, "'{0}'")

		' The <null> name gets an Object-typed entry, so a column reported with that type name
		' still finds an entry.
		DataTypes.AddDataType("<null>", DbExcelType.Object, DbTypeEx.Object, "{0}", """{0}""", True, "'{0}'")

		' blob
		DataTypes.AddDataType("blob", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}", Nothing, False, Nothing)

		' fixed length binary datatypes
		DataTypes.AddDataType("binary", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}({1})", Nothing, False, Nothing)
		' varying length binary datatypes
		DataTypes.AddDataType("binary varying", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}({1})", Nothing, False, Nothing)
		DataTypes.AddDataType("varbinary", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}({1})", Nothing, False, Nothing)

		RegisterVariantDataType()

	End Sub

End Class
End Namespace
