' Turns an XML document into a two-dimensional object array, one page at a time. The first index
' is the column and the second is the row, and row 0 holds the column names. ParseText first runs
' ReadData without an array to build a column map keyed by element path and to count rows and
' values. CalculateOutput then marks skipped, kept, collapsed and ignored nodes, picks the element
' that repeats once per record, and numbers the columns below it. A second ReadData pass writes
' the cells through ReadValue. The map lives in parserState between calls, so later pages keep the
' first page's layout and append rows after StartRow.
Imports Galtario.Data.Converters.Parsers.XML
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Data.Converters.Parsers
    Friend Class ParserXml
        Implements IParser
        ''' <summary>
        ''' Scans every element for an href and a rel attribute, matching the attribute names
        ''' case-insensitively. The first element whose rel is "next" supplies nextUrl. If no
        ''' element qualifies, the incoming nextUrl is handed to ParserUtils.GetNextPageUrl instead.
        ''' </summary>
        Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
            Dim input As StringReader = Nothing
            Dim reader As XmlReader = Nothing
            Try
                input = New StringReader(text)
                ' With no resolver, external resources referenced by the document are not fetched
                ' while it is read.
                reader = New XmlTextReader(input) With {.XmlResolver = Nothing}
                While reader.Read()
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Dim link As String = Nothing
                            Dim rel As String = Nothing

                            For i As Integer = 0 To reader.AttributeCount - 1
                                reader.MoveToAttribute(i)
                                ' Upper-casing the name makes "HREF", "href" and "Href" all match
                                ' the same case.
                                Select Case reader.Name.ToUpperInvariant()
                                    Case "HREF"
                                        link = reader.Value
                                    Case "REL"
                                        rel = reader.Value
                                End Select
                            Next
                            If Not String.IsNullOrEmpty(rel) AndAlso
                               Not String.IsNullOrEmpty(link) Then
                                ' <link rel="next" type="application/atom+xml" href="http://odata.netflix.com/v3/Catalog/Titles?$skiptoken=10000"/>
                                If [String].Equals(rel, "next", StringComparison.OrdinalIgnoreCase) Then
                                    nextUrl = link
                                    ' Returning here still runs the Finally block, but it skips
                                    ' the ParserUtils.GetNextPageUrl call below, so a link found
                                    ' in the document is used exactly as written.
                                    Return
                                End If
                            End If
                    End Select
                End While
            Finally

                ' Closing the XML reader is enough when it exists; the string reader is closed
                ' directly only if creating the XML reader failed.
                If (reader IsNot Nothing) Then

                    reader.Close()
                ElseIf input IsNot Nothing Then

                    input.Close()
                End If
            End Try
            nextUrl = ParserUtils.GetNextPageUrl(nextUrl)
        End Sub

        ''' <summary>
        ''' Shared by ParseText and GetRoots across calls. It holds the column map, the row and
        ''' column counts, StartRow and the row-number settings, so successive pages of one feed
        ''' must go through the same instance.
        ''' </summary>
        Private ReadOnly parserState As New ParserMetadata()
        ''' <summary>
        ''' Empty text clears nextUrl and leaves arr untouched. Otherwise arr is created on the
        ''' first page, or grown on later pages, and nextUrl is set for the following request. If
        ''' the first page yields no rows or no columns, the method returns with arr and nextUrl
        ''' unchanged.
        ''' </summary>
        Friend Sub ParseText(ByVal text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
            If String.IsNullOrEmpty(text) Then
                nextUrl = Nothing
            ElseIf Me.RowValues Then
                ParserRowValues.ParseXmlValues(text, arr, Me.RootPath)
                GetNextUrl(text, nextUrl)
            Else
                ' Row 0 of the array always carries column names in this mode.
                Me.FirstRowHasNames = True
                ' AttributedColumns entries look like "element.attribute" and are separated by ';'
                ' or ','. For example, "field.name" names each field element by its name
                ' attribute. Entries without exactly one dot are dropped, and a repeated element
                ' name keeps the last attribute given.
                Dim attributeColumns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If Not String.IsNullOrEmpty(Me.AttributedColumns) Then

                    Dim columns() As String = Me.AttributedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each item In columns
                        Dim parts() As String = item.Split("."c)
                        If parts.Length = 2 Then
                            attributeColumns(parts(0)) = parts(1)
                        End If
                    Next
                End If
                Dim nextLinks As New List(Of String)()
                ' Empty metadata or an unset array means the first page: the column layout and
                ' header row are built once. Later pages reuse that layout and only add rows.
                If parserState.Metadata.Count = 0 OrElse arr Is Nothing Then
                    ' Counting pass: with no array, ReadData only builds the map and updates the
                    ' RowCount, ValueCount and LastValue of each column.
                    ReadData(text, parserState, Nothing, 0, nextLinks, attributeColumns)
                    CalculateOutput(parserState, Me.RootPath, Me.CollapsedNodes, Me.SkippedNodes, Me.KeptNodes, Me.IgnoredTags)
                    CalculateRowCount(parserState)
                    ' Nothing to lay out, so the caller gets no array.
                    If parserState.RowCount = 0 OrElse
                   parserState.ColumnCount = 0 Then

                        Return
                    End If
                    ' Columns run from 0 to ColumnCount - 1, with one extra slot in front when row
                    ' numbers are on. Rows run from 0 to RowCount, so row 0 is the header and rows
                    ' 1 to RowCount hold data.
                    ReDim arr(parserState.ColumnCount - 1 + If(parserState.AddRowNum, 1, 0),
                          parserState.RowCount)
                    If (parserState.AddRowNum) Then
                        arr(0, 0) = "_RowNum"
                    End If
                    ' Only columns given a non-negative output index by CalculateOutputColumns
                    ' become headers.
                    For Each column In parserState.Metadata.Values
                        If column.OutputColumnIndex < 0 Then
                            Continue For
                        End If
                        arr(column.OutputColumnIndex, 0) = column.OutputColumnName
                    Next
                Else
                    ' Later pages keep the first page's output indexes and data types and only
                    ' recount rows. An element path first seen on a later page therefore gets no
                    ' header from this branch.
                    ReadData(text, parserState, Nothing, 0, nextLinks, attributeColumns)
                    CalculateRowCount(parserState)

                    ' ReDim Preserve may change only the last dimension, which is why rows are the
                    ' second index. Raising the upper bound by RowCount adds RowCount empty rows
                    ' after the existing ones.
                    ReDim Preserve arr(arr.GetLength(0) - 1,
                                       arr.GetLength(1) + parserState.RowCount - 1)
                End If

                ' Filling pass. Writing starts after StartRow, and ReadData trims any rows it did
                ' not use.
                ReadData(text, parserState, arr, parserState.StartRow, nextLinks, attributeColumns)
                ' The last filled row becomes the base for the next page, so its rows follow on
                ' without a gap.
                parserState.StartRow = arr.GetLength(1) - 1
                ' Uses the link list that the filling pass just collected.
                nextUrl = GetNextUrl(nextLinks, parserState.NextUrlColumn, parserState.Metadata, nextUrl)
            End If
        End Sub

        ''' <summary>
        ''' Marks columns whose path ends with any listed name, with ';' or ',' as separators.
        ''' Matching is a plain case-insensitive suffix test, so "link" also matches a path ending
        ''' in "sublink". A marked parent passes the mark to each child visited after it. The root
        ''' column and top-level elements have an empty ParentName and are never marked.
        ''' </summary>
        Private Shared Sub CalculateSkippedColumns(ByVal parserData As ParserMetadata, ByVal skippedColumns As String)
            If Not String.IsNullOrEmpty(skippedColumns) Then
                Dim columns() As String = skippedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each column In parserData.Metadata.Values
                    If String.IsNullOrEmpty(column.ParentName) Then
                        Continue For
                    End If
                    ' Parents enter the map before their children in ReadData, so a skipped parent
                    ' has already been marked when its child is reached.
                    Dim parentData = parserData.Metadata(column.ParentName)
                    If parentData.IsSkippedColumn Then
                        column.IsSkippedColumn = True
                        Continue For
                    End If
                    For Each item In columns
                        If column.ColumnName.EndsWith(item, StringComparison.OrdinalIgnoreCase) Then
                            column.IsSkippedColumn = True
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Kept columns become output columns even when IsOutputColumn would reject them, for
        ''' example an element that has only child elements and no text. Unlike skipping, the mark
        ''' is not inherited by children.
        ''' </summary>
        Private Shared Sub CalculateKeptColumns(ByVal parserData As ParserMetadata, ByVal keptColumns As String)
            If Not String.IsNullOrEmpty(keptColumns) Then
                Dim columns() As String = keptColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each column In parserData.Metadata.Values
                    For Each item In columns
                        If column.ColumnName.EndsWith(item, StringComparison.OrdinalIgnoreCase) Then
                            column.IsKeptColumn = True
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' A column whose path ends with a listed name becomes a value parent. Each child element's
        ''' text is then written into the parent's cell instead of a column of its own. Only direct
        ''' children are redirected, and skipped columns are left alone.
        ''' </summary>
        Private Shared Sub CalculateCollapsedColumns(ByVal parserData As ParserMetadata, ByVal collapsedColumns As String)
            If Not String.IsNullOrEmpty(collapsedColumns) Then
                Dim columns() As String = collapsedColumns.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each column In parserData.Metadata.Values
                    If String.IsNullOrEmpty(column.ParentName) Then
                        Continue For
                    End If
                    If column.IsSkippedColumn Then
                        Continue For
                    End If
                    Dim parentData = parserData.Metadata(column.ParentName)
                    ' The parent is marked earlier in the same loop because it entered the map
                    ' first.
                    If parentData.IsValueParentColumn Then
                        column.ValueParentName = column.ParentName
                        Continue For
                    End If
                    For Each item In columns
                        If column.ColumnName.EndsWith(item, StringComparison.OrdinalIgnoreCase) Then
                            column.IsValueParentColumn = True
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Matches the element's own name, not a path suffix. The parent of a matching tag absorbs
        ''' its text, and if the parent already sends its values up, the tag follows it. Example:
        ''' with IgnoredTags "b", the text in &lt;p&gt;Hello &lt;b&gt;world&lt;/b&gt;&lt;/p&gt; ends
        ''' up as "Hello world" in the p column, as long as p is not the first output column.
        ''' </summary>
        Private Shared Sub CalculateIgnoredTags(ByVal parserData As ParserMetadata, ByVal ignoredTagNames As String)
            If Not String.IsNullOrEmpty(ignoredTagNames) Then
                Dim columns() As String = ignoredTagNames.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each column In parserData.Metadata.Values
                    If String.IsNullOrEmpty(column.ParentName) Then
                        Continue For
                    End If
                    If column.IsSkippedColumn Then
                        Continue For
                    End If
                    For Each item In columns
                        If [String].Equals(column.PropertyName, item, StringComparison.OrdinalIgnoreCase) Then
                            Dim parentData = parserData.Metadata(column.ParentName)
                            If String.IsNullOrEmpty(parentData.ValueParentName) Then
                                parentData.IsValueParentColumn = True
                                column.ValueParentName = column.ParentName
                            Else
                                column.ValueParentName = parentData.ValueParentName
                            End If
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Picks the element that repeats once per output row. An explicit RootPath is tried first
        ''' by exact match and then by case-insensitive suffix. A path that matches nothing leaves
        ''' rootColumn empty, which yields no output columns, and the feed and heuristic fallbacks
        ''' are not tried.
        ''' </summary>
        Private Shared Sub CalculateRoot(ByVal parserData As ParserMetadata,
                                         ByVal rootNodePath As String,
                                         ByRef rootColumn As ColumnData)
            If Not String.IsNullOrEmpty(rootNodePath) Then
                ' Stored paths start with a dot, for example ".feed.entry", so "feed.entry" and
                ' ".feed.entry" are equivalent.
                If Not rootNodePath.StartsWith(".", StringComparison.Ordinal) Then
                    rootNodePath = "." & rootNodePath
                End If
                For Each column In parserData.Metadata.Values
                    ' A lone "." takes the first column in the map, which is the document root
                    ' that ReadData adds before any element.
                    If rootNodePath = "." Then
                        rootColumn = column
                        Exit For
                    Else
                        If column.ColumnName = rootNodePath Then
                            rootColumn = column
                            Exit For
                        End If
                    End If
                Next
                If rootColumn Is Nothing Then
                    ' Exact Match Not found,
                    ' Try suffix
                    For Each column In parserData.Metadata.Values
                        If column.ColumnName.EndsWith(rootNodePath, StringComparison.OrdinalIgnoreCase) Then
                            rootColumn = column
                            Exit For
                        End If
                    Next
                End If
                If rootColumn Is Nothing Then
                    Return
                End If
            End If


            ' Without a RootPath, an Atom-style .feed.entry that repeats and carries no text of
            ' its own is the preferred record element.
            For Each columnName In {".feed.entry"}
                If parserData.Metadata.ContainsKey(columnName) Then
                    If rootColumn Is Nothing Then
                        Dim column = parserData.Metadata(columnName)
                        If column.RowCount > 0 AndAlso
                           column.ValueCount = 0 AndAlso
                           column.ParentName IsNot Nothing Then

                            rootColumn = column
                            Exit For
                        End If
                    End If
                End If
            Next
            ' Heuristic: a value-bearing column whose parent repeats exactly as often as the
            ' column has values marks that parent as the record element, and each larger value
            ' count can replace the candidate. Example:
            ' <items><item><name>a</name></item><item><name>b</name></item></items> gives name two
            ' values and item a RowCount of 2, so .items.item is chosen.
            If rootColumn Is Nothing Then
                Dim rowCount As Integer = 0
                Dim jsonRootColumn As ColumnData
                For Each column In parserData.Metadata.Values
                    If column.ValueCount > rowCount Then
                        jsonRootColumn = parserData.Metadata(column.ParentName)
                        If jsonRootColumn.RowCount = column.ValueCount Then
                            rootColumn = jsonRootColumn
                            rowCount = rootColumn.RowCount
                            If rowCount > 1 AndAlso
                               rootColumn.ArrayLevel >= 2 Then

                                ' Stops at the first candidate that repeats and sits at least two
                                ' levels deep, instead of letting a later column with more values
                                ' replace it.
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Numbers every column below the root that is kept or passes IsOutputColumn, starting at
        ''' FirstCol, in map order. ColumnCount is reset first, so it ends up equal to the number of
        ''' columns chosen.
        ''' </summary>
        Private Shared Sub CalculateOutputColumns(ByVal parserData As ParserMetadata,
                                                  ByVal rootColumn As ColumnData)

            If rootColumn Is Nothing Then
                Return
            End If
            ' The trailing dot keeps a sibling such as ".items.itemX" from counting as a
            ' descendant of ".items.item".
            Dim outputPrefix As String = rootColumn.ColumnName + "."
            Dim outputNamePrefix As String = rootColumn.OutputColumnName + "_"
            parserData.ColumnCount = 0
            For Each column In parserData.Metadata.Values
                If Not column.ColumnName.StartsWith(outputPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                If column IsNot rootColumn AndAlso
               Not column.IsKeptColumn AndAlso
               Not IsOutputColumn(column) Then

                    Continue For
                End If
                parserData.ColumnCount += 1
                column.OutputColumnIndex = parserData.FirstCol + parserData.ColumnCount - 1
                ' Output names join each ancestor's name with underscores, so removing the root's
                ' name plus one underscore leaves the path below the root. Under .items.item, name
                ' becomes "name" and a/b becomes "a_b".
                column.OutputColumnName = column.OutputColumnName.Substring(outputNamePrefix.Length)
                ' Flattens OData-style content, for example "content_properties_Title" becomes
                ' "content_Title".
                column.OutputColumnName = column.OutputColumnName.Replace("_properties_", "_")
            Next
        End Sub

        ''' <summary>
        ''' The order matters. Skips are settled first so that collapsing and ignoring can pass over
        ''' skipped columns, and value-parent marks are settled before the root and the output
        ''' columns, which depend on them.
        ''' </summary>
        Private Shared Sub CalculateOutput(ByVal parserData As ParserMetadata,
                                           ByVal rootNodePath As String,
                                           ByVal collapsedColumns As String,
                                           ByVal skippedColumns As String,
                                           ByVal keptColumns As String,
                                           ByVal ignoredTagNames As String)

            CalculateSkippedColumns(parserData, skippedColumns)
            CalculateKeptColumns(parserData, keptColumns)
            CalculateCollapsedColumns(parserData, collapsedColumns)
            CalculateIgnoredTags(parserData, ignoredTagNames)
            Dim rootColumn As ColumnData = Nothing
            CalculateRoot(parserData, rootNodePath, rootColumn)
            CalculateOutputColumns(parserData, rootColumn)
        End Sub

        ''' <summary>
        ''' RowCount becomes the larger of two figures. The first is the highest ValueCount among
        ''' output columns. The second is the sum of the RowCount of each child of the record
        ''' element, taken as the parent of the first output column met.
        ''' </summary>
        Private Shared Sub CalculateRowCount(ByVal parserData As ParserMetadata)
            Dim sizeRef As ColumnData = Nothing
            Dim rowCount As Integer = 0
            parserData.RowCount = 0
            For Each column In parserData.Metadata.Values
                ' This test runs before the output-index check and before sizeRef is set, so only
                ' columns after the first output column in map order add to the sum.
                If sizeRef IsNot Nothing AndAlso
                    sizeRef.ColumnName = column.ParentName AndAlso
                    column.RowCount > 0 Then

                    parserData.RowCount += column.RowCount
                End If
                If column.OutputColumnIndex < 0 Then
                    Continue For
                End If
                If sizeRef Is Nothing Then
                    sizeRef = parserData.Metadata(column.ParentName)
                End If
                If rowCount < column.ValueCount Then
                    rowCount = column.ValueCount
                End If
            Next

            ' Example: two items, each with one name, give name a ValueCount of 2 and no child
            ' repetition, so RowCount is 2.
            If parserData.RowCount < rowCount Then
                parserData.RowCount = rowCount
            End If
        End Sub

        ''' <summary>
        ''' Decides which columns under the root get their own output column. The rules are tried in
        ''' order and the first that applies wins. A column with no values and no value-parent mark
        ''' is rejected.
        ''' </summary>
        Private Shared Function IsOutputColumn(ByVal column As ColumnData) As Boolean
            If (column.IsSkippedColumn) Then
                Return False
            End If
            If Not String.IsNullOrEmpty(column.ValueParentName) Then
                Return False
            End If
            ' Value parents hold text gathered from their children, so they count even if they
            ' have no text of their own.
            If column.IsValueParentColumn Then
                Return True
            End If

            'https://developers.google.com/gdata/docs/json
            For Each columnName In {".feed.entry.category.term",
                                    ".feed.title.type",
                                    ".feed.subtitle.type"}
                If [String].Equals(column.ColumnName, columnName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            'https://msdn.microsoft.com/en-us/library/hh169233(v=nav.90).aspx
            For Each propertyName In {"rel", "m:type", "m:null"}
                If [String].Equals(column.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            For Each suffix In {".link.title",
                                ".link.type",
                                ".title.type",
                                ".content.type",
                                ".rights.type"}
                If column.ColumnName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            ' Namespace declarations are read as attributes, so ".feed.xmlns" and
            ' ".feed.xmlns:..." paths would otherwise become columns.
            For Each prefix In {".feed.xmlns"}
                If column.ColumnName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            ' LastValue holds the most recent non-null value seen in the counting pass.
            If column.LastValue IsNot Nothing Then
                For Each prefix In {"http://schemas."}
                    If CStr(column.LastValue).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If
                Next
            End If

            If column.ColumnName.EndsWith(".link.href", StringComparison.OrdinalIgnoreCase) AndAlso
               Not ParserUtils.IsUrl(column.LastValue.ToString()) Then

                Return False
            End If
            ' Any remaining column with at least one value is included; elements that only have
            ' child elements are not.
            If column.ValueCount > 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Priority: the LastValue of the NextUrlColumn if one is set, then the first rel="next"
        ''' link collected by ReadData, and then ParserUtils.GetNextPageUrl applied to the current
        ''' url. A NextUrlColumn missing from the map makes the dictionary lookup throw.
        ''' </summary>
        Private Shared Function GetNextUrl(ByVal nextLinks As List(Of String),
                                    ByVal nextUrlColumn As String,
                                    ByVal metadata As Dictionary(Of String, ColumnData),
                                    ByVal url As String) As String

            If Not String.IsNullOrEmpty(nextUrlColumn) Then
                Return CStr(metadata(nextUrlColumn).LastValue)
            ElseIf nextLinks.Count > 0 Then
                Return nextLinks(0)
            Else
                url = ParserUtils.GetNextPageUrl(url)
                Return url
            End If
        End Function


        ''' <summary>
        ''' Walks the XML once. Each element path becomes a column, and each attribute becomes a
        ''' child column of its element. With arr set to Nothing it only counts values and rows.
        ''' With an array it also places values through ReadValue, starting after row startRow.
        ''' </summary>
        Private Shared Sub ReadData(ByVal text As String,
                                    ByVal parserInfo As ParserMetadata,
                                    ByRef arr(,) As Object,
                                    ByVal startRow As Integer,
                                    ByVal nextLinks As IList(Of String),
                                    ByVal attrColumns As IDictionary(Of String, String))

            Dim metadata As Dictionary(Of String, ColumnData) = parserInfo.Metadata

            Dim column, parentData As ColumnData

            ' The root column has an empty name and is the key "" in the map. Each element path is
            ' its parent's path plus "." and the element name.
            If (metadata.Count = 0) Then
                column = New ColumnData()
                With column
                    .ColumnName = String.Empty
                    .PropertyName = String.Empty
                End With
                metadata.Add(column.ColumnName, column)
            Else
                ' Counts are per page, so they are zeroed. Output indexes, data types and child
                ' names carry over from earlier calls.
                For Each c In metadata.Values
                    column = c
                    With column
                        .RowCount = 0 ' row count
                        .ValueCount = 0 ' Val count
                    End With
                Next
                column = metadata(String.Empty)
            End If

            Dim outputRowIndex As Integer = startRow
            ' Starting at column 1 means a value landing in the first output column (index 0 or 1)
            ' opens row startRow + 1 rather than writing into row startRow.
            Dim outputColIndex As Integer = 1
            Dim previousColumn As ColumnData = Nothing

            nextLinks.Clear()
            Dim input As StringReader = Nothing
            Dim reader As XmlReader = Nothing

            Try
                input = New StringReader(text)
                reader = New XmlTextReader(input) With {.XmlResolver = Nothing}
                Dim attribValue As String = Nothing
                While reader.Read()
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            parentData = column
                            Dim propName As String = reader.Name
                            Dim localPropName As String = reader.LocalName
                            Dim prefix As String = reader.Prefix
                            ' reader.Name keeps any namespace prefix, so "m:properties" and
                            ' "properties" are separate paths.
                            Dim columnName As String = parentData.ColumnName & "." & propName
                            Dim isEmptyElement As Boolean = reader.IsEmptyElement
                            Dim isAttribValue As Boolean = False
                            Dim attribColumn As String = Nothing
                            ' An attributed element is named by the value of the configured
                            ' attribute. For example, <field name="price">10</field> under .rec
                            ' gets the path ".rec.field.price" and the output name ending
                            ' "_price".
                            If attrColumns IsNot Nothing AndAlso
                               attrColumns.TryGetValue(propName, attribColumn) AndAlso
                               reader.AttributeCount > 0 Then

                                reader.MoveToAttribute(attribColumn)
                                attribValue = reader.Value
                                columnName += "." & attribValue
                                isAttribValue = True
                            End If
                            ' From here on, column is the current element, and text or CDATA nodes
                            ' are written to it until its end tag is reached.
                            If Not metadata.TryGetValue(columnName, column) Then
                                column = New ColumnData With {
                                    .ColumnName = columnName,
                                    .ParentName = parentData.ColumnName,
                                    .ObjectLevel = parentData.ObjectLevel + 1,
                                    .Prefix = prefix
                                }
                                If isAttribValue Then
                                    column.PropertyName = localPropName & "." & attribValue
                                    column.OutputColumnName = parentData.OutputColumnName & "_" & attribValue
                                Else
                                    column.PropertyName = localPropName
                                    column.OutputColumnName = parentData.OutputColumnName & "_" & localPropName
                                End If

                                metadata.Add(columnName, column)
                                ' The first child name seen under a parent is used as the record
                                ' marker. Each time it appears again, the parent's RowCount goes
                                ' up by one.
                                If parentData.FirstChildName Is Nothing Then
                                    parentData.FirstChildName = column.PropertyName
                                End If
                            End If

                            If [String].Equals(parentData.LastChildName, column.PropertyName, StringComparison.Ordinal) Then
                                'ParentProperty from Previous row, just copy
                            Else
                                parentData.LastChildName = column.PropertyName
                            End If
                            If [String].Equals(parentData.FirstChildName, column.PropertyName, StringComparison.Ordinal) Then
                                parentData.RowCount += 1
                                ' A parent whose first child repeats is treated as an array, and
                                ' CalculateRoot uses its nesting depth from ArrayLevel.
                                If parentData.RowCount > 1 Then
                                    parentData.ArrayLevel = parentData.ObjectLevel
                                End If
                            End If

                            Dim nextLink As String = Nothing
                            Dim rel As String = Nothing
                            ' Attributes are read before the element's text, so in the output they
                            ' are placed ahead of the text.
                            For i As Integer = 0 To reader.AttributeCount - 1
                                reader.MoveToAttribute(i)
                                Dim attribName = reader.Name

                                ' The attribute that names the element is already part of the path
                                ' and is not stored again as a value.
                                If isAttribValue AndAlso
                                   [String].Equals(attribName, attribColumn, StringComparison.OrdinalIgnoreCase) Then

                                    Continue For
                                End If

                                Dim attributeColumnName As String = column.ColumnName & "." & attribName
                                Dim attributeColumnData As ColumnData = Nothing
                                If Not metadata.TryGetValue(attributeColumnName, attributeColumnData) Then
                                    attributeColumnData = New ColumnData With {
                                        .ColumnName = attributeColumnName,
                                        .PropertyName = attribName,
                                        .ParentName = column.ColumnName,
                                        .ObjectLevel = column.ObjectLevel + 1,
                                        .IsAttribute = True,
                                        .OutputColumnName = column.OutputColumnName & "_" & attribName
                                    }
                                    metadata.Add(attributeColumnName, attributeColumnData)
                                End If

                                attribValue = reader.Value
                                ReadValue(parserInfo,
                                          attributeColumnData,
                                          previousColumn,
                                          attribValue,
                                          arr,
                                          outputRowIndex,
                                          outputColIndex)
                                ' Unlike the scanning GetNextUrl, every rel="next" link is
                                ' collected here, and scanning continues after the first one.
                                Select Case attribName.ToUpperInvariant()
                                    Case "HREF"
                                        nextLink = attribValue
                                    Case "REL"
                                        rel = attribValue
                                End Select
                            Next
                            'Diferent from Parse command
                            If Not String.IsNullOrEmpty(rel) AndAlso
                               Not String.IsNullOrEmpty(nextLink) Then
                                ' <link rel="next" type="application/atom+xml" href="http://odata.netflix.com/v3/Catalog/Titles?$skiptoken=10000"/>
                                If [String].Equals(rel, "next", StringComparison.OrdinalIgnoreCase) Then
                                    nextLinks.Add(nextLink)
                                End If
                            End If

                            ' A self-closing element produces no EndElement node, so the walk
                            ' returns to the parent at once. The flag is read before the reader
                            ' moves onto attributes.
                            If isEmptyElement Then
                                column = metadata(column.ParentName)
                            End If
                            Continue While

                        ' Returns to the parent path when an element ends.
                        Case XmlNodeType.EndElement
                            column = metadata(column.ParentName)
                        ' Whitespace, comments and other node types fall through and are ignored.
                        Case XmlNodeType.CDATA, XmlNodeType.Text
                            attribValue = reader.Value
                            ReadValue(parserInfo,
                                      column,
                                      previousColumn,
                                      attribValue,
                                      arr,
                                      outputRowIndex,
                                      outputColIndex)
                    End Select
                End While
            Finally
                If reader IsNot Nothing Then
                    reader.Close()
                    reader = Nothing
                ElseIf input IsNot Nothing Then
                    input.Close()
                    input = Nothing
                End If
            End Try

            ' Drops the pre-sized rows that received no data, leaving the last written row as the
            ' upper bound.
            If arr IsNot Nothing AndAlso
               outputRowIndex < arr.GetLength(1) Then

                ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
            End If
        End Sub

        ''' <summary>
        ''' Records the value on its column and, when an array is given, places it. The ByRef cursor
        ''' made of outputRowIndex, outputColIndex and previousColumnData tracks the last cell
        ''' written across calls. Moving to a column further right stays on the same row, and moving
        ''' back to the same or an earlier column starts a new row.
        ''' </summary>
        Private Shared Sub ReadValue(ByVal parserInfo As ParserMetadata,
                                     ByVal column As ColumnData,
                                     ByRef previousColumnData As ColumnData,
                                     ByVal value As String, ByRef arr(,) As Object,
                                     ByRef outputRowIndex As Integer,
                                     ByRef outputColIndex As Integer)
            ' The literal text "null" counts as a missing value: it is not counted, but it still
            ' moves the cursor.
            If value = "null" Then value = Nothing
            If value IsNot Nothing Then
                column.ValueCount += 1
                column.LastValue = value
            End If
            ' Counting pass only.
            If arr Is Nothing Then
                Return
            End If

            Dim parentData As ColumnData = column
            ' Collapsed or ignored children write into the column of the parent they send their
            ' values to.
            If Not String.IsNullOrEmpty(column.ValueParentName) Then
                parentData = parserInfo.Metadata(column.ValueParentName)
            End If

            If parentData.OutputColumnIndex < 0 Then
                Return
            End If

            ' A second value for the same column joins the same cell, for example text split by an
            ' ignored tag. At the first column it opens a new row instead, so a one-column table
            ' gets one row per value.
            If parentData.OutputColumnIndex = outputColIndex AndAlso
               outputColIndex > parserInfo.FirstCol Then
                arr(outputColIndex, outputRowIndex) = Concatenate(CStr(arr(outputColIndex, outputRowIndex)), value)
                Return

            ElseIf parentData.OutputColumnIndex > outputColIndex Then
            ElseIf previousColumnData IsNot Nothing AndAlso
               previousColumnData.IsAttribute AndAlso
               Not column.IsAttribute AndAlso
               previousColumnData.ParentName = column.ColumnName Then

                'Dont change anything ...
            Else
                ' Example: a record has columns A at index 1 and B at index 2. After record 1's B,
                ' record 2's A has index 1, which is not greater than 2, so row 2 is opened.
                outputRowIndex += 1
                ' Grows the array when a page produces more rows than the counting pass predicted.
                If outputRowIndex >= arr.GetLength(1) Then
                    ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
                End If
                If (parserInfo.AddRowNum) Then
                    ' NumOffset is RowNumBase - 1, so with a base of 1 data row 1 is numbered 1,
                    ' and with the default base of 0 it is numbered 0.
                    arr(0, outputRowIndex) = outputRowIndex + parserInfo.NumOffset
                End If
                ' Copies cells to the left of the target column from the row above, so values
                ' shared by a record repeat on each of its rows.
                For index = parserInfo.FirstCol To parentData.OutputColumnIndex - 1
                    arr(index, outputRowIndex) = arr(index, outputRowIndex - 1)
                Next
            End If

            ' The cursor moves even for a null value, which still decides where later values go.
            previousColumnData = column
            outputColIndex = parentData.OutputColumnIndex
            If value Is Nothing Then
                Return
            End If

            ' The type detected from a column's first non-null value sticks for all later rows and
            ' pages.
            Select Case parentData.DataType
                Case ColumnDataType.Unknown
                    ' Value parents hold joined text and always stay strings.
                    If parentData.IsValueParentColumn Then
                        parentData.DataType = ColumnDataType.StringType
                    Else
                        DetectColumnDataType(value, parentData.DataType)
                    End If
                    Select Case parentData.DataType
                        Case ColumnDataType.StringType
                            arr(outputColIndex, outputRowIndex) = value
                        Case ColumnDataType.DateTimeType
                            Try

                                arr(outputColIndex, outputRowIndex) = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                            Catch ex As FormatException
                                arr(outputColIndex, outputRowIndex) = value
                                parentData.DataType = ColumnDataType.StringType
                            End Try
                    End Select
                Case ColumnDataType.StringType
                    arr(outputColIndex, outputRowIndex) = value

                Case ColumnDataType.DateTimeType
                    Try
                        arr(outputColIndex, outputRowIndex) = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                    Catch ex As FormatException
                        arr(outputColIndex, outputRowIndex) = value
                        parentData.DataType = ColumnDataType.StringType
                    End Try
            End Select
        End Sub


        ''' <summary>
        ''' Returns only StringType or DateTimeType, and only a value that parses as an XML
        ''' date-time at or after DateTime.FromOADate(0) gives DateTimeType. For example,
        ''' "2015-03-01T10:00:00Z" becomes a date, while "2015" (four characters, no colon) and "42"
        ''' stay text.
        ''' </summary>
        Private Shared Sub DetectColumnDataType(ByVal value As String, ByRef dataType As ColumnDataType)
            If dataType <> ColumnDataType.Unknown Then
                Return
            End If
            If value.Length <= 4 AndAlso
               value.IndexOfAny({":"c}) < 0 Then

                dataType = ColumnDataType.StringType
            ElseIf value.IndexOfAny({"1"c, "2"c, "3"c}) < 0 Then
                dataType = ColumnDataType.StringType
            ElseIf IsNumeric(value) Then
                dataType = ColumnDataType.StringType
            Else
                Try
                    Dim parsedDate As DateTime = XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                    If parsedDate < DateTime.FromOADate(0) Then
                        dataType = ColumnDataType.StringType
                    Else
                        dataType = ColumnDataType.DateTimeType
                        Return
                    End If
                Catch ex As FormatException
                End Try
                dataType = ColumnDataType.StringType
            End If
        End Sub
        ''' <summary>
        ''' An empty side returns the other side. Text starting with '.' or ',' is appended
        ''' directly, and anything else is trimmed and joined with one space. For example, "Hello"
        ''' and ", world" give "Hello, world", and "Hello " and "world" give "Hello world".
        ''' </summary>
        Private Shared Function Concatenate(ByVal value1 As String, ByVal value2 As String) As String
            If String.IsNullOrEmpty(value2) Then
                Return value1
            ElseIf String.IsNullOrEmpty(value1) Then
                Return value2
            ElseIf value2.IndexOfAny({"."c, ","c}) = 0 Then
                Return value1 & value2
            Else
                Return value1.TrimEnd() & " " & value2.Trim()
            End If
        End Function
        ''' <summary>
        ''' Quick check on the raw text, with no full parse. It looks for an XML declaration, or
        ''' else a first tag whose closing tag appears after the first '&gt;'. Text containing both
        ''' "&lt;div" and "&lt;p" is rejected as HTML.
        ''' </summary>
        Friend Shared Function IsXML(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If
            text = text.Trim()
            If Not text.StartsWith("<", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            If text.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            If text.IndexOf("<div", StringComparison.Ordinal) >= 0 AndAlso
               text.IndexOf("<p", StringComparison.Ordinal) >= 0 Then

                Return False
            End If
            ' Index below 2 means no tag name follows '<', as in "<>" or "< x".
            Dim index As Integer = text.IndexOfAny({" "c, ">"c})
            If index < 2 Then
                Return False
            End If
            ' "<root" becomes "</root". For "<root><a/></root>" the first '>' is at 5 and "</root"
            ' at 10, so the result is true. A self-closing "<root/>" gives false.
            Dim firstTag As String = text.Substring(0, index).Insert(1, "/")
            index = text.IndexOf(firstTag, StringComparison.Ordinal)
            Return index > 0 AndAlso
                   text.IndexOf(">", StringComparison.Ordinal) < index
        End Function

        ''' <summary>
        ''' Lists every element and attribute path, one per line without the leading dot, as
        ''' candidates for RootPath.
        ''' </summary>
        Friend Function GetRoots(ByVal text As String) As String Implements IParser.GetRoots
            If String.IsNullOrEmpty(text) Then
                Return Nothing
            End If
            Dim nextLinks As New List(Of String)()
            ' Counting pass into the shared parserState, so paths from earlier calls are listed
            ' too and the map is already filled when ParseText runs next.
            ReadData(text, parserState, Nothing, 0, nextLinks, Nothing)
            Dim roots = New StringBuilder()
            For Each column In parserState.Metadata.Values
                If String.IsNullOrEmpty(column.ColumnName) Then
                    Continue For
                End If
                roots.AppendLine(column.ColumnName.Substring(1))
            Next
            Return roots.ToString()
        End Function
        ''' <summary>
        ''' ParserUtils.SetParserValues runs first, then each named option is passed to
        ''' ParserUtils.SetParserValue with its matching property. Unset row-number options default
        ''' to off and a base of 0, which parserState receives as NumOffset -1 and FirstCol 0.
        ''' </summary>
        Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
            ParserUtils.SetParserValues(parserParameters, Me)
            If parserParameters IsNot Nothing Then
                ParserUtils.SetParserValue(parserParameters, "RootPath", Me.RootPath)
                ParserUtils.SetParserValue(parserParameters, "AttributedColumns", Me.AttributedColumns)
                ParserUtils.SetParserValue(parserParameters, "CollapsedNodes", Me.CollapsedNodes)
                ParserUtils.SetParserValue(parserParameters, "SkippedNodes", Me.SkippedNodes)
                ParserUtils.SetParserValue(parserParameters, "KeptNodes", Me.KeptNodes)
                ParserUtils.SetParserValue(parserParameters, "IgnoredTags", Me.IgnoredTags)

                ParserUtils.SetParserValue(parserParameters, "RowValues", RowValues)

            End If
            If Not AddRowNum.HasValue Then
                AddRowNum = False
            End If
            If Not RowNumBase.HasValue Then
                RowNumBase = 0
            End If
            parserState.AddRowNum = AddRowNum.Value
            parserState.NumOffset = RowNumBase.Value - 1
            ' Column 0 is reserved for row numbers when they are on, so data starts at column 1.
            parserState.FirstCol = If(AddRowNum.Value, 1, 0)
        End Sub

        Friend Property AddRowNum As Boolean? Implements IParser.AddRowNum
        Friend Property RowNumBase As Integer? Implements IParser.RowNumBase
        Friend Property HasRowNum As Boolean? Implements IParser.HasRowNum
        Friend Property FirstRow As Integer? Implements IParser.FirstRow

        Friend Property FirstRowHasNames As Boolean? Implements IParser.FirstRowHasNames

        Friend Property DataCleaned As Boolean Implements IParser.DataCleaned

        ''' <summary>
        ''' The node lists below are separated by ';' or ','. All of them except IgnoredTags match
        ''' by case-insensitive path suffix, while IgnoredTags matches the element's own name.
        ''' </summary>
        Friend ReadOnly Property RootPath As String
        Friend ReadOnly Property AttributedColumns As String
        Friend ReadOnly Property CollapsedNodes As String
        Friend ReadOnly Property SkippedNodes As String
        Friend ReadOnly Property KeptNodes As String
        Friend ReadOnly Property IgnoredTags As String

        Friend ReadOnly Property RowValues As Boolean

    End Class
End Namespace
