' Describes one query-builder parameter and turns its value into text for a SQL statement or an
' OData body. The constructors choose the output formatter from the server type. Bind must run
' once before rows are formatted: it ties the parameter to a table column, a loaded column, a
' fixed value or a special context code, and settles DataTypeProperties. The public GetSqlValue
' then reads each row, or uses the value fixed by Bind, and wraps the text in the PostgreSQL cast
' format when one is set.
Imports System.Globalization

Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders
Friend Class DbQueryBuilderParameter

	Friend Server As DbServer
	''' <summary>
	''' Looked up first in Bind's dictionaries; SourceName is tried only when it differs from Name.
	''' </summary>
	Friend Name As String
	Friend SourceName As String
	''' <summary>
	''' The parameters declaration: code_%p : nvarchar(100)
	''' </summary>
	Friend Declaration As String
	''' <summary>
	''' The parameters name in the SQL statements: @code_%p or :code_%p
	''' </summary>
	Friend SqlName As String
	Friend DataType As String
	''' <summary>
	''' Either given by the field or taken from the bound column's type in Bind, where it falls back
	''' to Object; the SQL formatter relies on it.
	''' </summary>
	Friend DataTypeProperties As DbDataTypeProperties
	''' <summary>
	''' Read by GetTypedValue to choose how OData values are parsed.
	''' </summary>
	Friend ExcelType As DbExcelType
	Friend IsOutputParameter As Boolean
	''' <summary>
	''' -2: RowNumber
	''' -1: Not in table
	'''  0 >= 1: The index in the tableData
	''' </summary>
	Friend TableColumn As Integer
	''' <summary>
	''' 0 = not in the loaded data
	''' 1 >= n: The index in the loadedData
	''' </summary>
	Friend LoadedColumn As Integer
	Friend Property Value As Object
	''' <summary>
	''' Computed once in Bind, either from a fixed value or from Nothing, and returned for every row
	''' that has no column or row-number source.
	''' </summary>
	Friend Property CommonSQLValue As String
	''' <summary>
	''' The format to use as string format on the generated value for this parameter (PostgreSQL)
	''' </summary>
	Friend ValueFormat As String
	''' <summary>
	''' Passed to the JSON helper for the -5 and -6 context codes.
	''' </summary>
	Friend JsonFields As IList(Of DbQueryBuilderParameter)
	Friend UrlConvertFunction As Func(Of Object, Object)
	''' <summary>
	''' Invoked without a null check on OData servers, so it must be set before any value is
	''' produced there.
	''' </summary>
	Friend BodyConvertFunction As Func(Of Object, Object)
	Friend NameAndSeparator As String
	''' <summary>
	''' Set in the constructors from the server type; it points to either the JSON or the
	''' two-argument SQL formatter.
	''' </summary>
	Friend ReadOnly GetOutputValue As Func(Of Object, CultureInfo, String)

	Friend Sub New(server As DbServer, name As String)
		Me.New(server, name, CStr(Nothing))
	End Sub
	Friend Sub New(server As DbServer, name As String, sourceName As String)
		' An empty source name is replaced by one derived from the parameter name.
		If String.IsNullOrEmpty(sourceName) Then sourceName = NameParser.GetSourceName(name)
		Me.Server = server
		Me.Name = name
		Me.SourceName = sourceName
		If server.ServerType = DbServerType.OData Then
			Me.GetOutputValue = AddressOf GetJsonValue
		Else
			Me.GetOutputValue = AddressOf GetSqlValue
		End If
	End Sub
	Friend Sub New(server As DbServer, parameterNameFormat As String, parameter As IDbQueryBuilderField)
		Me.New(server, parameter.Name, If(parameter.SourceName, parameter.Name))
		' The field name fills {0} of the format, so a format "@{0}" with name "code" gives
		' "@code".
		Me.SqlName = String.Format(CultureInfo.InvariantCulture, parameterNameFormat, parameter.Name)
		Me.DataType = parameter.DataType
		Me.DataTypeProperties = parameter.DataTypeProperties
		Me.IsOutputParameter = parameter.IsOutputParameter
		Me.ValueFormat = GetValueFormat(server, parameter)
	End Sub

	''' <summary>
	''' Returns a cast format only for PostgreSQL: DataType "integer" gives "{0}::integer", so "5"
	''' becomes "5::integer". Empty types, "bit", "character" and enum(...) types get no cast.
	''' </summary>
	Private Shared Function GetValueFormat(server As DbServer, parameter As IDbQueryBuilderField) As String
		If server.ServerType = DbServerType.PostgreSQL Then
			If String.IsNullOrEmpty(parameter.DataType) Then
				Return Nothing
			Else
				Select Case parameter.DataType
					Case "bit", "character"
						Return Nothing
					Case Else
				End Select
			End If
			If parameter.DataType.StartsWith("enum(", StringComparison.Ordinal) Then
				Return Nothing
			End If
			Return "{0}::" & parameter.DataType
		Else
			Return Nothing
		End If
	End Function

	Friend Sub Bind(tableColumns As IDictionary(Of String, Integer), tableColumnTypes As IDictionary(Of Integer, DbExcelType), loadedColumns As IDictionary(Of String, Integer), loadedColumnTypes As IDictionary(Of Integer, DbExcelType), values As IDictionary(Of String, Object))
		Dim columnIndex As Integer = 0
		Dim outputValue As Object = Nothing
		Dim columnType As DbExcelType
		' Both dictionaries are tried with Name, then with SourceName, in that order.
		If tableColumns.TryGetValue(Name, columnIndex) OrElse (Name <> SourceName AndAlso tableColumns.TryGetValue(SourceName, columnIndex)) Then
			Me.TableColumn = columnIndex
			If tableColumnTypes IsNot Nothing Then
				If DataTypeProperties IsNot Nothing Then
					' A known type wins and is written back over the column's type; otherwise the
					' parameter adopts the column's type.
					tableColumnTypes(columnIndex) = DataTypeProperties.ExcelType
				ElseIf tableColumnTypes.TryGetValue(columnIndex, columnType) Then
					DataTypeProperties = Server.DataTypes.GetDataTypeProperties(columnType)
				End If
			End If
		Else
			Me.TableColumn = -1
			If loadedColumns IsNot Nothing Then
				' Names that start with "original", in any case, bind to loaded data.
				' "original_price" looks up "price" after dropping 9 characters. "originalprice"
				' is caught by the second test, which drops 8.
				If (Name.StartsWith("original_", StringComparison.OrdinalIgnoreCase) AndAlso loadedColumns.TryGetValue(Name.Substring(9), columnIndex)) _
				OrElse (Name.StartsWith("original", StringComparison.OrdinalIgnoreCase) AndAlso loadedColumns.TryGetValue(Name.Substring(8), columnIndex)) Then
					Me.LoadedColumn = columnIndex
					If loadedColumnTypes IsNot Nothing Then
						If DataTypeProperties IsNot Nothing Then
							loadedColumnTypes(columnIndex) = DataTypeProperties.ExcelType
						ElseIf loadedColumnTypes.TryGetValue(columnIndex, columnType) Then
							DataTypeProperties = Server.DataTypes.GetDataTypeProperties(columnType)
						End If
					End If
				End If
			End If
		End If
		If DataTypeProperties Is Nothing Then
			DataTypeProperties = Server.DataTypes.GetDataTypeProperties(DbExcelType.Object)
		End If
		' A table-bound parameter needs no common value. A fixed value found in values is
		' formatted once with no culture. Anything else gets a context code from its name, such as
		' -2 for ROWNUM.
		If TableColumn >= 0 Then
		ElseIf values IsNot Nothing AndAlso (values.TryGetValue(Name, outputValue) OrElse (Name <> SourceName AndAlso values.TryGetValue(SourceName, outputValue))) Then
			Me.TableColumn = -1
			Me.CommonSQLValue = GetOutputValue.Invoke(outputValue, Nothing)
		Else
			Me.TableColumn = GetParameterContext(Name)
			Me.CommonSQLValue = GetOutputValue.Invoke(Nothing, Nothing)
		End If
	End Sub
	Friend Shared Function GetParameterContext(name As String) As Integer
		' Matching ignores case. Any unknown or empty name gives -1, meaning a plain parameter.
		If String.IsNullOrEmpty(name) Then Return -1
		Select Case name.ToUpperInvariant()
			Case "ROWNUM", "ROWNUM2" : Return -2
			Case "CHANGED_ROW_INDEX", "CHANGEDROWINDEX" : Return -3 '!! Older version !!!
			Case "JSONCOLUMNS", "JSON_COLUMNS" : Return -4
			Case "JSONVALUES", "JSON_VALUES", "JSONVALUESF1", "JSON_VALUES_F1" : Return -5
			Case "JSONVALUESF2", "JSON_VALUES_F2" : Return -6
			Case "JSONCHANGES", "JSON_CHANGES", "JSONCHANGESF1", "JSON_CHANGES_F1" : Return -7
			Case "JSONCHANGESF2", "JSON_CHANGES_F2" : Return -8
			Case "JSONCHANGESF3", "JSON_CHANGES_F3" : Return -9
			Case Else
				Return -1
		End Select
	End Function

	''' <summary>
	''' inverseArray switches the arrays to [column, row] indexing. Table data is checked first,
	''' then loaded data, whose column must be above 0. For ROWNUM, tableRow 3 with offset 1 gives
	''' "4". The -5 and -6 codes differ only in the flag passed to the JSON helper. Codes -4 and -7
	''' to -9 fall through to CommonSQLValue.
	''' </summary>
	Friend Function GetSqlValue(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer, inverseArray As Boolean, culture As CultureInfo, rowNumberOffset As Integer) As String
		Dim outputValue As String
		If TableColumn >= 0 Then
			If inverseArray Then
				outputValue = GetOutputValue.Invoke(tableData(TableColumn, tableRow), culture)
			Else
				outputValue = GetOutputValue.Invoke(tableData(tableRow, TableColumn), culture)
			End If
		ElseIf LoadedColumn > 0 Then
			If inverseArray Then
				outputValue = GetOutputValue.Invoke(loadedData(LoadedColumn, loadedRow), culture)
			Else
				outputValue = GetOutputValue.Invoke(loadedData(loadedRow, LoadedColumn), culture)
			End If
		Else
			Select Case TableColumn
				Case -2 'ROWNUM
					outputValue = (tableRow + rowNumberOffset).ToString("G", CultureInfo.InvariantCulture)
				Case -5 'JSONVALUES
					Dim js = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, inverseArray, culture, rowNumberOffset, JsonFields, False)
					outputValue = GetOutputValue(js, Nothing)
				Case -6 'JSONVALUES_F2
					Dim js = DbQueryBuilderJsonHelper.GetJsonValues(tableData, tableRow, loadedData, loadedRow, row, inverseArray, culture, rowNumberOffset, JsonFields, True)
					outputValue = GetOutputValue(js, Nothing)
				Case -3 'Old version
					outputValue = row.ToString("G", CultureInfo.InvariantCulture)
				Case Else
					outputValue = CommonSQLValue
			End Select
		End If
		' The cast is applied to every result, row numbers and JSON included: "'x'" with
		' "{0}::text" becomes "'x'::text".
		If ValueFormat IsNot Nothing Then
			outputValue = String.Format(CultureInfo.InvariantCulture, ValueFormat, outputValue)
		End If
		Return outputValue
	End Function
	Private Function GetSqlValue(value As Object, culture As CultureInfo) As String
		Return DbSqlValueHelper.FormatSqlValue(value, DataTypeProperties, True, culture)
	End Function
	Private Function GetJsonValue(value As Object, culture As CultureInfo) As String
		Dim typedValue = GetTypedValue(value, culture)
		Dim body = BodyConvertFunction.Invoke(typedValue)
		' A Nothing body yields Nothing instead of throwing.
		Return body?.ToString()
	End Function
	Friend Function GetTypedValue(value As Object, culture As CultureInfo) As Object
		If value Is Nothing Then Return value
		Dim valueType As DbExcelType = ExcelType
		' DateTimeOffset is kept only for strings longer than 13 characters that have a '+' after
		' the first character, or a '-' among the last six. A 25-character string ending in
		' "-05:00" has its last '-' at index 19, past the limit of 18, so it stays an offset.
		' Non-strings and other strings are treated as DateTime.
		If valueType = DbExcelType.DateTimeOffset AndAlso TypeOf value IsNot String Then
			valueType = DbExcelType.DateTime
		ElseIf valueType = DbExcelType.DateTimeOffset Then
			Dim dateText As String = value
			If dateText.Length > 13 AndAlso (dateText.IndexOf("+"c) > 0 OrElse dateText.LastIndexOf("-"c) > dateText.Length - 7) Then
			Else
				valueType = DbExcelType.DateTime
			End If
		End If
		Dim typedValue As Object = Nothing
		' When parsing fails, the original value is passed through unchanged.
		If Not ExcelValueHelper.TryParseExcelValue(value, valueType, culture, typedValue) Then
			typedValue = value
		End If
		Return typedValue
	End Function

	''' <summary>
	''' Returns the name of this parameter:
	''' SqlName if available, otherwise Name.
	''' </summary>
	Public Overrides Function ToString() As String
		Return If(SqlName, Name)
	End Function

End Class
End Namespace
