' Turns JSON text into a two-dimensional object array whose first index is the output column and
' second the row, with row 0 holding column names. The main path walks the parsed tree twice
' through ReadData and ParseJsonObject. The first pass, with no array, records a ColumnData per
' dotted path with value, row and nesting counts. CalculateOutput and FindRoot then pick root
' paths and number the output columns, and CalculateRowIncrementColumns assigns each row-starting
' column its first row. The second pass writes typed values. ParserData persists between ParseText
' calls, so later pages reuse the first page's column layout and append rows. Flat key/value
' output, REST results and HTML wrapped in JSON take separate early exits.
Imports System.Text
Imports Galtario.Data.Converters.Parsers.JSON
Imports Galtario.Helpers

Namespace Data.Converters.Parsers

Friend NotInheritable Class ParserJson
Implements IParser

	''' <summary>
	''' Column values whose last value begins with this prefix, after leading quotes are trimmed,
	''' are left out of the output by CalculateOutput.
	''' </summary>
	Private Const SchemaPrefix As String = "http://schemas."

	''' <summary>
	''' Base for "\/Date(n)\/" strings, whose number is added as milliseconds.
	''' </summary>
	Private Shared ReadOnly EpochZero As New DateTime(1970, 1, 1)

	''' <summary>
	''' Exact formats tried only for text without a decimal point that holds at least two dashes,
	''' the first of them not at the start.
	''' </summary>
	Private Shared ReadOnly DateFormats() As String = {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}

	''' <summary>
	''' Kept for the life of the instance: whether Metadata is empty is how ParseText tells a first
	''' page from a following one, and StartRow carries the next free row between pages.
	''' </summary>
	Private ReadOnly ParserData As New ParserMetadata

	''' <summary>
	''' Held for the instance and handed to JsonRestParser on every REST conversion.
	''' </summary>
	Private RestParserContext As Object

	''' <summary>
	''' These settings are nullable so the constructor can tell "not given" from an explicit value;
	''' AddRowNum and RowNumBase get defaults there, and the rest are passed on unchanged to the
	''' HTML parser.
	''' </summary>
	Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
	Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
	Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
	Friend Property FirstRow As Integer? Implements IParser.FirstRow
	Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames
	Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

	Public Property RootPath As String
	Public Property SkippedNodes As String
	Public Property KeptNodes As String
	Public Property RowValues As Boolean
	Public Property CapitalLetter As Boolean
	Public Property IsApiResult As Boolean

	''' <summary>
	''' SetParserValues fills the IParser properties first; the named lookups after it fill the
	''' JSON-specific ones, including ParserData.AsIs.
	''' </summary>
	Friend Sub New(parserParameters As IDictionary(Of String, Object))
		ParserUtils.SetParserValues(parserParameters, Me)
		If (parserParameters IsNot Nothing) Then
			ParserUtils.SetParserValue(parserParameters, "RootPath", RootPath)
			ParserUtils.SetParserValue(parserParameters, "SkippedNodes", SkippedNodes)
			ParserUtils.SetParserValue(parserParameters, "KeptNodes", KeptNodes)
			ParserUtils.SetParserValue(parserParameters, "AsIs", ParserData.AsIs)
			ParserUtils.SetParserValue(parserParameters, "RowValues", RowValues)
			ParserUtils.SetParserValue(parserParameters, "CapitalLetter", CapitalLetter)
			ParserUtils.SetParserValue(parserParameters, "ApiResult", IsApiResult)
		End If
		If Not AddRowNum.HasValue Then
			AddRowNum = False
		End If
		If Not RowNumBase.HasValue Then
			RowNumBase = 0
		End If
		ParserData.AddRowNum = AddRowNum.Value
		' Row numbers are written as OutputRowIndex + NumOffset. Row 1 is the first row below the
		' header row, so it gets 1 + (RowNumBase - 1) = RowNumBase; a base of 0 numbers rows 0, 1,
		' 2...
		ParserData.NumOffset = RowNumBase.Value - 1
		' When row numbers are added they take column 0, so data columns start at 1.
		ParserData.FirstCol = If(AddRowNum.Value, 1, 0)
	End Sub

	Friend Shared Function IsJSON(text As String) As Boolean
		Return JsonHelper.IsJSON(text)
	End Function

''' <summary>
''' Parses the text but only reads the root columns.
''' </summary>
''' <param name="text">The text to parse and read only the root columns</param>
''' <returns>A string of separated column names.</returns>
	Friend Function GetRoots(text As String) As String
		' Empty input yields Nothing rather than an empty list.
		If String.IsNullOrEmpty(text) Then
			Return Nothing
		End If
		Dim nextLinks As New List(Of String)
		Dim obj As Object = JsonHelper.ParseJsonRaw(text)
		' Metadata-only pass, because no array is passed; the collected columns stay in
		' ParserData.
		ReadData(obj, ParserData, Nothing, 0, nextLinks)
		Dim retval As New StringBuilder
		' A top-level array with a single element is reported by its element's fields, so the
		' synthetic "F1" column is skipped and the "F1." prefix is cut from the others: "F1.name"
		' becomes "name".
		If ParserData.IsTopLevelArray AndAlso ParserData.Metadata.Item("F1").RowCount = 1 Then
			For Each c As ColumnData In ParserData.Metadata.Values
				If c.ColumnName = "F1" Then
					Continue For
				End If
				retval.AppendLine(c.ColumnName.Substring(3))
			Next
		Else
			For Each c As ColumnData In ParserData.Metadata.Values
				retval.AppendLine(c.ColumnName)
			Next
		End If
		Return retval.ToString
	End Function

	Private Function IParser_GetRoots(text As String) As String Implements IParser.GetRoots
		Return GetRoots(text)
	End Function

	''' <summary>
	''' The typed-value converter is given to the parser, so leaves arrive already converted; a
	''' parse that returns Nothing leaves arr untouched.
	''' </summary>
	Friend Shared Sub ParseJsonValues(text As String, ByRef arr As Object(,), rootPathValue As String)
		Dim obj As Object = JsonHelper.ParseJson(text, AddressOf GetJsonFinanceTypedValue, True)
		If obj Is Nothing Then
			Return
		End If
		Dim keys As New List(Of String)
		Dim values As New List(Of Object)
		ParseJsonValues(obj, Nothing, "", keys, values)
		ParserRowValues.AddOutputValues(keys, values, arr, rootPathValue)
	End Sub

	''' <summary>
	''' Flattens the tree into parallel key and value lists, joining object keys with dots and
	''' adding list positions as path segments. For {"a":{"b":[5,6]}} the keys are "a.b.0" and
	''' "a.b.1"; a top-level list gives "0", "1"... Nothing values add no key at all.
	''' </summary>
	Private Shared Sub ParseJsonValues(value As Object, name As String, parent As String, keys As IList(Of String), keyValues As IList(Of Object))
		If value Is Nothing Then
			Return
		End If
		Dim obj As IDictionary(Of String, Object)
		Dim an As IList(Of Object)
		obj = TryCast(value, IDictionary(Of String, Object))
		If obj IsNot Nothing Then
			For Each de As KeyValuePair(Of String, Object) In obj
				' No separator is added at the top, where both name and parent are empty, so
				' top-level keys have no leading dot.
				Dim parentName As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}{2}", parent, name, If(String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(parent), "", "."))
				ParseJsonValues(de.Value, de.Key, parentName, keys, keyValues)
			Next
		Else
			an = TryCast(value, IList(Of Object))
			If an IsNot Nothing Then
				For i As Integer = 0 To an.Count - 1
					Dim parentName As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}{2}{3}", parent, name, If(String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(parent), "", "."), i)
					ParseJsonValues(an(i), Nothing, parentName, keys, keyValues)
				Next
			Else
				keys.Add(parent & name)
				keyValues.Add(value)
			End If
		End If
	End Sub

	''' <summary>
	''' Returns False when JsonRestParser cannot convert the tree, so ParseText falls back to the
	''' generic path. On success it also looks for a next-page link among the top-level keys only.
	''' </summary>
	Friend Function ParseRest(json As Object, ByRef arr As Object(,), ByRef nextUrl As String) As Boolean
		nextUrl = Nothing
		' If() supplies True only when AddRowNum has no value, and the constructor always gives it
		' one.
		If Not JsonRestParser.ConvertJsonToArray(json, arr, If(AddRowNum, True), RootPath, RestParserContext) Then
			Return False
		End If
		DataCleaned = True
		Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
		If obj IsNot Nothing Then
			For Each de As KeyValuePair(Of String, Object) In obj
				' Matches any key containing "nextLink", case-sensitively; when several match, the
				' last one with a usable value wins.
				If de.Key.IndexOf("nextLink", StringComparison.Ordinal) >= 0 Then
					Dim s As String = TryCast(de.Value, String)
					' The first and last characters are cut as quotes before unquoting, so a value
					' must be longer than two characters to be used.
					If Not String.IsNullOrEmpty(s) AndAlso s.Length > 2 Then
						nextUrl = JsonHelper.UnquoteValue(s.Substring(1, s.Length - 2))
					End If
				End If
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' Handles a response that is a single-property object whose string value contains "&lt;table"
	''' or "&lt;div" at any position after the first. The string is handed to ParserHTML along with
	''' this parser's settings. Returns True only when that handoff happened.
	''' </summary>
	Private Function IsEmbeddedHtml(json As Object, ByRef arr As Object(,), ByRef nextUrl As String) As Boolean
		Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
		If obj IsNot Nothing AndAlso obj.Count = 1 Then
			Dim v As Object = Nothing
			' The object has exactly one entry, so the loop only fetches its value.
			For Each de As KeyValuePair(Of String, Object) In obj
				v = de.Value
			Next
			If v IsNot Nothing AndAlso TypeOf v Is String Then
				Dim s As String = CStr(v)
				If s.IndexOf("<table", StringComparison.Ordinal) > 0 OrElse s.IndexOf("<div", StringComparison.Ordinal) > 0 Then
					If s.StartsWith("""", StringComparison.Ordinal) Then
						s = s.Substring(1, s.Length - 2)
					End If
					Dim properties As Dictionary(Of String, Object)
					properties = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
					properties.Add("AddRowNum", AddRowNum)
					properties.Add("RowNumBase", RowNumBase)
					properties.Add("HasRowNum", HasRowNum)
					properties.Add("FirstRow", FirstRow)
					properties.Add("FirstRowHasNames", FirstRowHasNames)
					properties.Add("RootPath", RootPath)
					Dim htmlParser As New ParserHTML(properties)
					htmlParser.ParseText(s, arr, nextUrl)
					' The HTML parser decides whether its first row is a header, and that decision
					' is passed back through this parser's property.
					FirstRowHasNames = htmlParser.FirstRowHasNames
					Return True
				End If
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Tries, in order: empty text, flat key/value output, REST conversion, embedded HTML, and
	''' finally the two-pass table build. The first to apply returns, so the two-pass path only runs
	''' for plain JSON that none of the others claimed.
	''' </summary>
	Friend Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String)
		Dim obj As Object
		Dim nextLinks As List(Of String)
		If String.IsNullOrEmpty(text) Then
			nextUrl = Nothing
			Return
		End If
		' API results are parsed as given; other text is first passed through
		' JsonHelper.PrepareContent.
		If Not IsApiResult Then
			text = JsonHelper.PrepareContent(text)
		End If
		If RowValues Then
			ParseJsonValues(text, arr, RootPath)
			' This path resolves the next page through the instance GetNextUrl, not the
			' metadata-based overload used below.
			GetNextUrl(text, nextUrl)
			Return
		End If
		obj = JsonHelper.ParseJsonRaw(text)

		If IsApiResult Then
			If ParseRest(obj, arr, nextUrl) Then
				Return
			End If
		End If

		If IsEmbeddedHtml(obj, arr, nextUrl) Then
			Return
		End If

		' The two-pass path always puts column names in row 0.
		FirstRowHasNames = True
		nextLinks = New List(Of String)
		' First page: collect metadata, choose roots and columns, then size the array. If no
		' column was found, arr and nextUrl are left as they were.
		If ParserData.Metadata.Count = 0 Then
			ReadData(obj, ParserData, Nothing, 0, nextLinks)
			If ParserData.Metadata.Count = 0 Then
				Return
			End If
			CalculateOutput(ParserData, RootPath, SkippedNodes, KeptNodes, CapitalLetter)
			CalculateRowIncrementColumns(ParserData)
			' The column dimension has ColumnCount entries plus one for row numbers, and rows run
			' from 0 (names) to RowCount. For example, 3 columns with row numbers and 5 rows give
			' arr(3, 5).
			ReDim arr(ParserData.ColumnCount - 1 + If(ParserData.AddRowNum, 1, 0), 0 To ParserData.RowCount)

			If ParserData.AddRowNum Then
				arr(0, 0) = "_RowNum"
			End If

			For Each cs As ColumnData In ParserData.Metadata.Values
				' A negative OutputColumnIndex marks a column that is not written.
				If cs.OutputColumnIndex >= 0 Then
					arr(cs.OutputColumnIndex, 0) = cs.OutputColumnName
				End If
			Next
		Else
			' Later page: counts from the previous page are cleared so this page's metadata pass
			' counts only its own values, while output names and indexes are kept.
			For Each cs As ColumnData In ParserData.Metadata.Values
				cs.ValueCount = 0
				cs.RowCount = 0
			Next
			ReadData(obj, ParserData, Nothing, 0, nextLinks)
			CalculateRowIncrementColumns(ParserData)
			' Only the row dimension grows, which ReDim Preserve allows. An array with rows 0..5
			' (length 6) and a new RowCount of 4 gets upper bound 9, adding rows 6..9.
			ReDim Preserve arr(arr.GetLength(0) - 1, arr.GetLength(1) + ParserData.RowCount - 1)
		End If
		' Output pass: the same tree is walked again, now writing into arr from StartRow.
		ReadData(obj, ParserData, arr, ParserData.StartRow, nextLinks)
		If Not ParserData.AsIs Then
			ParserJsonSpecial.ChangeSpecialFormats(text, arr, ParserData.StartRow)
		End If
		' Advances the shared start row so the next page appends below this one.
		ParserData.StartRow += ParserData.RowCount
		nextUrl = GetNextUrl(nextLinks, ParserData.NextUrlColumn, ParserData.Metadata, text, nextUrl)
	End Sub

	Private Sub IParser_ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
		ParseText(text, arr, nextUrl)
	End Sub

	''' <summary>
	''' Decides which collected columns become output columns, what they are called and at which
	''' index. Skip and keep lists are split on ';' or ',' and matched as case-insensitive suffixes
	''' of the full dotted column name.
	''' </summary>
	Private Shared Sub CalculateOutput(parserMetadata As ParserMetadata, rootPathValue As String, skippedColumns As String, KeptColumns As String, capitalize As Boolean)
		Dim names As New List(Of String)
		If Not String.IsNullOrEmpty(skippedColumns) Then
			names.AddRange(skippedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
		End If
		If Not String.IsNullOrEmpty(KeptColumns) Then
			Dim keptArray() As String = KeptColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
			For Each cs As ColumnData In parserMetadata.Metadata.Values
				For Each k As String In keptArray
					If cs.ColumnName.EndsWith(k, StringComparison.OrdinalIgnoreCase) Then
						cs.IsKeptColumn = True
					End If
				Next
			Next
		End If
		FindRoot(parserMetadata, rootPathValue)
		' Without a root no column is placed, and ColumnCount stays at the 0 FindRoot set.
		If parserMetadata.RootColumns.Count = 0 Then
			Return
		End If
		' A trailing dot makes prefix matching stop at a path boundary: root "d.results" matches
		' "d.results.id" but not "d.resultsX". The column name gets a dot too, so the root column
		' itself also matches.
		Dim rootPathArray As New List(Of String)(parserMetadata.RootColumns.ToArray)
		For n As Integer = 0 To rootPathArray.Count - 1
			rootPathArray(n) &= "."
		Next
		Dim outputColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
		For Each c As ColumnData In parserMetadata.Metadata.Values
			' A "__next" column holding exactly one value is remembered for the next-page lookup,
			' whether or not it is output.
			If c.ValueCount = 1 AndAlso c.ColumnName.EndsWith("__next", StringComparison.OrdinalIgnoreCase) Then
				parserMetadata.NextUrlColumn = c.ColumnName
			End If
			' Kept columns bypass these filters. Other columns must have values, must not contain
			' "__metadata." after position 0, must not hold a value starting with SchemaPrefix,
			' and must not be named "type" or "rel". Kept columns still need a root and can still
			' be skipped by name.
			If c.IsKeptColumn OrElse (c.ValueCount <> 0 AndAlso
				c.ColumnName.IndexOf("__metadata.", StringComparison.Ordinal) <= 0 AndAlso
				(c.LastValue Is Nothing OrElse Not c.LastValue.ToString.TrimStart(""""c).StartsWith(SchemaPrefix, StringComparison.OrdinalIgnoreCase)) AndAlso
				c.PropertyName <> "type" AndAlso c.PropertyName <> "rel") Then
				Dim rootPrefix As String = Nothing
				' The first root in the list whose prefix matches is used to shorten the name.
				For rootIndex As Integer = 0 To rootPathArray.Count - 1
					If (c.ColumnName & ".").StartsWith(rootPathArray(rootIndex), StringComparison.OrdinalIgnoreCase) Then
						rootPrefix = rootPathArray(rootIndex)
						Exit For
					End If
				Next
				If String.IsNullOrEmpty(rootPrefix) Then
					Continue For
				End If
				Dim skipProperty As Boolean = False
				For Each name As String In names
					' Suffix matching is broad: a skip entry "id" removes "d.results.id" and also
					' "d.results.userid".
					If c.ColumnName.EndsWith(name, StringComparison.OrdinalIgnoreCase) Then
						skipProperty = True
						Exit For
					End If
				Next
				If skipProperty Then
					Continue For
				End If
				' A column that is itself a root, such as a list of plain values, is named by its
				' last segment: "F1.prices" becomes "prices".
				If c.ColumnName & "." = rootPrefix Then
					Dim n() As String = c.ColumnName.Split("."c)
					c.OutputColumnName = n(n.Length - 1)
				Else
					' The root prefix is removed and the remaining dots become underscores:
					' "d.results.address.city" with root "d.results." becomes "address_city".
					c.OutputColumnName = FormatOutputColumnName(c.ColumnName.Replace(rootPrefix, ""))
				End If
				If capitalize Then
					c.OutputColumnName = CapitalizeFirstLetter(c.OutputColumnName)
				End If
				Dim columnIndex As Integer
				' Columns from different paths that end up with the same name, compared
				' case-insensitively, share one output column, so their values stack in it.
				If outputColumns.TryGetValue(c.OutputColumnName, columnIndex) Then
					c.OutputColumnIndex = columnIndex
				Else
					parserMetadata.ColumnCount += 1
					c.OutputColumnIndex = parserMetadata.FirstCol + parserMetadata.ColumnCount - 1
					outputColumns(c.OutputColumnName) = c.OutputColumnIndex
				End If
			End If
		Next

		' When the output looks like price data (high/low/open, or Hp/Lp/Op), every output column
		' is renumbered in the order ColumnNameComparer gives, starting at FirstCol.
		If (outputColumns.ContainsKey("high") AndAlso
			outputColumns.ContainsKey("low") AndAlso
			outputColumns.ContainsKey("open")) OrElse
			(outputColumns.ContainsKey("Hp") AndAlso
			outputColumns.ContainsKey("Lp") AndAlso
			outputColumns.ContainsKey("Op")) Then
			Dim keys As New List(Of String)
			keys.AddRange(outputColumns.Keys)
			keys.Sort(New ColumnNameComparer)
			For k As Integer = 0 To keys.Count - 1
				outputColumns(keys(k)) = parserMetadata.FirstCol + k
			Next
			For Each c As ColumnData In parserMetadata.Metadata.Values
				If c.OutputColumnIndex < 0 Then
					Continue For
				End If
				Dim index As Integer
				If Not outputColumns.TryGetValue(c.OutputColumnName, index) Then
					Continue For
				End If
				c.OutputColumnIndex = index
			Next
		End If
	End Sub

	Friend Shared Function FormatOutputColumnName(name As String) As String
		If String.IsNullOrEmpty(name) Then
			Return name
		End If
		Return name.Replace("."c, "_"c)
	End Function

	Friend Shared Function CapitalizeFirstLetter(name As String) As String
		If String.IsNullOrEmpty(name) Then
			Return name
		End If
		Dim nameChars() As Char = name.ToArray
		nameChars(0) = Char.ToUpperInvariant(nameChars(0))
		Return New String(nameChars)
	End Function

	''' <summary>
	''' Decides which output columns start a new row for each value (IsIncrement) and at which row
	''' each begins, and sets the total RowCount. The first placed column always increments. It also
	''' chooses an anchor: itself, or the latest list column above it. Later columns under the
	''' anchor increment only when they share an output name with an earlier incrementing column.
	''' Columns outside the anchor also increment when they are lists with the same value count as
	''' the anchor.
	''' </summary>
	Private Shared Sub CalculateRowIncrementColumns(parserMetadata As ParserMetadata)
		Dim arrayColumn As ColumnData = Nothing
		Dim objectColumn As ColumnData = Nothing
		Dim rowCounts As New Dictionary(Of String, Integer)
		Dim isFirstColumn As Boolean = True
		parserMetadata.RowCount = 0
		For Each c As ColumnData In parserMetadata.Metadata.Values
			' List columns are tracked even when unplaced, because they decide the anchor for the
			' placed columns below them.
			If c.IsArray Then
				arrayColumn = c
			End If
			If c.OutputColumnIndex < 0 Then
				Continue For
			End If
			' Named-list columns are never incrementing themselves; their key is written alongside
			' the child column that is.
			If c.IsNamedList Then
				Continue For
			End If
			If objectColumn IsNot Nothing Then
				If c.ColumnName.StartsWith(objectColumn.ColumnName & ".", StringComparison.Ordinal) Then
					If rowCounts.ContainsKey(c.OutputColumnName) Then
						CalculateColumnIncrements(parserMetadata, c, rowCounts)
					End If
				Else
					If (objectColumn.ValueCount = c.ValueCount AndAlso c.IsArray) OrElse rowCounts.ContainsKey(c.OutputColumnName) Then
						CalculateColumnIncrements(parserMetadata, c, rowCounts)
					End If
				End If
			Else
				If arrayColumn Is Nothing Then
					objectColumn = c
				ElseIf Not c.ColumnName.StartsWith(arrayColumn.ColumnName, StringComparison.Ordinal) Then
					objectColumn = c
				ElseIf c.IsArray AndAlso c.OutputColumnIndex = parserMetadata.FirstCol Then
					objectColumn = c
				Else
					objectColumn = arrayColumn
				End If
				If isFirstColumn Then
					isFirstColumn = False
					CalculateColumnIncrements(parserMetadata, c, rowCounts)
				ElseIf c.ObjectLevel > 0 AndAlso c.IsArray Then
					CalculateColumnIncrements(parserMetadata, c, rowCounts)
				End If
			End If
		Next
	End Sub

''' <summary>Calculates the start row for each column metadata.</summary>
''' <param name="parserMetadata">The Metadata of the dynamic Json list.</param>
''' <param name="columnData">The metadata of each column.</param>
''' <param name="rowCounts">The dictionary that keeps track of the number of points in the outputted columns.</param>
	Private Shared Sub CalculateColumnIncrements(parserMetadata As ParserMetadata, columnData As ColumnData, rowCounts As IDictionary(Of String, Integer))
		' Columns that share an output name are stacked: each starts where the previous one in
		' that name ended. Two "price" columns with 3 values and 2 rows start at StartRow + 0 and
		' StartRow + 3, and RowCount becomes 5. Each column counts as the larger of its value
		' count and its row count.
		columnData.IsIncrement = True
		Dim prevValueCount As Integer
		If Not rowCounts.TryGetValue(columnData.OutputColumnName, prevValueCount) Then
			prevValueCount = 0
		End If
		Dim maxValueCount As Integer = If(columnData.ValueCount > columnData.RowCount, columnData.ValueCount, columnData.RowCount)
		columnData.StartRow = parserMetadata.StartRow + prevValueCount
		rowCounts(columnData.OutputColumnName) = prevValueCount + maxValueCount
		If parserMetadata.RowCount < prevValueCount + maxValueCount Then
			parserMetadata.RowCount = prevValueCount + maxValueCount
		End If
	End Sub

''' <summary>Find the root element.</summary>
''' <param name="parserMetadata">The metadata and information collected about the JSON dynmic list during the first run</param>
''' <param name="rootPathValue">The user selected root path column or null.</param>
''' <remarks>If a rootPath is selected then the root paths are selected using it.
''' Otherwise, the root paths are there are single top elements with multiple rows.
''' If there are no single root elements then select all the single value elements.</remarks>
	Private Shared Sub FindRoot(parserMetadata As ParserMetadata, rootPathValue As String)
		Dim rootColumns As HashSet(Of String) = parserMetadata.RootColumns
		' Roots and the column count are rebuilt from scratch each time; CalculateOutput counts
		' columns up from this zero.
		rootColumns.Clear()
		parserMetadata.ColumnCount = 0
		If parserMetadata.Metadata.Count = 0 Then
			Return
		End If
		If rootPathValue IsNot Nothing Then
			' Each entry is a dotted path in which "*" matches any one segment. A column matches
			' when its leading segments agree, so descendants match too: "data.*.id" matches
			' "data.x.id" and "data.x.id.y".
			Dim rootElements() As String = rootPathValue.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
			Dim rootParts(rootElements.Length - 1) As IList(Of String)
			Dim prefix As String = "F1."
			For r As Integer = 0 To rootElements.Length - 1
				' For a top-level array, "F1." is prepended unless present, so users can write
				' "items" for "F1.items".
				If parserMetadata.IsTopLevelArray AndAlso Not rootElements(r).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
					rootParts(r) = (prefix & rootElements(r)).Split("."c)
				Else
					rootParts(r) = rootElements(r).Split("."c)
				End If
			Next
			For Each v As String In parserMetadata.Metadata.Keys
				Dim value As String = v
				Dim valueParts() As String = value.Split("."c)
				For p As Integer = 0 To rootElements.Length - 1
					' A column with fewer segments than the root path cannot lie under it.
					If rootParts(p).Count > valueParts.Length Then
						Continue For
					End If
					Dim isRootPart As Boolean = True
					For rootPartIndex As Integer = rootParts(p).Count - 1 To 0 Step -1
						If rootParts(p)(rootPartIndex) = "*" Then
							Continue For
						End If
						If Not String.Equals(rootParts(p)(rootPartIndex), valueParts(rootPartIndex), StringComparison.OrdinalIgnoreCase) Then
							isRootPart = False
							Exit For
						End If
					Next
					If isRootPart Then
						rootColumns.Add(value)
						Exit For
					End If
				Next
			Next
		Else
			If rootColumns.Count = 0 Then
				' Without a root path, these well-known wrappers win when present, "d.results"
				' before "feed.entry".
				Dim preferredRoots() As String = {"d.results", "feed.entry"}
				For Each preferredRoot As String In preferredRoots
					If parserMetadata.Metadata.ContainsKey(preferredRoot) Then
						rootColumns.Add(preferredRoot)
						Exit For
					End If
				Next
			End If
			If rootColumns.Count = 0 Then
				' Next choice: a first column sitting directly in a top-level list and holding
				' values.
				Dim firstElement As ColumnData = parserMetadata.Metadata.Values(0)
				If firstElement.ArrayLevel = 1 Then
					If firstElement.ValueCount > 0 Then
						rootColumns.Add(firstElement.ColumnName)
					ElseIf parserMetadata.Metadata.Values.Count > 1 AndAlso parserMetadata.Metadata.Values(1).ArrayLevel = 1 AndAlso parserMetadata.Metadata.Values(1).ValueCount > 0 Then
					End If
				End If
			End If
			If rootColumns.Count = 0 Then
				' Last choice compares the container with the most rows (rows but no direct
				' values) against the column with the most direct values. Among equals the first
				' met wins.
				Dim mostRowsColumn As ColumnData = Nothing
				Dim mostValuesColumn As ColumnData = Nothing
				For Each cs As ColumnData In parserMetadata.Metadata.Values
					If cs.RowCount > 0 AndAlso cs.ValueCount = 0 Then
						If mostRowsColumn Is Nothing OrElse mostRowsColumn.RowCount < cs.RowCount Then
							mostRowsColumn = cs
						Else
							Continue For
						End If
					End If
					If cs.ValueCount > 0 Then
						If mostValuesColumn Is Nothing OrElse mostValuesColumn.ValueCount < cs.ValueCount Then
							mostValuesColumn = cs
						Else
							Continue For
						End If
					End If
				Next
				If mostValuesColumn Is Nothing Then
					If mostRowsColumn Is Nothing Then
						Return
					End If
					rootColumns.Add(mostRowsColumn.ColumnName)
				ElseIf mostRowsColumn Is Nothing OrElse mostValuesColumn.ValueCount > mostRowsColumn.RowCount Then
					If mostRowsColumn IsNot Nothing AndAlso mostRowsColumn.IsNamedList Then
						rootColumns.Add(mostRowsColumn.ColumnName)
						mostRowsColumn.IsKeptColumn = True
					End If
					rootColumns.Add(mostValuesColumn.ColumnName)
					For Each cs As ColumnData In parserMetadata.Metadata.Values
						If cs.ValueCount = mostValuesColumn.ValueCount Then
							rootColumns.Add(cs.ColumnName)
						End If
					Next
				Else
					rootColumns.Add(mostRowsColumn.ColumnName)
				End If
			End If
			If rootColumns.Count = 0 Then
				Dim count As Integer = parserMetadata.FirstCol - 1
				For Each cc As ColumnData In parserMetadata.Metadata.Values
					count += 1
					cc.OutputColumnIndex = count
					cc.OutputColumnName = cc.ColumnName
				Next
				parserMetadata.ColumnCount = parserMetadata.Metadata.Count
			End If
		End If
	End Sub

''' <summary>Reads a parsed JSON object into the metadata, or into the output array when the array is set.
''' </summary>
''' <param name="metadata">The Metadata of the dynamic Json list.</param>
''' <param name="arr">The 2D array to keep the output parsed values.</param>
''' <param name="startRow">The top row index of the data to be saved in the output array.</param>
''' <remarks></remarks>
	Private Shared Sub ReadData(json As Object, metadata As ParserMetadata, ByRef arr(,) As Object, startRow As Integer, nextLinks As IList(Of String))
		Dim context As New ParserContext With {
			.Metadata = metadata
		}
		If arr Is Nothing Then
			context.NextLinks = nextLinks
		Else
			context.Arr = arr
		End If
		' A sentinel object level for array level 0, so objects outside any list never count as
		' rows.
		context.ArrayObjectLevel(0) = -2
		context.OutputRowIndex = startRow
		Dim name As String = Nothing
		Dim jsonDict As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
		Dim jsonList As IList(Of Object) = TryCast(json, IList(Of Object))
		' AndAlso binds tighter than OrElse: a top-level list always qualifies, a named-list
		' dictionary only when AsIs is off. Either is wrapped under the synthetic column "F1" one
		' object level down.
		If jsonList IsNot Nothing OrElse Not metadata.AsIs AndAlso IsDictionaryList(jsonDict) Then
			name = "F1"
			context.ObjectLevel += 1
			metadata.IsTopLevelArray = True
		End If

		ParseJsonObject(json, name, context)
	End Sub

	''' <summary>
	''' Handles one node of the tree for both passes. It finds or creates the ColumnData for the
	''' node's path, then recurses into objects and lists. For scalars it counts the value and, in
	''' the output pass, writes it. Nodes without a name, such as list items, keep the current
	''' column, so all items of a list share their list's path.
	''' </summary>
	Private Shared Sub ParseJsonObject(value As Object, name As String, context As ParserContext)
		Dim obj As IDictionary(Of String, Object)
		Dim an As IList(Of Object)
		obj = TryCast(value, IDictionary(Of String, Object))
		Dim isNamedList As Boolean = Not context.Metadata.AsIs AndAlso IsDictionaryList(obj)
		If Not String.IsNullOrEmpty(name) Then
			Dim objectName As String = name
			' Names holds the property name at each object depth, so the key is the dotted chain
			' of enclosing names plus this one, e.g. "d.results.id".
			Dim namePrefix As String = String.Join(".", context.Names, 0, context.ObjectLevel)
			Dim columnName As String = If(String.IsNullOrEmpty(namePrefix), objectName, namePrefix & "." & objectName)
			Dim prevColumn As ColumnData = context.Column
			If Not context.Metadata.Metadata.TryGetValue(columnName, context.Column) Then
				context.Column = New ColumnData With {
					.ColumnName = columnName,
					.PropertyName = objectName,
					.ObjectLevel = context.ObjectLevel,
					.ArrayLevel = context.ArrayLevel,
					.PrevColumn = prevColumn,
					.IsNamedList = isNamedList
				}
				context.Metadata.Metadata.Add(columnName, context.Column)
				' New columns appear only while a pass walks paths it has not seen, which happens
				' in the metadata pass before any array exists; there the index is not used for
				' writing.
				context.OutputColumnIndex = 0
			Else
				context.OutputColumnIndex = context.Column.OutputColumnIndex
			End If
			context.Names(context.ObjectLevel) = objectName

			' Next links are collected only in the metadata pass, where NextLinks is set.
			If context.NextLinks IsNot Nothing AndAlso context.NextLink.TestLink(name, value) Then
				context.NextLinks.Add(context.NextLink.NextLink)
			End If
		End If

		If obj IsNot Nothing Then
			If isNamedList Then
				AddDictionaryList(obj, context)
			Else
				AddDictionary(obj, context)
			End If
		Else
			an = TryCast(value, IList(Of Object))
			If an IsNot Nothing Then
				AddList(an, context)
			Else
				' Nulls count as values, but LastValue keeps the last non-null one, which later
				' filters, names and next-page lookups read.
				context.Column.ValueCount += 1
				If value IsNot Nothing Then
					context.Column.LastValue = value
				End If
				If context.Arr Is Nothing OrElse context.OutputColumnIndex < 0 Then
					Return
				End If
				' An incrementing column moves to a fresh row before writing, and that row also
				' receives the row number and, for values under a named list, the current key of
				' that list.
				If context.Column.IsIncrement Then
					context.OutputRowIndex += 1
					If context.Metadata.AddRowNum Then
						context.Arr(0, context.OutputRowIndex) = context.OutputRowIndex + context.Metadata.NumOffset
					End If
					Dim namedListColumn As ColumnData = context.Column.PrevColumn
					If namedListColumn IsNot Nothing AndAlso
						namedListColumn.IsNamedList AndAlso
						namedListColumn.OutputColumnIndex >= 0 Then
						context.Arr(namedListColumn.OutputColumnIndex, context.OutputRowIndex) = GetJsonFinanceTypedValue(CStr(namedListColumn.LastValue))
					End If
				End If
				' The raw token is converted to a number, date, Boolean or unquoted string before
				' being stored.
				context.Arr(context.OutputColumnIndex, context.OutputRowIndex) = GetJsonFinanceTypedValue(CStr(value))
			End If
		End If
	End Sub

	''' <summary>
	''' True when the dictionary has at least two entries and every value has the same shape: a
	''' dictionary, or a non-empty list whose first item is one, with the same key count and the
	''' same first and last keys. {"a":{"x":1,"y":2},"b":{"x":3,"y":4}} qualifies and is then read
	''' like a list keyed by property name. Returning Nothing from a Boolean function yields False.
	''' </summary>
	Private Shared Function IsDictionaryList(obj As IDictionary(Of String, Object)) As Boolean
		If obj Is Nothing OrElse obj.Count <= 1 Then
			Return Nothing
		End If
		Dim firstKey As String = Nothing
		Dim lastKey As String = Nothing
		Dim keyCount As Integer = 0
		For Each de As KeyValuePair(Of String, Object) In obj
			If keyCount = 0 Then
				' The signature comes from the first value, which is then also checked against
				' itself.
				If Not GetValueSignature(de.Value, firstKey, lastKey, keyCount) Then
					Return False
				End If
			End If
			If Not CheckValueSignature(de.Value, firstKey, lastKey, keyCount) Then
				Return False
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Lists are judged by their first item; values that are neither a dictionary nor a non-empty
	''' list give no signature (False).
	''' </summary>
	Private Shared Function GetValueSignature(value As Object, ByRef firstKey As String, ByRef lastKey As String, ByRef keyCount As Integer) As Boolean
		Dim dict As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
		If dict IsNot Nothing Then
			keyCount = dict.Count
			For Each key As String In dict.Keys
				If firstKey Is Nothing Then
					firstKey = key
				End If
				lastKey = key
			Next
			Return True
		End If
		Dim lst As IList(Of Object) = TryCast(value, IList(Of Object))
		If lst IsNot Nothing AndAlso lst.Count > 0 Then
			Return GetValueSignature(lst(0), firstKey, lastKey, keyCount)
		End If
		Return Nothing
	End Function

	Private Shared Function CheckValueSignature(value As Object, firstKey As String, lastKey As String, keyCount As Integer) As Boolean
		Dim dict As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))
		If dict IsNot Nothing Then
			If dict.Count <> keyCount Then
				Return False
			ElseIf Not dict.ContainsKey(firstKey) OrElse Not dict.ContainsKey(lastKey) Then
				Return False
			End If
			Return True
		End If
		Dim lst As IList(Of Object) = TryCast(value, IList(Of Object))
		If lst IsNot Nothing AndAlso lst.Count > 0 Then
			Return CheckValueSignature(lst(0), firstKey, lastKey, keyCount)
		End If
		Return False
	End Function

	Private Shared Sub AddDictionary(obj As IDictionary(Of String, Object), context As ParserContext)
		' An object directly inside the innermost open list is one element of it: the element
		' index grows, and the list's column records it as its row count.
		If context.ArrayObjectLevel(context.ArrayLevel) = context.ObjectLevel Then
			context.ArrayIndex(context.ArrayLevel) += 1
			context.ArrayParentData(context.ArrayLevel).RowCount = context.ArrayIndex(context.ArrayLevel)
		End If
		context.ObjectLevel += 1
		For Each de As KeyValuePair(Of String, Object) In obj
			ParseJsonObject(de.Value, de.Key, context)
		Next
		context.ObjectLevel -= 1
		' Next-link detection state is reset when an object closes, so a match cannot span sibling
		' objects.
		If context.NextLinks IsNot Nothing Then
			context.NextLink.Reset()
		End If
	End Sub

	''' <summary>
	''' Each entry re-enters the named list's own column path, so entries behave like list elements
	''' of that column, while LastValue carries the entry's key for the row write in
	''' ParseJsonObject.
	''' </summary>
	Private Shared Sub AddDictionaryList(obj As IDictionary(Of String, Object), context As ParserContext)
		IncreaseArrayLevel(context)
		Dim column As ColumnData = context.Column
		For Each de As KeyValuePair(Of String, Object) In obj
			column.LastValue = de.Key
			ParseJsonObject(de.Value, column.PropertyName, context)
		Next
		context.ArrayLevel -= 1
	End Sub

	Private Shared Sub AddList(list As ICollection(Of Object), context As ParserContext)
		IncreaseArrayLevel(context)
		' Items are parsed without a name, so they stay in the list's column.
		For Each v As Object In list
			ParseJsonObject(v, Nothing, context)
		Next
		context.ArrayLevel -= 1
	End Sub

	''' <summary>
	''' Opens a list level, recording the object depth at which its elements sit and the column that
	''' owns it. In the output pass an incrementing list restarts writing at its assigned StartRow.
	''' </summary>
	Private Shared Sub IncreaseArrayLevel(context As ParserContext)
		context.ArrayLevel += 1
		context.ArrayIndex(context.ArrayLevel) = 0
		context.ArrayObjectLevel(context.ArrayLevel) = context.ObjectLevel
		context.ArrayParentData(context.ArrayLevel) = context.Column
		context.Column.IsArray = True
		If context.Arr IsNot Nothing AndAlso context.Column.IsIncrement Then
			context.OutputRowIndex = context.Column.StartRow
		End If
	End Sub

	''' <summary>
	''' Priority: the "__next" column's value, then the first link found while reading, then a text
	''' scan by ParserJsonSpecial, and last ParserUtils.GetNextPageUrl applied to the current URL.
	''' </summary>
	Private Shared Function GetNextUrl(nextLinks As List(Of String), nextUrlColumn As String, metadata As Dictionary(Of String, ColumnData), text As String, url As String) As String
		If Not String.IsNullOrEmpty(nextUrlColumn) Then
			Return ParserJsonSpecial.GetStringValue(metadata(nextUrlColumn).LastValue)
		ElseIf nextLinks.Count > 0 Then
			Return nextLinks(0)
		Else
			Dim nextUrl As String = ParserJsonSpecial.GetNextUrl(text, url)
			If nextUrl IsNot Nothing Then
				Return nextUrl
			End If
			Return ParserUtils.GetNextPageUrl(url)
		End If
	End Function

	''' <summary>
	''' Used by the flat key/value path. Empty text leaves nextUrl unchanged; otherwise a
	''' special-format match, then a link found in the parsed tree, then GetNextPageUrl on the
	''' current URL are tried in turn.
	''' </summary>
	Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
		If String.IsNullOrEmpty(text) Then
			Return
		End If
		Dim n As String = ParserJsonSpecial.GetNextUrl(text, nextUrl)
		If n IsNot Nothing Then
			nextUrl = n
		ElseIf FindJsonNextLink(text, nextUrl) Then
		Else
			nextUrl = ParserUtils.GetNextPageUrl(nextUrl)
		End If
	End Sub

	Friend Shared Function FindJsonNextLink(text As String, ByRef nextUrl As String) As Boolean
		Dim json As Object = JsonHelper.ParseJsonRaw(text)
		Return FindJsonNextLink(json, nextUrl)
	End Function

	Friend Shared Function FindJsonNextLink(json As Object, ByRef nextUrl As String) As Boolean
		Dim parser As New ParserJsonNextLink
		If parser.ParseJsonNextLink(json, Nothing) Then
			nextUrl = parser.NextLink
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Same as GetJsonTypedValue, except that a lone "-" becomes Nothing.
	''' </summary>
	Friend Shared Function GetJsonFinanceTypedValue(s As String) As Object
		Dim v As Object = GetJsonTypedValue(s)
		If "-".Equals(v) Then
			Return Nothing
		End If
		Return v
	End Function

	''' <summary>
	''' Converts a raw JSON token to a typed value. Quoted strings lose their quotes but are still
	''' typed afterwards, so "\"12\"" becomes the integer 12. Bare null, Infinity and NaN tokens
	''' become Nothing.
	''' </summary>
	Friend Shared Function GetJsonTypedValue(s As String) As Object
		If String.IsNullOrEmpty(s) Then
			Return s
		End If
		If s.Length > 1 Then
			If s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
				If s.Length = 2 Then
					Return String.Empty
				End If
				s = s.Substring(1, s.Length - 2)

				If s.EndsWith(")\/", StringComparison.Ordinal) AndAlso s.StartsWith("\/Date(", StringComparison.OrdinalIgnoreCase) Then
					' The body lies between the 7-character opening "\/Date(" and the 3-character
					' closing ")\/". A sign after the first character starts an offset, which is
					' cut off: "\/Date(1000+0100)\/" gives EpochZero plus 1000 ms.
					Dim body As String = s.Substring(7, s.Length - 10)
					Dim offsetIdx As Integer = If(body.Length > 1, body.IndexOfAny({"+"c, "-"c}, 1), -1)
					If offsetIdx > 0 Then body = body.Substring(0, offsetIdx)
					Dim ticks As Long
					If Long.TryParse(body, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, ticks) Then Return EpochZero.AddMilliseconds(ticks)
				End If
				s = JsonHelper.UnquoteValue(s)

			ElseIf String.Equals(s, "null", StringComparison.Ordinal) OrElse String.Equals(s, "Infinity", StringComparison.Ordinal) OrElse String.Equals(s, "Infinity%", StringComparison.Ordinal) OrElse String.Equals(s, "+inf%", StringComparison.Ordinal) OrElse String.Equals(s, "NaN", StringComparison.Ordinal) Then
				'' "Infinity" is not JSON valid but sometimes sent by Yahoo for no value
				Return Nothing
			End If
		End If

		Dim d As Double
		Dim i As Integer
		' Percentages become fractions: "12.5%" gives 0.125; unparsable ones are returned as text.
		If s.EndsWith("%", StringComparison.Ordinal) Then
			If Double.TryParse(s.Substring(0, s.Length - 1), System.Globalization.NumberStyles.[Number], System.Globalization.CultureInfo.InvariantCulture, d) Then
				Return d / 100
			Else
				Return s
			End If
		End If
		Dim p As Integer = s.IndexOf("."c)
		' A point at position 0 is not taken as a decimal, so ".5" goes to the branch for text
		' without a point.
		If p > 0 Then ''decimal separator or milliseconds
'' Special handling for yahoo numbers when usuing CSV format
			Dim dt As Date
			' Short numbers (under 16 characters, or 17 with a leading minus) become Double. Nine
			' or more digits after the point are rounded to 4 places: "0.123456789" has p = 1 and
			' length 11, 1 + 9 < 11, so it gives 0.1235.
			If s.Length < 16 OrElse (s(0) = "-"c AndAlso s.Length < 17) Then
				If Double.TryParse(s,
						Globalization.NumberStyles.AllowLeadingWhite Or
						Globalization.NumberStyles.AllowTrailingWhite Or
						Globalization.NumberStyles.AllowLeadingSign Or
						Globalization.NumberStyles.AllowDecimalPoint Or
						Globalization.NumberStyles.AllowThousands Or
						Globalization.NumberStyles.AllowExponent,
						Globalization.CultureInfo.InvariantCulture, d
					) Then
					If p + 9 < s.Length Then
						d = Math.Round(d, 4)
					End If
					Return d
				End If
			Else
				' Longer numbers try Decimal first to keep their digits, then Double.
				Dim dec As Decimal
				If Decimal.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dec) Then
					Return dec
				ElseIf Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
					Return d
				End If
			End If
			' Text with a 'T' at index 10, such as ISO timestamps with fractional seconds, is
			' tried as a round-trip date.
			If s.Length > 10 AndAlso s(10) = "T"c AndAlso
				Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dt) Then
				Return dt
			Else
				Return s
			End If
''No decimals detected, so this must be datetime or a text
		Else
			' Only lower-case "true" and "false" become Booleans.
			If "true".Equals(s) Then
				Return True
			ElseIf "false".Equals(s) Then
				Return False
			ElseIf Integer.TryParse(s,
				Globalization.NumberStyles.AllowLeadingWhite Or
				Globalization.NumberStyles.AllowTrailingWhite Or
				Globalization.NumberStyles.AllowLeadingSign Or
				Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, i) Then
				Return i
			Else
				p = s.IndexOf("-"c)
				If p > 0 AndAlso s.LastIndexOf("-"c) > p Then
					Dim dt As Date
					If Date.TryParseExact(s, DateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
						Return dt
					ElseIf s.Length > 10 AndAlso s(10) = "T"c AndAlso
						Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dt) Then
						Return dt
					Else
						Return s
					End If
				Else
					Return s
				End If
			End If
		End If
	End Function

End Class

End Namespace
