' Turns .NET values into SQL literal text for a particular database server, using the format
' strings held in DbDataTypeProperties. FormatSqlValue is the main entry point. It handles nulls,
' may switch the target type (Object columns through GetExcelType, Guid columns falling back to
' binary), parses the value with ExcelValueHelper.TryParseExcelValue, and then renders it by type
' and server kind. String literals go through FormatSqlString, which escapes quotes and, for
' Oracle and DB2, uses SplitString to split long values into concatenated pieces. Binary values
' become hex text, and IsHexLiteral checks hex input that is not already a byte array.
Imports System.Globalization

Namespace Data.DbCore

	''' <summary>
	''' Provides methods for converting between different data types and formats suitable for SQL operations.
	''' </summary>
	Friend NotInheritable Class DbSqlValueHelper

		' Mapping of .NET types to Excel types
		Private Shared ReadOnly ExcelTypeDictionary As New Dictionary(Of Type, DbExcelType) From {
			{GetType(Boolean), DbExcelType.Boolean},
			{GetType(Byte), DbExcelType.Integer},
			{GetType(SByte), DbExcelType.Integer},
			{GetType(Int16), DbExcelType.Integer},
			{GetType(UInt16), DbExcelType.Integer},
			{GetType(Int32), DbExcelType.Integer},
			{GetType(UInt32), DbExcelType.Integer},
			{GetType(Int64), DbExcelType.Integer},
			{GetType(UInt64), DbExcelType.Integer},
			{GetType(Single), DbExcelType.Double},
			{GetType(Double), DbExcelType.Double},
			{GetType(Decimal), DbExcelType.Double},
			{GetType(Char), DbExcelType.String},
			{GetType(String), DbExcelType.String},
			{GetType(DateTime), DbExcelType.DateTime},
			{GetType(TimeSpan), DbExcelType.Time},
			{GetType(DateTimeOffset), DbExcelType.DateTimeOffset},
			{GetType(Guid), DbExcelType.Guid},
			{GetType(Byte()), DbExcelType.Binary}
			}

		' 1899-12-30
		Private Shared ReadOnly OleMinDate As Date = Date.FromOADate(0)

		''' <summary>
		''' The only constructor is private and every member is shared, so the class is never
		''' instantiated.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Looks up the exact runtime type, so Nothing, enums and any unlisted type give Unknown. A
		''' DateTime is refined further: a midnight value becomes Date, and a value whose date part
		''' is the default date or the OLE zero day becomes Time.
		''' </summary>
		Public Shared Function GetExcelType(value As Object) As DbExcelType
			Dim excelType = DbExcelType.Unknown
			If value Is Nothing Then Return excelType
			Dim valueType = value.GetType()
			If Not ExcelTypeDictionary.TryGetValue(valueType, excelType) Then Return DbExcelType.Unknown
			Select Case excelType
				Case DbExcelType.DateTime
					Dim dt = CType(value, Date)
					' The default Date is checked first because it is also midnight and would
					' otherwise be classified as Date.
					If dt = Nothing Then
						Return excelType
					ElseIf dt.Date = dt Then
						Return DbExcelType.Date
					ElseIf dt.Date = Nothing OrElse dt.Date = OleMinDate Then
						Return DbExcelType.Time
					Else
						Return excelType
					End If

				Case Else
					Return excelType

			End Select
		End Function

		''' <summary>
		''' Uses the server's own StringValueFormat as the composite format.
		''' </summary>
		Public Shared Function FormatSqlString(value As String, server As DbServer) As String
			Return FormatSqlString(value, server, Nothing)
		End Function

		Private Shared Function FormatSqlString(value As String, server As DbServer, format As String) As String
			' An empty format with no server format returns the text unescaped and unwrapped,
			' while a null string becomes the NULL keyword.
			If value Is Nothing Then Return "NULL"
			If String.IsNullOrEmpty(format) Then
				format = server.StringValueFormat
				If String.IsNullOrEmpty(format) Then Return value
			End If

			' Quotes are doubled before any splitting, which is why SplitString must not cut
			' between the two quotes of a pair.
			value = value.Replace("'", "''")

			Select Case server.ServerType
				Case DbServerType.MySQL
					' MySQL treats backslash as an escape character inside string literals, so
					' each backslash is doubled.
					value = value.Replace("\", "\\")
				Case DbServerType.Oracle
					Const STRING_LIMIT_ORACLE As Integer = 4000
					' The length checked here is the escaped length, so doubled quotes count
					' toward the limit.
					If value.Length >= STRING_LIMIT_ORACLE Then
						Return SplitString(value, format, STRING_LIMIT_ORACLE)
					End If
				Case DbServerType.DB2
					Const STRING_LIMIT_DB2 As Integer = 16336
					' Formats beginning with XMLPARSE are always formatted whole, whatever the
					' length.
					If value.Length >= STRING_LIMIT_DB2 AndAlso Not format.StartsWith("XMLPARSE", StringComparison.Ordinal) Then
						Return SplitString(value, format, STRING_LIMIT_DB2)
					End If
			End Select

			Return String.Format(CultureInfo.InvariantCulture, format, value)
		End Function

		''' <summary>
		''' Cuts the value into chunks of at most limit characters, formats each one with format,
		''' and joins them with " || ". For example, 9000 characters with a limit of 4000 give
		''' chunks of 4000, 4000 and 1000.
		''' </summary>
		Private Shared Function SplitString(value As String, format As String, limit As Integer) As String
			Dim builder As New System.Text.StringBuilder
			Dim cursor = 0
			Do While cursor < value.Length
				Dim segmentLength = value.Length - cursor
				If segmentLength > limit Then segmentLength = limit
				' If the next chunk would start with LF right after a CR, this chunk is shortened
				' by one character so the CR LF pair stays together.
				If cursor + segmentLength < value.Length AndAlso value.Substring(cursor + segmentLength, 1) = vbLf AndAlso value.Substring(cursor + segmentLength - 1, 1) = vbCr Then
					segmentLength -= 1
				End If
				' When the next character is a quote, the run of quotes ending this chunk is
				' counted, and an odd count means the cut would split a doubled pair. For example,
				' a chunk ending in "x'" followed by "'" has quoteCount 1, so the chunk loses one
				' character and "''" moves to the next chunk whole.
				If cursor + segmentLength < value.Length AndAlso value(cursor + segmentLength) = "'"c Then
					Dim quoteCount = 0
					Do While cursor + segmentLength - 1 - quoteCount >= 0 AndAlso value(cursor + segmentLength - 1 - quoteCount) = "'"c
						quoteCount += 1
					Loop
					If quoteCount Mod 2 = 1 Then segmentLength -= 1
				End If
				If builder.Length > 0 Then builder.Append(" || ")
				builder.AppendFormat(CultureInfo.InvariantCulture, format, value.Substring(cursor, segmentLength))
				cursor += segmentLength
			Loop
			value = builder.ToString
			Return value
		End Function

		Public Shared Function FormatSqlValue(value As Object, dataTypeProperties As DbDataTypeProperties, isNullable As Boolean) As String
			Return FormatSqlValue(value, dataTypeProperties, isNullable, Nothing)
		End Function

		''' <summary>
		''' Formats the specified value as a SQL value using the specified data type properties, nullability, and culture information.
		''' </summary>
		''' <param name="value">The value to be formatted.</param>
		''' <param name="dataTypeProperties">The data type properties of the value.</param>
		''' <param name="isNullable">Indicates whether the value can be null.</param>
		''' <param name="culture">The culture information to use when parsing the value.</param>
		''' <returns>A string representation of the SQL value.</returns>
		''' <exception cref="ArgumentNullException">Thrown when the dataTypeProperties parameter is Nothing.</exception>
		Public Shared Function FormatSqlValue(value As Object, dataTypeProperties As DbDataTypeProperties, isNullable As Boolean, culture As CultureInfo) As String
			If dataTypeProperties Is Nothing Then Throw New ArgumentNullException(NameOf(dataTypeProperties))
			Dim server = dataTypeProperties.DataTypes.Server
			Dim excelType = dataTypeProperties.ExcelType
			Dim sqlValueFormat = dataTypeProperties.SqlValueFormat
			' A data type with no value format renders every value, including real ones, as NULL.
			If String.IsNullOrEmpty(sqlValueFormat) Then Return "NULL"

			If value Is Nothing Then
				' A non-nullable string column gets an empty string literal instead of NULL.
				If Not isNullable AndAlso excelType = DbExcelType.String Then
					Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, String.Empty)
				End If
				Select Case server.ServerType
					Case DbServerType.SqlServerCE
						' SQL Server CE receives a typed NULL for FLOAT columns.
						Select Case dataTypeProperties.DataType.ToUpperInvariant
							Case "FLOAT"
								Return "CAST(NULL AS float)"
						End Select
				End Select
				Return "NULL"
			End If

			Dim convertedValue As Object = value

			' This step adjusts the target type and its format before parsing, so that parsing and
			' rendering use the replacement.
			Select Case excelType
				Case DbExcelType.String
					Select Case dataTypeProperties.DbType
						Case DbTypeEx.Binary, DbTypeEx.Image
							excelType = DbExcelType.Binary
					End Select
				Case DbExcelType.Guid
					Select Case dataTypeProperties.DbType
						Case DbTypeEx.Binary, DbTypeEx.Image
							' For a Guid stored in a binary column, a parsable string becomes a
							' Guid. An unparsable string or a byte array switches to the server's
							' binary type properties and format instead.
							If TypeOf value Is String Then
								Dim parsedGuid As Guid
								If Guid.TryParse(CStr(value), parsedGuid) Then
									value = parsedGuid
								Else
									excelType = DbExcelType.Binary
									dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
									sqlValueFormat = dataTypeProperties.SqlValueFormat
								End If
							ElseIf TypeOf value Is Byte() Then
								excelType = DbExcelType.Binary
								dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
								sqlValueFormat = dataTypeProperties.SqlValueFormat
							End If
					End Select
				Case DbExcelType.Object
					' Unlisted runtime types resolve to Unknown, and the server's properties for
					' Unknown are used. If those properties have no format, the result is NULL.
					excelType = GetExcelType(value)

					dataTypeProperties = server.DataTypes.GetDataTypeProperties(excelType)
					sqlValueFormat = dataTypeProperties.SqlValueFormat
					If String.IsNullOrEmpty(sqlValueFormat) Then Return "NULL"
			End Select

			' When parsing fails, blank text becomes NULL and anything else is written as an
			' ordinary string literal. A successful parse that yields Nothing also gives NULL.
			If Not ExcelValueHelper.TryParseExcelValue(value, excelType, culture, convertedValue) Then
				If TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)) Then
					Return "NULL"
				Else
					Return FormatSqlString(value.ToString, server, Nothing)
				End If
			ElseIf convertedValue Is Nothing Then
				Return "NULL"
			End If

			' This comes from dataTypeProperties as possibly replaced above.
			Dim toStringFormat = dataTypeProperties.ToStringFormat

			Select Case excelType
				Case DbExcelType.Integer
					' Integer and Double results are returned bare, without sqlValueFormat.
					Return convertedValue.ToString

				Case DbExcelType.Double
					' Decimal uses G29 so that all significant digits are kept. Both branches use
					' the invariant culture, so the decimal separator is always a dot.
					If TypeOf convertedValue Is Decimal Then
						Return CDec(convertedValue).ToString("G29", CultureInfo.InvariantCulture)
					End If
					Return CDbl(convertedValue).ToString("G", CultureInfo.InvariantCulture)

				Case DbExcelType.String
					' The column's sqlValueFormat is passed explicitly, so it takes precedence
					' over the server's StringValueFormat.
					Return FormatSqlString(CStr(convertedValue), server, sqlValueFormat)

				Case DbExcelType.Date, DbExcelType.DateTime
					' Databases that strictly check date and time types (MySQL)
					Select Case server.ServerType
						Case DbServerType.MySQL
							' For MySQL, a value the parser left as a string is inserted as-is
							' rather than being reformatted as a date.
							If TypeOf convertedValue Is String Then
								Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, convertedValue)
							End If
					End Select
					Dim dt = CDate(convertedValue)
					Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, dt.ToString(toStringFormat, CultureInfo.InvariantCulture))

				Case DbExcelType.Time 'TimeSpan
					Dim timeValue As TimeSpan = CType(convertedValue, TimeSpan)
					' In the "HHH:mm:ss" form, a length of 9 means no fraction. Otherwise the
					' fraction specifier starts at index 10, for example "fff" in "HHH:mm:ss.fff".
					' A value of 26 h 5 m 7 s renders as "26:05:07" with whole hours, while 9 h 5
					' m 7 s uses hh and renders as "09:05:07".
					If toStringFormat.StartsWith("HHH:mm:ss", StringComparison.Ordinal) Then
						If timeValue.TotalHours >= 24 Then
							Dim format As String
							If toStringFormat.Length = 9 Then
								format = "{0}:{1:mm}:{1:ss}"
							Else
								format = "{0}:{1:mm}:{1:ss}." & "{1:" & toStringFormat.Substring(10) & "}"
							End If
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, String.Format(CultureInfo.InvariantCulture, format, CInt(Math.Truncate(timeValue.TotalHours)), timeValue))
						Else
							Dim format As String
							If toStringFormat.Length = 9 Then
								format = "hh':'mm':'ss"
							Else
								format = "hh':'mm':'ss" & "'.'" & toStringFormat.Substring(10)
							End If
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString(format, CultureInfo.InvariantCulture))
						End If
					ElseIf toStringFormat.EndsWith("zzz", StringComparison.Ordinal) Then
						Dim dateOffset As DateTimeOffset
						If TypeOf value Is String AndAlso DateTimeOffset.TryParseExact(CStr(value), ValueParser.TimeSpanOffsetFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dateOffset) Then
						Else
							Dim targetDate As Date = Date.Now.Date
							dateOffset = New DateTimeOffset(targetDate.Add(timeValue))
						End If
						Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, dateOffset.ToString(toStringFormat, CultureInfo.InvariantCulture))
					ElseIf server.ServerType = DbServerType.Oracle Then
						' Oracle
						If timeValue.TotalHours >= 24 Then
							If timeValue.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
								Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString("d' 'hh':'mm':'ss'.'FFFFFFF", CultureInfo.InvariantCulture)) ' 文字列制限対策
							Else
								Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString("d' 'hh':'mm':'ss", CultureInfo.InvariantCulture))
							End If
						Else
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
						End If
					ElseIf server.ServerType = DbServerType.NuoDB Then
						' NuoDB (tmp)
						If toStringFormat = "hh':'mm':'ss" AndAlso timeValue.Ticks Mod 10000000 > 0 Then
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString("hh':'mm':'ss'.'FFFFFFF", CultureInfo.InvariantCulture))
						Else
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
						End If
					Else
						Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, timeValue.ToString(toStringFormat, CultureInfo.InvariantCulture))
					End If

				Case DbExcelType.DateTimeOffset
					Dim dateOffset = CType(convertedValue, DateTimeOffset)
					If server.ServerType = DbServerType.PostgreSQL Then
						' DateTimeOffset を UTCに変換する前提
						If Not toStringFormat(0) = "H"c Then
							dateOffset = New DateTimeOffset(dateOffset.UtcDateTime)
						End If
					End If
					Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, dateOffset.ToString(toStringFormat, CultureInfo.InvariantCulture))

				Case DbExcelType.Guid
					Dim guidValue = CType(convertedValue, Guid)
					Dim guidString = guidValue.ToString
					Select Case server.ServerType
						Case DbServerType.Oracle
							' Oracle gets the 32 hex digits without hyphens, and DB2 gets lower
							' case.
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, guidString.Replace("-", ""))
						Case DbServerType.DB2
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, guidString.ToLowerInvariant)
						Case Else
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, guidString)
					End Select

				Case DbExcelType.Boolean
					Dim boolValue = CType(convertedValue, Boolean)
					Select Case server.ServerType
						Case DbServerType.PostgreSQL
							' PostgreSQL takes true/false literals, while every other server gets
							' 1/0.
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, If(boolValue, "true", "false"))
						Case Else
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, If(boolValue, "1", "0"))
					End Select

				Case DbExcelType.Binary, DbExcelType.Image
					Dim hexStringDefault As String = Nothing
					Dim hexStringPrefix As String = Nothing

					' The format must be at least two characters long. A known hex prefix means
					' the format is itself a hex literal pattern: the prefix is passed to the
					' converter and the result is returned without sqlValueFormat. For X'…'
					' literals, a closing quote is also requested.
					Select Case sqlValueFormat.Substring(0, 2)
						Case "0x", "\x", "'\", "X'"
							hexStringDefault = sqlValueFormat.Substring(0, 2)
					End Select
					If sqlValueFormat.Substring(0, 2) = "X'" Then
						hexStringPrefix = "'"
					End If

					If TypeOf convertedValue Is Byte() Then
						Dim lst = CType(convertedValue, Byte())
						Dim hexString = DbDataReaderCommonFunctions.ConvertByteArrayToHexString(lst, hexStringDefault, hexStringPrefix)
						If hexStringDefault Is Nothing Then
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexString)
						Else
							Return hexString
						End If
					Else
						' Text that is not a hex literal falls back to an ordinary quoted string.
						' Text already in the format's own style is returned unchanged. Otherwise
						' the prefix and quotes are stripped, so "X'0A1B'" under "0x{0}" gives
						' Substring(2, 4) = "0A1B" and then "0x0A1B".
						Dim hexString = convertedValue.ToString ' 16進数表現に変換
						If Not IsHexLiteral(hexString) Then
							Return FormatSqlString(hexString, server, Nothing)
						End If
						If hexStringDefault IsNot Nothing AndAlso hexString.StartsWith(hexStringDefault, StringComparison.Ordinal) Then
							Return hexString
						End If
						If hexString.StartsWith("0x", StringComparison.Ordinal) OrElse hexString.StartsWith("\x", StringComparison.Ordinal) Then
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexString.Substring(2))
						ElseIf hexString.StartsWith("X'", StringComparison.Ordinal) Then
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexString.Substring(2, hexString.Length - 3))
						Else
							Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, hexString)
						End If
					End If

				Case Else
			End Select

			' Remaining types format the original value, not the parsed one.
			Return String.Format(CultureInfo.InvariantCulture, sqlValueFormat, value)
		End Function

		''' <summary>
		''' The first matching prefix is stripped, and "'\x" is listed before "'\" so that the
		''' longer prefix wins. Text that starts with a quote or X' must also end with a quote. All
		''' remaining characters must be hex digits, and an empty body counts as valid: "'\x0a'"
		''' reduces to "0a" and passes.
		''' </summary>
		Private Shared Function IsHexLiteral(text As String) As Boolean
			Dim body = text
			For Each prefix In {"0x", "\x", "X'", "'\x", "'\"}
				If body.StartsWith(prefix, StringComparison.Ordinal) Then
					body = body.Substring(prefix.Length)
					Exit For
				End If
			Next
			If text.StartsWith("'", StringComparison.Ordinal) OrElse text.StartsWith("X'", StringComparison.Ordinal) Then
				If Not body.EndsWith("'", StringComparison.Ordinal) Then Return False
				body = body.Substring(0, body.Length - 1)
			End If
			For Each c In body
				If Not Uri.IsHexDigit(c) Then Return False
			Next
			Return True
		End Function

	End Class

End Namespace
