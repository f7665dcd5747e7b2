Namespace Data.DbCore

	''' <summary>
	''' Represents the properties of a specific data type within a database system.
	''' </summary>

	Friend Class DbDataTypeProperties

		''' <summary>
		''' Gets or sets the <see cref="DbDataTypes"/> collection that holds internal data types definitions.
		''' </summary>
		Friend Property DataTypes As DbDataTypes

		''' <summary>
		''' Gets or sets the properties of the safe data type variant. This state is applicable when the server throws an error with invalid conversions.
		''' </summary>
		Public Property SafeDataType As DbDataTypeProperties

		''' <summary>
		''' Gets or sets the properties of data types recognized by Excel.<para/>
		''' Note: Each platform has the other set of supported data types.
		''' E.g. Windows supports IMAGE but if Excel is deployed on MAC or Web App it will find UNKNOWN data type e.g. 1400.
		''' </summary>
		Public Property ExcelDataType As DbDataTypeProperties

		''' <summary>
		''' Gets or sets the data type name in the form of text from the DBMS.
		''' </summary>
		Public Property DataType As String

		''' <summary>
		''' Gets or sets the data type in the form of Excel Value Type e.g. Integer, Int64, String, Double etc.<para/>
		''' Note: If the type support is critical it may return Unknown or String type but you can always cast it.
		''' </summary>
		Public Property ExcelType As DbExcelType = DbExcelType.Unknown

		''' <summary>
		''' Gets or sets the data type in the form of an extended .NET data type.
		''' </summary>
		Public Property DbType As DbTypeEx = DbTypeEx.Object

		''' <summary>
		''' Gets or sets a formatting string for constructing the full data type name.<para/>
		''' This format should include placeholders for data type, maximum length, precision, and scale.
		''' </summary>
		Public Property DataTypeNameFormat As String

		''' <summary>
		''' Gets or sets a formatting string for constructing the expression for the select query. This may include escaped fields where needed.
		''' </summary>
		Public Property SelectFieldFormat As String

		''' <summary>
		''' Gets or sets a value indicating whether fields of this type can be used in a where clause with '=', '&lt;&gt;', 'CONTAINS' etc.
		''' </summary>
		Public Property IsWhereSuitable As Boolean

		''' <summary>
		''' Gets or sets the formatted sql value so it will be suitable for insert or replacement in SQL script.
		''' </summary>
		Public Property SqlValueFormat As String

		''' <summary>
		''' Gets or sets the string format of the text located in the SqlCmd result set.<para/>
		''' Note: SqlCmd result set replace null value with its own NULL_VALUE variable or one of system defaults e.g. NULL, [NULL]
		''' </summary>
		Public Property ToStringFormat As String

		''' <summary>
		''' Gets or sets the maximum safe value of the MAX length e.g. 8000 for NVarchar (-1). The redundant characters will be truncated.
		''' </summary>
		Public Property MaxSelectLength As Integer

		''' <summary>
		''' Gets or sets the select field format used when the maximum length exceeds MaxSelectLength.
		''' </summary>
		Public Property MaxSelectFieldFormat As String

		''' <summary>
		''' Gets or sets a value indicating whether values of this data type cannot be written.
		''' </summary>
		Public Property IsReadOnly As Boolean

		''' <summary>
		''' Gets or sets a value indicating whether alias is compulsory regardless of the data name.<para/>
		''' Note: Alias cannot be used with DDL specific commands e.g. ALTER TABLE or CREATE TABLE.</summary>
		Public Property AliasRequired As Boolean


		''' <summary>
		''' Hidden parameterless constructor, so instances only come from the full constructor,
		''' which always sets IsReadOnly.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' IsReadOnly is derived here, not passed in: a type with no Excel mapping (NotSupported or
		''' Unknown) is always read-only, and any other type is read-only when it has no
		''' SqlValueFormat.
		''' </summary>
		Friend Sub New(dataTypes As DbDataTypes, dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
					   dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
					   maxSelectLength As Integer, maxSelectFieldFormat As String)
			Me.DataTypes = dataTypes
			Me.DataType = dataType
			Me.ExcelType = excelType
			Me.DbType = dbType
			Me.DataTypeNameFormat = dataTypeNameFormat
			Me.SelectFieldFormat = selectFieldFormat
			Me.IsWhereSuitable = isWhereSuitable
			Me.SqlValueFormat = sqlValueFormat
			Me.ToStringFormat = toStringFormat
			Me.MaxSelectLength = maxSelectLength
			Me.MaxSelectFieldFormat = maxSelectFieldFormat
			Select Case excelType
				Case DbExcelType.NotSupported, DbExcelType.Unknown
					Me.IsReadOnly = True
				Case Else
					Me.IsReadOnly = String.IsNullOrEmpty(sqlValueFormat)
			End Select
		End Sub


		''' <summary>
		''' IsReadOnly is copied after construction because the constructor would recompute it and
		''' lose any later change. SafeDataType, ExcelDataType and AliasRequired keep their defaults
		''' on the copy.
		''' </summary>
		Friend Function Clone() As DbDataTypeProperties
			Dim result As New DbDataTypeProperties(Me.DataTypes, Me.DataType, Me.ExcelType, Me.DbType,
				Me.DataTypeNameFormat, Me.SelectFieldFormat, Me.IsWhereSuitable, Me.SqlValueFormat, Me.ToStringFormat, Me.MaxSelectLength, Me.MaxSelectFieldFormat) With {.IsReadOnly = Me.IsReadOnly}
			Return result
		End Function


		''' <summary>
		''' Same copy as Clone(), but with a different select expression, so the shared catalogue
		''' entry stays unchanged.
		''' </summary>
		Friend Function Clone(selectFieldFormat As String) As DbDataTypeProperties
			Dim result As New DbDataTypeProperties(Me.DataTypes, Me.DataType, Me.ExcelType, Me.DbType,
				Me.DataTypeNameFormat, selectFieldFormat, Me.IsWhereSuitable, Me.SqlValueFormat, Me.ToStringFormat, Me.MaxSelectLength, Me.MaxSelectFieldFormat) With {.IsReadOnly = Me.IsReadOnly}
			Return result
		End Function


		''' <summary>
		''' Placeholders: {0} type name, {1} maxLength, {2} precision, {3} scale (null scale becomes
		''' 0). Null lengths format as empty text, and the leftover brackets are stripped:
		''' "{0}({1})" with no length gives "nvarchar", and "{0}({2},{3})" with neither gives
		''' "decimal(,0)", then "decimal".
		''' </summary>
		Public Function FormatDataType(maxLength As Long?, precision As Integer?, scale As Integer?) As String
			If String.IsNullOrEmpty(Me.DataType) OrElse String.IsNullOrEmpty(Me.DataTypeNameFormat) Then
				Return Nothing
			ElseIf String.Equals(Me.DataType, "DECFLOAT", StringComparison.OrdinalIgnoreCase) Then
				' DECFLOAT ignores DataTypeNameFormat: precision 8 gives DECFLOAT(16), and any
				' other or missing precision gives DECFLOAT(34).
				If precision.HasValue AndAlso precision.Value = 8 Then
					Return "DECFLOAT(16)"
				Else
					Return "DECFLOAT(34)"
				End If
			Else
				' The "varbinary(-1)" replacement is case-sensitive, so it only applies when the
				' stored name is lowercase.
				Dim result As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.DataTypeNameFormat, Me.DataType, maxLength, precision, If(scale, 0)).Replace("(,)", "").Replace("()", "") _
					.Replace("varbinary(-1)", "varbinary(max)").Replace("(,0)", "")
				Return result
			End If
		End Function


		Public Function FormatSelectField(fieldName As String) As String
			Dim isCasted As Boolean = False
			Return FormatSelectField(fieldName, isCasted)
		End Function


		''' <summary>
		''' isCasted is true when "(" appears after the first character, i.e. the field is wrapped
		''' in a function. On empty input it is left as the caller passed it.
		''' </summary>
		Public Function FormatSelectField(fieldName As String, ByRef isCasted As Boolean) As String
			If String.IsNullOrEmpty(fieldName) Then
				Return String.Empty
			ElseIf String.IsNullOrEmpty(Me.SelectFieldFormat) Then
				Return String.Empty
			Else
				isCasted = Me.SelectFieldFormat.IndexOf("("c) > 0
				' The closing quote is taken from the last character of the format and doubled
				' inside the name: "[{0}]" with "a]b" gives "[a]]b]".
				Dim quote As String = Me.SelectFieldFormat.Chars(Me.SelectFieldFormat.Length - 1)
				Select Case quote
					Case """", "]", "`"
						fieldName = fieldName.Replace(quote, quote & quote)
				End Select
				Return String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.SelectFieldFormat, fieldName)
			End If
		End Function


		''' <summary>
		''' Returns the DbType name, not the server type name in DataType.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Me.DbType.ToString
		End Function

	End Class

End Namespace
