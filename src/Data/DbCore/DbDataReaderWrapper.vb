' Wraps a DbDataReader so that rows come out with column types made consistent across database
' providers. The constructor takes the provider it is given, or works it out from the reader's
' class and, for ODBC and OLE DB readers, from the driver or the connection string. It then picks
' a per-provider detector, which ReadFields runs once for each column. A detector may override the
' column's type name and .NET type, switch to field-by-field reading with a custom read function,
' queue ODBC schema fixes, or register value converters. ConfigureReaderColumns can add more
' converters from a column-name map, and GetValues and LoadDataTable then apply them to each row.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection

Namespace Data.DbCore
	Friend Class DbDataReaderWrapper
		Friend Shared ReadOnly TraceDbReaderHelper As New BooleanSwitch(NameOf(TraceDbReaderHelper), "Trace DbReaderHelper")

#Region "Interface"

		Friend ReadOnly Property Reader As DbDataReader
		Friend Property ReadByFields As Boolean
		''' <summary>
		''' Indexed by column ordinal, these arrays have FieldCount entries, and they stay Nothing
		''' when the reader has no columns.
		''' </summary>
		Friend ReadOnly ColumnNames As String()
		Friend ReadOnly DataTypeNames As String()
		Friend ReadOnly DataTypes As Type()
		Friend ReadOnly SourceDataTypes As Type()
		''' <summary>
		''' Parallel lists: ConverterFunctions(i) applies to column ConverterColumns(i). A column
		''' can be listed more than once; its converters then run in the order they were added, each
		''' one taking the previous result.
		''' </summary>
		Friend ReadOnly ConverterColumns As IList(Of Integer)
		Friend ReadOnly ConverterFunctions As IList(Of Func(Of Object, Object))
		Friend ReadOnly ColumnsToCheck As IList(Of Integer)
		Friend ReadOnly ProviderType As DbProviderType
		Private ReadOnly SpecificFunctions As DbDataReaderSpecificFunctions
		''' <summary>
		''' Per-column custom readers, consulted only when ReadByFields is True. A Nothing slot
		''' falls back to IsDBNull and GetValue.
		''' </summary>
		Private ReadOnly GetValueFunctions As Func(Of DbDataReader, Integer, Object)()
		''' <summary>
		''' Schema corrections queued as (ordinal, short code, type name, .NET type) and handed to
		''' FixOdbcSchema only after every column has been detected.
		''' </summary>
		Private ReadOnly FixFields As IList(Of Tuple(Of Integer, Short, String, Type))

		''' <summary>
		''' NotInitialized makes the main constructor detect the provider from the reader itself.
		''' </summary>
		Friend Sub New(reader As DbDataReader)
			Me.New(reader, DbProviderType.NotInitialized)
		End Sub

		Friend Sub New(reader As DbDataReader, providerType As DbProviderType)
			Me.Reader = reader
			Dim lastFieldNr As Integer = reader.FieldCount - 1
			' With no columns the constructor stops here, so the metadata arrays, converter lists
			' and DetectType all remain Nothing.
			If lastFieldNr = -1 Then Exit Sub
			ReDim ColumnNames(0 To lastFieldNr)
			ReDim DataTypeNames(0 To lastFieldNr)
			ReDim DataTypes(0 To lastFieldNr)
			ReDim SourceDataTypes(0 To lastFieldNr)
			ReDim GetValueFunctions(0 To lastFieldNr)
			SpecificFunctions = New DbDataReaderSpecificFunctions
			FixFields = New List(Of Tuple(Of Integer, Short, String, Type))
			ConverterColumns = New List(Of Integer)
			ConverterFunctions = New List(Of Func(Of Object, Object))
			' An explicit provider skips detection. Only NotInitialized and Unknown trigger the
			' reflection-based lookup.
			If providerType = DbProviderType.NotInitialized OrElse providerType = DbProviderType.Unknown Then
				providerType = DetectProviderType(reader)
			End If
			Me.ProviderType = providerType
			' SQLiteNet, and any provider without a case, leave DetectType Nothing, so ReadFields
			' keeps the reader's own type names and field types.
			Select Case providerType
				Case DbProviderType.SqlServerNet : DetectType = AddressOf DetectSqlClientType
				Case DbProviderType.SqlServerOdbc13 : DetectType = AddressOf DetectSqlOdbcXType
				Case DbProviderType.SqlServerMsOleDbSql : DetectType = AddressOf DetectMsOleDbSqlType
				Case DbProviderType.SQLiteNet
				Case DbProviderType.SQLiteOdbc : DetectType = AddressOf DetectSqliteOdbcType
				Case DbProviderType.PostgreSqlNet : DetectType = AddressOf DetectNpgsqlType
				Case DbProviderType.PostgreSqlOdbc : DetectType = AddressOf DetectPgSqlOdbcType
					'---------------------
					' Settings for MySQL
					'---------------------
				Case DbProviderType.MySqlNet : DetectType = AddressOf DetectMySqlClientType
				' The name map must exist before ReadFields calls DetectMySqlOdbcType, because
				' that method looks names up in it.
				Case DbProviderType.MySqlOdbc : InitializeOdbcTypes() : DetectType = AddressOf DetectMySqlOdbcType
					'---------------------
					' Settings for Oracle
					'---------------------
				Case DbProviderType.OracleNet : DetectType = AddressOf DetectOracleClientType
				Case DbProviderType.OracleOdbc : DetectType = AddressOf DetectOracleOdbcType
					'---------------------
					' Settings for DB2
					'---------------------
				Case DbProviderType.DB2Odbc : DetectType = AddressOf DetectDb2OdbcType
					'---------------------
					' Settings for NuoDb
					'---------------------
				Case DbProviderType.NuoDbNet : DetectType = AddressOf DetectNuoDbType
					'---------------------
					' Settings for Snowflake
					'---------------------
				Case DbProviderType.SnowflakeNet : DetectType = AddressOf DetectSnowflakeType
				Case DbProviderType.SnowflakeOdbc : DetectType = AddressOf DetectSnowflakeOdbcType
			End Select
			ReadFields()
		End Sub

		''' <summary>
		''' The parameters are ByRef so that a detector can rewrite both the type name and the .NET
		''' type that ReadFields stores for the column.
		''' </summary>
		Private Delegate Sub DetectFunction(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
		Private ReadOnly DetectType As DetectFunction

		''' <summary>
		''' Matches the reader's class name first. For ODBC it then tries the driver file name and
		''' falls back to substrings of the connection string. For OLE DB it uses the connection
		''' string only. Anything unmatched returns Unknown.
		''' </summary>
		Friend Shared Function DetectProviderType(reader As DbDataReader) As DbProviderType
			Dim readerType As Type = reader.GetType
			Select Case readerType.Name
				Case "SqlDataReader" : Return DbProviderType.SqlServerNet
				Case "NpgsqlDataReader" : Return DbProviderType.PostgreSqlNet
				Case "MySqlDataReader" : Return DbProviderType.MySqlNet
				Case "OracleDataReader" : Return DbProviderType.OracleNet
				Case "NuoDbDataReader" : Return DbProviderType.NuoDbNet
				Case "SnowflakeDbDataReader" : Return DbProviderType.SnowflakeNet
				Case "SqlCeDataReader" : Return DbProviderType.SqlServerCeNet
				Case "OdbcDataReader"
					' The reflected property lookups are cached in shared fields, so reflection
					' runs only once per process.
					If OdbcCommandPI Is Nothing Then
						Dim commandPI As PropertyInfo = readerType.GetProperty("Command", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
						Dim cmdType As Type = commandPI.PropertyType
						Dim connProp = cmdType.GetProperty("Connection", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
						Dim connType As Type = connProp.PropertyType
						OdbcDriverPI = connType.GetProperty("Driver", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
						' OdbcDriverPI is assigned first, and OdbcCommandPI is then published with
						' a volatile write. A thread that sees a non-Nothing OdbcCommandPI
						' therefore also sees the driver property.
						Threading.Volatile.Write(OdbcCommandPI, commandPI)
					End If
					' The reader's non-public Command property gives the command, and from it the
					' connection whose Driver property names the driver file.
					Dim cmd = TryCast(OdbcCommandPI.GetValue(reader), DbCommand)
					Dim driver As String = CStr(OdbcDriverPI.GetValue(cmd?.Connection))
					Select Case driver
						Case "sqlncli11.dll", "msodbcsql13.dll", "msodbcsql17.dll" : Return DbProviderType.SqlServerOdbc13
						Case "myodbc8w.dll", "myodbc8a.dll" : Return DbProviderType.MySqlOdbc
						Case "SQLSRV32.DLL" : Return DbProviderType.SqlServerOdbc
						Case "PSQLODBC35W.DLL", "PSQLODBC30A.DLL" : Return DbProviderType.PostgreSqlOdbc
						Case "SQORA32.DLL" : Return DbProviderType.OracleOdbc
						Case "DB2CLI.DLL" : Return DbProviderType.DB2Odbc
						Case "sqlite3odbc.dll" : Return DbProviderType.SQLiteOdbc
						Case "Snowflake" : Return DbProviderType.SnowflakeOdbc
					End Select
					' The substring tests run in order and the first hit wins. A match must begin
					' after the first character, because the test is IndexOf greater than zero.
					Dim cs As String = cmd?.Connection?.ConnectionString
					If Not String.IsNullOrEmpty(cs) Then
						If cs.IndexOf("for SQL Server", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.SqlServerOdbc13
						If cs.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.PostgreSqlOdbc
						If cs.IndexOf("MySQL", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.MySqlOdbc
						If cs.IndexOf("DB2", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.DB2Odbc
						If cs.IndexOf("SnowflakeDSIIDriver", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.SnowflakeOdbc
						If cs.IndexOf("SQLite", StringComparison.OrdinalIgnoreCase) > 0 Then Return DbProviderType.SQLiteOdbc
					End If
				Case "OleDbDataReader"
					' The OLE DB reader exposes its command the same way, but only the provider
					' name in the connection string decides the result.
					If OleDbCommandPI Is Nothing Then OleDbCommandPI = readerType.GetProperty("Command", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
					Dim cmd = TryCast(OleDbCommandPI.GetValue(reader), DbCommand)
					Dim cs As String = cmd?.Connection?.ConnectionString
					If Not String.IsNullOrEmpty(cs) Then
						If cs.IndexOf("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
							Return DbProviderType.SqlServerMsOleDbSql
						ElseIf cs.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
							Return DbProviderType.SqlServerOleDb
						ElseIf cs.IndexOf("SQLNCLI", StringComparison.OrdinalIgnoreCase) > 0 Then
							Return DbProviderType.SqlServerOleDb11
						End If
					End If
				Case Else
			End Select
			Return DbProviderType.Unknown
		End Function

		Private Shared OleDbCommandPI As PropertyInfo
		Private Shared OdbcCommandPI As PropertyInfo
		Private Shared OdbcDriverPI As PropertyInfo

		Private Shared MySqlOdbcTypes As IDictionary(Of String, String)

		''' <summary>
		''' Builds, once, the map from the ODBC type names reported by GetDbType to the lower-case
		''' names that DetectMySqlOdbcType switches on. The keys are compared case-sensitively.
		''' </summary>
		Private Shared Sub InitializeOdbcTypes()
			If MySqlOdbcTypes IsNot Nothing Then Exit Sub
			MySqlOdbcTypes = New Dictionary(Of String, String)(StringComparer.Ordinal) From {
				{"BIGINT", "bigint"},
				{"BINARY", "binary"},
				{"BIT", "bit"},
				{"CHAR", "char"},
				{"DECIMAL", "decimal"},
				{"DOUBLE", "double"},
				{"INTEGER", "integer"},
				{"FLOAT", "float"},
				{"GUID", "uniqueidentifier"},
				{"LONGVARBINARY", "blob"},
				{"LONGVARCHAR", "text"},
				{"NUMERIC", "decimal"},
				{"REAL", "float"},
				{"SMALLINT", "smallint"},
				{"SS_VARIANT", "sql_variant"},
				{"TINYINT", "tinyint"},
				{"TYPE_DATE", "date"},
				{"TYPE_TIME", "time"},
				{"TYPE_TIMESTAMP", "timestamp"},
				{"VARBINARY", "varbinary"},
				{"VARCHAR", "varchar"},
				{"WCHAR", "char"},
				{"WLONGVARCHAR", "text"},
				{"WVARCHAR", "varchar"}
			}
		End Sub

		''' <summary>
		''' This overload records the converter only. The column's declared type comes from the
		''' detector's ByRef type instead.
		''' </summary>
		Friend Sub AddConverter(columnIndex As Integer, convertFunction As Func(Of Object, Object))
			ConverterColumns.Add(columnIndex)
			ConverterFunctions.Add(convertFunction)
		End Sub

#End Region

#Region "DetectSqlClientType"

		Private Sub DetectSqlClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			' A type name with a dot after its first character makes the whole reader read field
			' by field. The column is declared String and read through ReadSqlServerObjectOrBytes.
			If typeName.IndexOf("."c) > 0 Then
				ReadByFields = True
				type = GetType(String)
				GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerObjectOrBytes
			End If
		End Sub

		Private Sub DetectSqlOdbcXType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "datetimeoffset"
					type = GetType(DateTimeOffset)
					ReadByFields = True
					GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerOdbcDateTimeOffset
					' The flag is set on this wrapper's own SpecificFunctions instance. The queued
					' fix re-declares the column to FixOdbcSchema with a byte array type before
					' any row is read.
					SpecificFunctions.SqlServerOdbcTimeTypeFixed = True
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -3S, Nothing, GetType(Byte())))
				Case "time"
					type = GetType(TimeSpan)
					ReadByFields = True
					GetValueFunctions(ordinal) = AddressOf SpecificFunctions.ReadSqlServerOdbcTime
					SpecificFunctions.SqlServerOdbcTimeTypeFixed = True
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -3S, Nothing, GetType(Byte())))
			End Select
		End Sub

		Private Sub DetectMsOleDbSqlType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				' Variant columns keep the reader's field type. Their values are only passed
				' through ConvertMsOleDbSqlObject.
				Case "DBTYPE_VARIANT" : AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertMsOleDbSqlObject)
			End Select
		End Sub

#End Region

#Region "Converters for Npgsql"

		Private Sub DetectNpgsqlType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "cidr"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertCidrToString)
				Case "inet"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToString)
				Case "macaddr", "macaddr8"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertMacaddrToString)
				Case "box", "circle", "line", "lseg", "path", "point", "polygon",
					"NpgsqlBox", "NpgsqlCircle", "NpgsqlLine", "NpgsqlLSeg", "NpgsqlPath", "NpgsqlPoint", "NpgsqlPolygon"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToString)
				Case "timetz"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertPgSqlTimeTz)
				' Npgsql 10 reads date as DateOnly and time as TimeOnly.
				Case "date"
					type = GetType(DateTime)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToDateTime)
				Case "time without time zone"
					type = GetType(TimeSpan)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToTimeSpan)
				Case Else
					' AndAlso binds tighter than OrElse, so this matches "timestamptz" or any name
					' that both starts with "timestamp" and ends with "with time zone".
					If typeName = "timestamptz" OrElse typeName.EndsWith("with time zone", StringComparison.Ordinal) AndAlso typeName.StartsWith("timestamp", StringComparison.Ordinal) Then
						type = Reader.GetFieldType(ordinal)
						' The column becomes DateTimeOffset only when the reader reports DateTime.
						' Otherwise the reader's type is kept and no converter is added.
						If type Is GetType(DateTime) Then
							type = GetType(DateTimeOffset)
							AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertLocalDateTimeToDateTimeOffset)
						End If
					ElseIf typeName.EndsWith("with time zone", StringComparison.Ordinal) AndAlso typeName.StartsWith("time", StringComparison.Ordinal) Then
						type = GetType(String)
						AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertPgSqlTimeTz)
					ElseIf typeName.StartsWith("bit", StringComparison.Ordinal) Then
						type = Reader.GetFieldType(ordinal)
						If type Is GetType(BitArray) Then
							type = GetType(String)
							AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertBitArrayToString)
						End If
					End If
			End Select
		End Sub

#End Region

#Region "PgSqlOdbc"

		Private Sub DetectPgSqlOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "timestamptz"
					type = Reader.GetFieldType(ordinal)
					If type Is GetType(DateTime) Then
						type = GetType(DateTimeOffset)
						AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertLocalDateTimeToDateTimeOffset)
					End If
				Case "bool"
					type = GetType(Boolean)
					' The column is declared Boolean, and each value goes through
					' ConvertStringToBoolean.
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertStringToBoolean)
				Case "time"
					type = GetType(TimeSpan)
					' The time column is re-declared to the schema as a String, then parsed into a
					' TimeSpan by the converter.
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, 12S, Nothing, GetType(String)))
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
			End Select
		End Sub

#End Region

#Region "DetectMySqlClientType"

		Private Sub DetectMySqlClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
		End Sub

#End Region

#Region "MySqlOdbcTypes"

		Private Sub DetectMySqlOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Try
				' GetFieldType can throw an ArgumentException for some columns. When the message
				' contains "- 0" after its start, the column is treated as text and a schema fix
				' is queued. Any other ArgumentException is rethrown.
				type = Reader.GetFieldType(ordinal)
			Catch ex As ArgumentException
				If ex.Message.IndexOf("- 0") > 0 Then
					typeName = "text"
					type = GetType(String)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CType(-10, Short), "text", GetType(String)))
				Else
					Throw
				End If
			End Try
			Dim typeName2 As String = DbDataReaderSpecificFunctions.GetDbType(Reader, ordinal)
			Dim typeName3 As String = Nothing
			' When the reported ODBC name is in the map, it replaces typeName, and the Select
			' below and the stored DataTypeNames entry then see the mapped name. Unmapped names
			' are left as they are.
			If MySqlOdbcTypes.TryGetValue(typeName2, typeName3) Then
				typeName = typeName3
			End If
			Select Case typeName
				Case "bit"
					' A bit column that the driver reports as Boolean is exposed as Integer
					' through ConvertBooleanToInt. Other bit types stay unchanged.
					Select Case type.Name
						Case "Boolean"
							type = GetType(Integer)
							AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertBooleanToInt)
						Case Else
					End Select
				Case "time"
					type = GetType(TimeSpan)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, 12S, Nothing, GetType(String)))
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
			End Select
		End Sub

#End Region

#Region "DetectOracleClientType"

		Private Sub DetectOracleClientType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "TimeStampTZ"
					' Time-zone timestamps need the shared ReadOracleDateTimeOffset function, so
					' this switches the reader to field-by-field mode.
					ReadByFields = True
					type = GetType(DateTimeOffset)
					GetValueFunctions(ordinal) = AddressOf DbDataReaderSpecificFunctions.ReadOracleDateTimeOffset
				Case "BinaryFloat"
					type = GetType(Double)
					' The column is declared Double, and each value passes through ConvertSingle.
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertSingle)
				Case "IntervalYM"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertOracleIntervalYM)
			End Select
		End Sub

#End Region

#Region "DetectOracleOdbcType"

		Private Sub DetectOracleOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "TIMESTAMP WITH LOCAL TIME ZONE"
			End Select
		End Sub

#End Region

#Region "DetectDb2Type"

		Private Sub DetectDb2OdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				' Each DB2 case queues a schema fix with a target .NET type. XML also gets a
				' converter that runs on every value.
				Case "DECFLOAT"
					type = GetType(Decimal)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, 8S, Nothing, GetType(Decimal)))
				Case "XML"
					type = GetType(String)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -10S, Nothing, GetType(String)))
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertDb2Xml)
				Case "BLOB"
					type = GetType(Byte())
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -2S, Nothing, GetType(Byte())))
				Case "CLOB"
					type = GetType(String)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -10S, Nothing, GetType(String)))
				Case "DBCLOB"
					type = GetType(String)
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, -10S, Nothing, GetType(String)))
			End Select
		End Sub

#End Region

#Region "DetectSqliteOdbcType"

		Private Sub DetectSqliteOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			' The name is matched case-insensitively, so "BIGINT" and "bigint" both become Long
			' with a matching schema fix.
			If String.Equals(typeName, "bigint", StringComparison.OrdinalIgnoreCase) Then
				type = GetType(Long)
				FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, CType(-5, Short), Nothing, GetType(Long)))
			End If
		End Sub

#End Region

#Region "DetectNuoDbType"

		Private Sub DetectNuoDbType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "time"
					type = GetType(TimeSpan)
					' NuoDB time values are read through ConvertNuoDbTimeSpan as the field read
					' function, not as a converter, so ReadByFields is turned on.
					ReadByFields = True
					GetValueFunctions(ordinal) = AddressOf DbDataReaderSpecificFunctions.ConvertNuoDbTimeSpan
			End Select
		End Sub

#End Region

#Region "DetectSnowflakeType"

		Private Sub DetectSnowflakeType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "TIMESTAMP_LTZ"
					type = GetType(DateTime)
					' Unlike most converters here, this one is an instance method of this
					' wrapper's SpecificFunctions object.
					AddConverter(ordinal, AddressOf SpecificFunctions.ConvertSnowflakeTimestampLtzToDateTime)
				Case "TIME"
					type = GetType(TimeSpan)
					AddConverter(ordinal, AddressOf DbDataReaderSpecificFunctions.ConvertSnowflakeTime)
				Case "VARIANT"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
			End Select
		End Sub

		Private Sub DetectSnowflakeOdbcType(ordinal As Integer, ByRef typeName As String, ByRef type As Type)
			Select Case typeName
				Case "VARIANT"
					type = GetType(String)
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
				Case "TYPE_TIME"
					' type is left Nothing, so ReadFields stores the reader's own field type,
					' which it reads before this schema fix is applied. The values still become
					' TimeSpan through the converter.
					FixFields.Add(New Tuple(Of Integer, Short, String, Type)(ordinal, 12S, Nothing, GetType(String)))
					AddConverter(ordinal, AddressOf DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan)
			End Select
		End Sub

#End Region

		''' <summary>
		''' Fills ColumnNames, DataTypeNames and DataTypes for every column using the chosen
		''' detector, then applies all queued FixFields in one pass.
		''' </summary>
		Private Sub ReadFields()
			Dim schema As DataTable
			Dim schemaRows As DataRowCollection = Nothing
			Dim schemaDataTypeNameIdx As Integer
			' For NuoDbNet, the type names come from the schema table's DataTypeName column
			' instead of GetDataTypeName.
			Dim isNuoDb = (ProviderType = DbProviderType.NuoDbNet)
			If isNuoDb Then
				schema = Reader.GetSchemaTable
				schemaRows = schema.Rows
				schemaDataTypeNameIdx = schema.Columns("DataTypeName").Ordinal
			End If
			For i As Integer = 0 To Reader.FieldCount - 1
				ColumnNames(i) = Reader.GetName(i)
				Dim typeName As String = If(isNuoDb, schemaRows(i)(schemaDataTypeNameIdx).ToString, Reader.GetDataTypeName(i))
				Dim fieldType As Type = Nothing
				' DetectType may be Nothing, which makes the call a no-op. A detector may change
				' typeName and set fieldType.
				DetectType?.Invoke(i, typeName, fieldType)
				' Any column the detector left untyped takes the reader's own field type.
				If fieldType Is Nothing Then fieldType = Reader.GetFieldType(i)
				DataTypeNames(i) = typeName
				DataTypes(i) = fieldType
			Next

			' The fixes run only after the column loop, so every detector sees the schema as the
			' reader first reported it.
			For Each fix As Tuple(Of Integer, Short, String, Type) In FixFields
				DbDataReaderSpecificFunctions.FixOdbcSchema(Reader, fix.Item1, fix.Item2, fix.Item3, fix.Item4)
			Next
		End Sub

		''' <summary>
		''' Copies the current row into values and returns how many slots were filled. A Nothing
		''' array returns 0. An array longer than FieldCount is filled only up to FieldCount; for
		''' example, a length of 10 with 4 fields fills slots 0 to 3 and returns 4.
		''' </summary>
		Friend Function GetValues(values As Object()) As Integer
			If values Is Nothing Then Return 0
			Dim len As Integer = values.Length
			If len > Reader.FieldCount Then len = Reader.FieldCount
			If ReadByFields Then
				For i As Integer = 0 To len - 1
					If GetValueFunctions(i) IsNot Nothing Then
						values(i) = GetValueFunctions(i).Invoke(Reader, i)
					ElseIf Reader.IsDBNull(i) Then
						values(i) = Nothing
					Else
						values(i) = Reader.GetValue(i)
					End If
				Next
			Else
				' Bulk read used when no column needs a custom read function. The count comes from
				' the reader.
				len = Reader.GetValues(values)
			End If
			' Each converter reads the slot's current value, so when a column has two converters
			' the second receives the output of the first.
			For i As Integer = 0 To ConverterColumns.Count - 1
				Dim value As Object = values(ConverterColumns(i))
				' Null slots, whether Nothing or DBNull, are never passed to a converter.
				If value IsNot Nothing AndAlso Not IsDBNull(value) Then
					values(ConverterColumns(i)) = ConverterFunctions(i).Invoke(value)
				End If
			Next
			Return len
		End Function

		''' <summary>
		''' Adds converters so that each column reaches the .NET type of its client type. That
		''' client type comes from fieldTypes when the map names the column with something other
		''' than Object, and otherwise from the descriptor for the source type name and server type.
		''' </summary>
		Friend Sub ConfigureReaderColumns(fieldTypes As IDictionary(Of String, DbTypeEx))
			If Me.ColumnNames Is Nothing Then Exit Sub
			Dim serverType As DbServerType = DbProviderExtensions.ServerType(ProviderType)
			Dim descriptor As DbTypeDescriptor = Nothing

			Dim clientType As DbTypeEx = DbTypeEx.Object
			Dim netType As Type = Nothing
			For i As Integer = 0 To ColumnNames.Length - 1
				Dim sourceType As Type = DataTypes(i)
				Dim srcName As String = sourceType.Name
				Dim sourceTypeName As String = DataTypeNames(i)
				Dim isValidClientType As Boolean = False
				If fieldTypes IsNot Nothing Then
					isValidClientType = fieldTypes.TryGetValue(ColumnNames(i), clientType) AndAlso clientType <> DbTypeEx.Object
				End If

				If Not isValidClientType Then
					' The descriptor is looked up from the column's current type name, which a
					' detector or an earlier AddConverter may already have replaced.
					descriptor = DbTypeDescriptor.GetTypeDescriptor(sourceTypeName, Nothing, Nothing, Nothing, serverType)
					clientType = descriptor.ClientType
				End If
				netType = clientType.GetNetType()
				' A column already of the target .NET type, including one adjusted by a detector,
				' gets no further converter.
				If netType Is sourceType Then Continue For
				' Columns whose source type name is "ANY" are always passed through
				' ConvertToObject and declared as the target type.
				If sourceTypeName = "ANY" Then
					AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToObject)
					Continue For
				End If
				If clientType = DbTypeEx.Object Then Continue For
				' The converter is chosen by the namespace and then the name of the column's
				' current .NET type. For example, a String column whose client type maps to
				' DateTime gets ConvertToDateTime, and its DataTypes entry becomes DateTime.
				Select Case sourceType.Namespace
					Case "System"
						Select Case srcName
							Case "String", "Object"
								If netType Is GetType(DateTime) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToDateTime)
								ElseIf netType Is GetType(DateTimeOffset) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToDateTimeOffset)
								ElseIf netType Is GetType(TimeSpan) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToTimeSpan)
								ElseIf netType Is GetType(Decimal) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertStringToDecimal)
								ElseIf netType Is GetType(Guid) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertStringToGuid)
								ElseIf sourceTypeName = "udt" Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer)
								ElseIf netType Is GetType(String) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToString)
								ElseIf netType Is GetType(Byte()) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertStringToByteArray)
								ElseIf netType Is GetType(Integer) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertStringToInt)
								ElseIf netType Is GetType(Long) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertStringToLong)
								End If
							Case "Byte"
								If netType Is GetType(Boolean) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteToBoolean)
								End If
							Case "Byte[]"
								If netType Is GetType(String) Then
									' Byte arrays become strings with a PostgreSQL-specific
									' converter for that server type, and with the other converter
									' for every other server type.
									If serverType = DbServerType.PostgreSQL Then
										AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringPostgreSql)
									Else
										AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer)
									End If
								ElseIf netType Is GetType(Guid) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToGuid)
								ElseIf netType Is GetType(ULong) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertByteArrayToULong)
								End If
							Case "Decimal"
								If netType Is GetType(TimeSpan) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertDecimalToTimeSpan)
								End If
							' Double sources reuse the same converter as Decimal to produce a
							' TimeSpan.
							Case "Double"
								If netType Is GetType(TimeSpan) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertDecimalToTimeSpan)
								End If
							Case "Int32"
								If netType Is GetType(ULong) Then
									AddConverter(i, netType, AddressOf DbDataReaderCommonFunctions.ConvertToULong)
								End If
						End Select
					Case "System.Collections"
						If srcName = "BitArray" Then
							AddConverter(i, GetType(String), AddressOf DbDataReaderCommonFunctions.ConvertBitArrayToString)
						End If
					Case "MySql.Data.Types", "MySqlConnector"
						If srcName = "MySqlDateTime" Then
							AddConverter(i, GetType(Date), AddressOf DbDataReaderSpecificFunctions.ConvertMySqlDateTimeStrong)
						End If
				End Select
			Next
		End Sub

#Region "Data"

		''' <summary>
		''' Unlike the two-argument overload, this one also re-declares the column: DataTypes takes
		''' the target type, and DataTypeNames takes that type's .NET name, for example "DateTime".
		''' </summary>
		Friend Sub AddConverter(columnIndex As Integer, targetType As Type, convertFunction As Func(Of Object, Object))
			DataTypes(columnIndex) = targetType
			DataTypeNames(columnIndex) = targetType.Name
			ConverterColumns.Add(columnIndex)
			ConverterFunctions.Add(convertFunction)
		End Sub

		Friend Sub LoadDataTable(dt As DataTable)
			If Me.ColumnNames Is Nothing Then Exit Sub
			' Key columns cannot be removed by Columns.Clear, so the primary key is cleared first.
			dt.PrimaryKey = Nothing
			dt.Columns.Clear()
			Dim len As Integer = Me.ColumnNames.Length
			For iCol As Integer = 0 To Me.ColumnNames.Length - 1
				' A column with no recorded type becomes an Object column.
				Dim col As DataColumn = New DataColumn(Me.ColumnNames(iCol), If(Me.DataTypes(iCol) Is Nothing, GetType(Object), Me.DataTypes(iCol)))
				dt.Columns.Add(col)
			Next

			' Notifications, index upkeep and constraint checks are suspended during the load.
			' EndLoadData in the Finally block restores them even if a read or conversion throws.
			dt.BeginLoadData()
			Try
				While Me.Reader.Read
					' Each row gets a fresh array sized to the column count, so GetValues fills
					' every slot.
					Dim values As Object() = New Object(0 To len - 1) {}
					Me.GetValues(values)
					' With no primary key, LoadDataRow always adds a new row. Passing True accepts
					' the row's changes at once.
					dt.LoadDataRow(values, True)
				End While
			Finally
				dt.EndLoadData()
			End Try
			' Marks the whole table as unchanged once the load has finished.
			dt.AcceptChanges()
		End Sub

#End Region

	End Class 'DbDataReaderWrapper
End Namespace
