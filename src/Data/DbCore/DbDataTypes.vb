' Keeps one server's catalogue of column data types and resolves either a type name (with length,
' precision and scale) or an Excel value type into a DbDataTypeProperties entry. Setup code
' registers entries through the AddDataType overloads, and all of them except the one taking
' ready-made properties go through GetAddedDataType. The lookups then read the two dictionaries.
' Names are matched case-insensitively, and a name that cannot be resolved yields a new, uncached
' entry whose Unknown Excel type makes it read-only.
Namespace Data.DbCore


	Friend Class DbDataTypes

		Friend Shared Property IsExcelPlatform As Boolean

		Friend Sub New(server As DbServer)
			Me.Server = server
		End Sub

		Friend ReadOnly Server As DbServer


		''' <summary>
		''' Sets case normalization for registered names, and uppercase wins if both flags are set.
		''' Only the stored key and DataType text change, because lookups already ignore case.
		''' </summary>
		Friend Property IsDataTypeInUppercase As Boolean = False
		Friend Property IsDataTypeInLowercase As Boolean = False
		''' <summary>
		''' Maps each Excel value type to the first entry registered with it. Later registrations
		''' never replace it, so registration order decides the default column type for a value.
		''' </summary>
		Private ReadOnly ValueDataTypeDictionary As New Dictionary(Of DbExcelType, DbDataTypeProperties)
		Friend ReadOnly Property DataTypeDictionary As New Dictionary(Of String, DbDataTypeProperties)(StringComparer.OrdinalIgnoreCase)


		Friend Function AddDataType(dataType As System.Data.DbType, excelType As DbExcelType, dbType As DbTypeEx,
					   dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String) As DbDataTypeProperties
			' The enum name, e.g. "String", becomes the type name. MaxSelectLength is passed as 0,
			' so the long-value select format never applies to this entry.
			Return GetAddedDataType(dataType.ToString, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, 0, Nothing)
		End Function


		Friend Function AddDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
					   dataTypeNameFormat As String, Optional selectFieldFormat As String = Nothing, Optional isWhereSuitable As Boolean = False, Optional sqlValueFormat As String = Nothing, Optional toStringFormat As String = Nothing) As DbDataTypeProperties
			Dim result As DbDataTypeProperties = GetAddedDataType(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, 0, Nothing)
			Dim dbTypeName As String = dbType.ToString
			' Also makes the entry reachable by its DbTypeEx name, but only for the first type
			' registered with that DbTypeEx, because an existing key is left alone.
			If Not Me.DataTypeDictionary.ContainsKey(dbTypeName) Then
				Me.DataTypeDictionary(dbTypeName) = result
			End If
			Return result
		End Function


		Friend Function AddDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
					   dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
					   maxSelectLength As Integer, maxSelectFieldFormat As String) As DbDataTypeProperties
			Return GetAddedDataType(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, maxSelectLength, maxSelectFieldFormat)
		End Function


		''' <summary>
		''' Stores prepared properties under the normalized name and overwrites any earlier entry.
		''' The Excel type map is left untouched, so this never changes the default type for a
		''' value.
		''' </summary>
		Friend Function AddDataType(dataType As String, dataTypeProperties As DbDataTypeProperties) As DbDataTypeProperties
			If Me.IsDataTypeInUppercase Then
				dataType = dataType.ToUpperInvariant
			ElseIf Me.IsDataTypeInLowercase Then
				dataType = dataType.ToLowerInvariant
			End If
			Me.DataTypeDictionary(dataType) = dataTypeProperties
			Return dataTypeProperties
		End Function


		Friend Function GetAddedDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
					   dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
					   maxSelectLength As Integer, maxSelectFieldFormat As String) As DbDataTypeProperties
			If Me.IsDataTypeInUppercase Then
				dataType = dataType.ToUpperInvariant
			ElseIf Me.IsDataTypeInLowercase Then
				dataType = dataType.ToLowerInvariant
			End If
			Dim result As New DbDataTypeProperties(Me, dataType, excelType, dbType,
				dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, maxSelectLength, maxSelectFieldFormat)
			' A repeated name overwrites the earlier entry here, unlike the Excel type map below.
			Me.DataTypeDictionary(dataType) = result
			If Not Me.ValueDataTypeDictionary.ContainsKey(excelType) Then
				Me.ValueDataTypeDictionary(excelType) = result
			End If
			Return result
		End Function


		Private Function GetDataTypeProperties(dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?) As DbDataTypeProperties
			If String.IsNullOrEmpty(dataType) Then
				' An empty or null name is treated as "variant" and looked up like any other name.
				dataType = "variant"
			End If
			Dim result As DbDataTypeProperties = Nothing
			If Not Me.DataTypeDictionary.TryGetValue(dataType, result) Then
				'it's not included in the predefined list
				Select Case Me.Server.ServerType
					Case DbServerType.MySQL
						If dataType.StartsWith("enum(", StringComparison.Ordinal) Then
							If Me.DataTypeDictionary.TryGetValue("enum", result) Then
								Return result
							End If
						ElseIf dataType.StartsWith("set(", StringComparison.Ordinal) Then
							If Me.DataTypeDictionary.TryGetValue("set", result) Then
								Return result
							End If
						End If
					Case DbServerType.PostgreSQL
						If dataType.StartsWith("enum(", StringComparison.Ordinal) Then
							If Me.DataTypeDictionary.TryGetValue("enum", result) Then
								Return result
							End If
						End If
					Case DbServerType.Oracle
						If dataType.StartsWith("INTERVAL DAY(", StringComparison.Ordinal) AndAlso dataType.IndexOf(") TO SECOND(", StringComparison.Ordinal) > 0 Then
							If Me.DataTypeDictionary.TryGetValue("INTERVAL DAY TO SECOND", result) Then
								' Clones the generic interval entry and caches it under the full
								' name, so the next lookup matches exactly. The full text also
								' becomes the name format, so FormatDataType hands back, e.g.,
								' "INTERVAL DAY(2) TO SECOND(6)" unchanged.
								result = Me.AddDataType(dataType, result.Clone)
								result.DataTypeNameFormat = dataType
								Return result
							End If
						ElseIf dataType.StartsWith("INTERVAL YEAR(", StringComparison.Ordinal) AndAlso dataType.EndsWith(") TO MONTH", StringComparison.Ordinal) Then
							If Me.DataTypeDictionary.TryGetValue("INTERVAL YEAR TO MONTH", result) Then
								result = Me.AddDataType(dataType, result.Clone)
								result.DataTypeNameFormat = dataType
								Return result
							End If
						End If
				End Select
				' This fallback is not cached, so each miss builds a fresh entry.
				Return New DbDataTypeProperties(Me, dataType, DbExcelType.Unknown, DbTypeEx.Object,
					"{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
			Else
				' Prefers a more specific registered entry if one exists. For example, with a
				' format "{0}({1})" and maxLength -1, "varbinary" formats to "varbinary(max)", and
				' an entry under that name replaces the generic one.
				Dim finalDataType As String = result.FormatDataType(maxLength, precision, scale)
				'check if an exact match exists for the formatted data type
				If Not String.Equals(dataType, finalDataType, StringComparison.OrdinalIgnoreCase) Then
					Dim safeResult As DbDataTypeProperties = Nothing
					If Me.DataTypeDictionary.TryGetValue(finalDataType, safeResult) Then
						result = safeResult
					End If
				End If
				' A null maxLength makes the comparison Nothing, which counts as false. With
				' MaxSelectLength 8000 and maxLength 10000, a clone gets MaxSelectFieldFormat, so
				' the shared registered entry is never altered.
				If result.MaxSelectLength > 0 AndAlso maxLength > result.MaxSelectLength Then
					result = result.Clone
					result.SelectFieldFormat = result.MaxSelectFieldFormat
				End If
				Return result
			End If
		End Function


		''' <summary>
		''' Resolves through the provider's server catalogue and then passes the result to the
		''' server's GetSpecificDataTypes, whose return value is the final answer.
		''' </summary>
		Public Shared Function GetDataTypeProperties(provider As DbProvider, isExcel As Boolean, dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties
			If provider Is Nothing Then Return Nothing
			Dim result As DbDataTypeProperties = provider.Server.DataTypes.GetDataTypeProperties(dataType, maxLength, precision, scale)
			Return provider.Server.GetSpecificDataTypes(provider, isExcel, result, dataType, maxLength, precision, scale, columnDefault)
		End Function


		Public Function GetDataTypeProperties(dataType As String) As DbDataTypeProperties
			If String.IsNullOrEmpty(dataType) Then
				Return Nothing
			Else
				Dim result As DbDataTypeProperties = Nothing
				If Me.DataTypeDictionary.TryGetValue(dataType, result) Then
					Return result
				Else
					' Falls back to the name before the first parenthesis, e.g. "decimal(10,2)"
					' becomes "decimal". A name starting with "(" is excluded because the index
					' must be above 0.
					If dataType.IndexOf("("c) > 0 AndAlso Me.DataTypeDictionary.TryGetValue(dataType.Substring(0, dataType.IndexOf("("c)).Trim, result) Then
						Return result
					Else
						Return New DbDataTypeProperties(Me, dataType, DbExcelType.Unknown, DbTypeEx.Object, "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
					End If
				End If
			End If
		End Function


		Public Function GetDataTypeProperties(valueType As DbExcelType) As DbDataTypeProperties
			Dim result As DbDataTypeProperties = Nothing
			If Me.ValueDataTypeDictionary.TryGetValue(valueType, result) Then
				Return result
			Else
				' When no entry was registered for the value type, falls back to a related type.
				' DateTime, Double and unlisted types fall through to the unregistered entry
				' below.
				Select Case valueType
					Case DbExcelType.Date, DbExcelType.Time
						If Me.ValueDataTypeDictionary.TryGetValue(DbExcelType.DateTime, result) Then
							Return result
						End If
					Case DbExcelType.DateTimeOffset
						If Me.ValueDataTypeDictionary.TryGetValue(DbExcelType.String, result) Then
							Return result
						End If
					Case DbExcelType.Guid
						' A Guid maps to a fixed-size column only on these three servers, resolved
						' through the length-aware lookup. On other servers the result stays
						' Nothing.
						Select Case Me.Server.ServerType
							Case DbServerType.Oracle
								Return Me.GetDataTypeProperties("RAW", 16, Nothing, Nothing)
							Case DbServerType.DB2
								Return Me.GetDataTypeProperties("CHARACTER", 36, Nothing, Nothing)
							Case DbServerType.MySQL
								Return Me.GetDataTypeProperties("CHAR", 36, Nothing, Nothing)
						End Select
					Case DbExcelType.DateTime

					Case DbExcelType.Double

				End Select
				' A failed TryGetValue leaves result as Nothing, so every unmatched path ends with
				' an empty-named Unknown entry.
				If result Is Nothing Then
					Return New DbDataTypeProperties(Me, "", DbExcelType.Unknown, DbTypeEx.Object, "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
				Else
					Return result
				End If
			End If
		End Function

	End Class

End Namespace
