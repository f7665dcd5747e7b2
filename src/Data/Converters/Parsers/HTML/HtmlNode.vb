' Builds a small tree of tables, rows and cells from HTML text by scanning only for tags that
' begin with "<t" or "</t", without a general HTML parser. HtmlNodeDoc blanks out comments and
' then runs ParseText. ParseText visits the candidate tags in document order and passes each
' recognised open or close tag to the current node. Each Add or Close method returns the node that
' becomes current next, and it implicitly closes any cell, row or table left open. Nodes keep only
' start and end offsets into the document's shared Text, so values, open tags and attributes are
' sliced from that string on demand, while column names are derived lazily per table.
Imports System.Globalization
Imports System.Net
Imports System.Text

Namespace Data.Converters.Parsers.HTML

    ''' <summary>
    ''' Root of the tree; the whole parse runs inside its constructor, so a new instance is already
    ''' fully populated.
    ''' </summary>
    Friend Class HtmlNodeDoc
        Inherits HtmlNode

        Friend Sub New(ByVal text As String, ByVal noSourceHeaders As Boolean)
            MyBase.New(Nothing, 0, HtmlNodeType.Root)

            Me.Text = RemoveComments(text)
            Me.NoSourceHeaders = noSourceHeaders

            ' The base constructor copies Doc only from a parent, and the root has none, so the
            ' root must point at itself before ParseText creates any child that inherits it.
            Me.Doc = Me
            ' DocTables receives every table, nested ones included, in the order their open tags
            ' appear; Tables receives only tables opened directly at the root (see AddTable).
            Me.DocTables = New List(Of HtmlNodeTable)
            Me.Tables = New List(Of HtmlNodeTable)

            ParseText(Me.Text, Me)
        End Sub

        Friend Property Text As String

        Friend Property NoSourceHeaders As Boolean

        Friend Property DocTables As List(Of HtmlNodeTable)
        Friend Property Tables As List(Of HtmlNodeTable)

        Private ReadOnly _OutputColumnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property OutputColumnIndexes As Dictionary(Of String, Integer)
            Get
                Return Me._OutputColumnIndexes
            End Get
        End Property

        ''' <summary>
        ''' Overwrites each complete "&lt;!--" … "--&gt;" span, delimiters included, with spaces, so
        ''' tags inside comments are never matched and the text keeps its length; e.g.
        ''' "a&lt;!--x--&gt;b" finds the start at 1 and "--&gt;" at 6, blanks positions 1 to 8, and
        ''' gives "a", eight spaces, "b". An unterminated comment stops the scan and is left as is.
        ''' </summary>
        Private Shared Function RemoveComments(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return text

            Dim str As New StringBuilder(text)

            Dim index As Integer = text.IndexOf("<!--", StringComparison.Ordinal)
            While index >= 0
                Dim endIndex As Integer = text.IndexOf("-->", index, StringComparison.Ordinal)
                If endIndex < 0 Then Exit While

                For i As Integer = index To endIndex + 2
                    str(i) = " "c
                Next

                index = text.IndexOf("<!--", endIndex + 3, StringComparison.Ordinal)
            End While

            Return str.ToString
        End Function

        ''' <summary>
        ''' Keeps at most four pending positions, one per case variant of the "&lt;t" and "&lt;/t"
        ''' prefixes, in a SortedDictionary. The smallest position is handled first and only that
        ''' variant is then searched again, so tags are visited in ascending order while each
        ''' variant is searched forward once at a time.
        ''' </summary>
        Private Protected Shared Sub ParseText(ByVal text As String, ByVal doc As HtmlNodeDoc)
            Dim node As HtmlNode = doc

            Dim lookup As SortedDictionary(Of Integer, String) = New SortedDictionary(Of Integer, String)
            Dim keys() As String = {"<t", "<T", "</t", "</T"}
            For Each key In keys
                Dim i As Integer = text.IndexOf(key, StringComparison.Ordinal)
                If i >= 0 Then lookup.Item(i) = key
            Next

            While lookup.Count > 0
                ' SortedDictionary keeps its keys ascending, so the first key is the earliest
                ' pending tag in the text.
                Dim s1 As Integer = lookup.Keys(0)
                Dim key As String = lookup.Item(s1)

                If text(s1 + 1) = "/" Then
                    ' For close tags the character after "</t" picks the kind, and "</td>",
                    ' "</th>" and "</tr>" must end right there, so for example "</thead>" (an "e"
                    ' after the "h") and "</tbody>" are ignored.
                    Select Case CharAt(text, s1 + 3)
                        Case "d"c, "D"c, "h"c, "H"c
                            If CharAt(text, s1 + 4) = ">" Then node = node.CloseCell(s1)
                        Case "r"c, "R"c
                            If CharAt(text, s1 + 4) = ">" Then node = node.CloseRow(s1)
                        Case "a"c, "A"c
                            ' "</table>" is confirmed by comparing all eight characters
                            ' case-insensitively, because the "a" alone would also match other tag
                            ' names.
                            If s1 + 8 <= text.Length AndAlso String.Equals(text.Substring(s1, 8), "</table>", StringComparison.OrdinalIgnoreCase) Then
                                node = node.CloseTable(s1)
                            End If
                    End Select
                Else
                    ' An open tag counts only when the letter after "<t" is followed by a space,
                    ' line break or ">", so "<td", "<tr" and "<th" match exactly while "<thead>"
                    ' or "<tbody>" fall through; "<table" is recognised through its "b".
                    Select Case CharAt(text, s1 + 3)
                        Case " "c, ControlChars.Cr, ControlChars.Lf, ">"c
                            Select Case text(s1 + 2)
                                Case "d"c, "D"c
                                    node = node.AddCell(s1)
                                Case "r"c, "R"c
                                    node = node.AddRow(s1)
                                Case "h"c, "H"c
                                    ' Header cells are flagged as headers only when the document
                                    ' is not told to ignore source headers.
                                    node = node.AddCell(s1, Not doc.NoSourceHeaders)
                            End Select
                        Case "b"c, "B"c
                            If s1 + 6 <= text.Length AndAlso String.Equals(text.Substring(s1, 6), "<table", StringComparison.OrdinalIgnoreCase) Then
                                node = node.AddTable(s1)
                            End If
                    End Select
                End If

                lookup.Remove(s1)

                ' Only the variant just handled is searched again from one past its position,
                ' replacing its entry; the other pending entries remain valid because they all lie
                ' further on.
                Dim s2 As Integer = text.IndexOf(key, s1 + 1, StringComparison.Ordinal)
                If s2 >= 0 Then lookup.Item(s2) = key
            End While

            ' Anything still open at the end is closed at the text length, and the root's EndIndex
            ' is set there.
            node.CloseDoc(text.Length)
        End Sub

        ''' <summary>
        ''' Returns NUL for positions past the end, so look-ahead near the end of the text never
        ''' throws, and NUL matches none of the cases above.
        ''' </summary>
        Private Shared Function CharAt(ByVal text As String, ByVal index As Integer) As Char
            If index < text.Length Then Return text(index)
            Return ChrW(0)
        End Function

    End Class

    ''' <summary>
    ''' Number is this table's zero-based position in the document's DocTables; HasChildTables is
    ''' set once any of its cells opens a nested table.
    ''' </summary>
    Friend Class HtmlNodeTable
        Inherits HtmlNode

        Friend Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Table)
        End Sub

        Friend Property Number As Integer

        Friend Property IsOutput As Boolean
        Friend Property HasChildTables As Boolean

        Friend ReadOnly Property Rows As List(Of HtmlNodeRow) = New List(Of HtmlNodeRow)

        Private _Columns As List(Of String)
        ''' <summary>
        ''' Column names are built on first read and then kept, so reading Columns before parsing
        ''' finishes would freeze an incomplete list; HeaderRow, FirstDataRow and the header flag on
        ''' the chosen row are also set only by this first read.
        ''' </summary>
        Friend ReadOnly Property Columns As List(Of String)
            Get
                If Me._Columns Is Nothing Then
                    Me._Columns = New List(Of String)
                    DetectColumns()
                End If

                Return Me._Columns
            End Get
        End Property

        ''' <summary>
        ''' With no rows the column list stays empty and HeaderRow and FirstDataRow keep their
        ''' defaults.
        ''' </summary>
        Private Sub DetectColumns()
            If Me.Rows.Count = 0 Then Return

            Dim row As HtmlNodeRow = Me.Rows(0)

            ' When source headers are ignored, names are positional; e.g. a first row with
            ' colspans 2 and 1 and a MaxColumnCount of 4 gives F1, F2, F3 from the row and F4 from
            ' the padding loop. HeaderRow becomes -1 and FirstDataRow stays 0.
            If Me.Doc.NoSourceHeaders Then
                Me.HeaderRow = -1
                For Each cell As HtmlNodeCell In row.Cells
                    For i As Integer = 1 To cell.ColSpan
                        Me._Columns.Add(String.Format(CultureInfo.InvariantCulture, "F{0}", Me._Columns.Count + 1))
                    Next
                Next
                For i As Integer = Me._Columns.Count + 1 To Me.MaxColumnCount
                    Me._Columns.Add(String.Format(CultureInfo.InvariantCulture, "F{0}", i))
                Next

                Return
            End If

            ' HeaderRow defaults to 0, so unless one of the rules below picks the second row, the
            ' first row is used as the header.
            If Me.Rows.Count > 1 Then
                If row.IsHeader AndAlso Not Me.Rows(1).IsHeader Then
                    'the header with unfilled cells is probably purposeful, so trust that the first row is actually the header
                ElseIf Not row.IsHeader AndAlso Me.Rows(1).IsHeader Then
                    'the header was NOT wrapped in <th> on the first row, but on the second row, so assume the second row is the real header
                    row = Me.Rows(1)
                    Me.HeaderRow = 1
                ElseIf Me.Rows(1).Cells.Count > row.Cells.Count Then
                    'a header in an extra row with more cells than the first, probably the row with all the header cells
                    row = Me.Rows(1)
                    Me.HeaderRow = 1
                End If
            End If

            ' The chosen row is marked as a header even if its cells were ordinary td cells.
            Me.FirstDataRow = Me.HeaderRow + 1
            row.IsHeader = True

            ' Each header cell yields one name per spanned column; an empty text becomes F plus
            ' the next position. E.g. "Price" with colspan 3 followed by an empty cell gives
            ' Price, Price_2, Price_3, F4.
            For Each cell As HtmlNodeCell In row.Cells
                Dim col As String = cell.HeaderValue
                If String.IsNullOrEmpty(col) Then col = String.Format(CultureInfo.InvariantCulture, "F{0}", Me._Columns.Count + 1)
                For i As Integer = 1 To cell.ColSpan
                    Me._Columns.Add(If(i = 1, col, String.Format(CultureInfo.InvariantCulture, "{0}_{1}", col, i)))
                Next
            Next

            ' Pads to the widest row with names numbered by position, so the list is at least as
            ' long as MaxColumnCount.
            For i As Integer = Me._Columns.Count + 1 To Me.MaxColumnCount
                Me._Columns.Add(String.Format(CultureInfo.InvariantCulture, "F{0}", i))
            Next
        End Sub

        Friend ReadOnly Property OutputIndexes As New List(Of Integer)

        ''' <summary>
        ''' Largest number of cells seen in any closed row, updated by CloseRow; it counts cells,
        ''' not colspan-expanded columns.
        ''' </summary>
        Friend Property MaxColumnCount As Integer

        Friend Property HeaderRow As Integer
        Friend Property FirstDataRow As Integer

    End Class

    Friend Class HtmlNodeRow
        Inherits HtmlNode

        Friend Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Row)
        End Sub

        ''' <summary>
        ''' Set when a header cell is added to the row (see AddCell) or when DetectColumns chooses
        ''' this row as the header.
        ''' </summary>
        Friend Property IsHeader As Boolean
        Friend ReadOnly Property Cells As List(Of HtmlNodeCell) = New List(Of HtmlNodeCell)

    End Class

    Friend Class HtmlNodeCell
        Inherits HtmlNode

        Friend Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Cell)
        End Sub

        Friend Property IsHeader As Boolean
        ''' <summary>
        ''' Nested tables opened inside this cell; the list is created only when the first one
        ''' appears, so it is Nothing for cells without nested tables.
        ''' </summary>
        Friend Property Tables As List(Of HtmlNodeTable)

        Private _ColSpan As Integer
        ''' <summary>
        ''' The parsed span is cached in _ColSpan, which is treated as not yet computed while it is
        ''' not positive, so a zero or negative colspan is parsed again on every read.
        ''' </summary>
        Friend ReadOnly Property ColSpan As Integer
            Get
                If Me._ColSpan > 0 Then Return Me._ColSpan
                Me._ColSpan = GetColSpan()
                Return Me._ColSpan
            End Get
        End Property

        ''' <summary>
        ''' A missing attribute or a value that is not an integer gives 1; e.g. colspan="3" in the
        ''' open tag gives 3.
        ''' </summary>
        Private Function GetColSpan() As Integer
            Dim value As String = HtmlNode.GetAttributeValue(Me.OpenTag, "colspan")
            If String.IsNullOrEmpty(value) Then Return 1

            Dim span As Integer
            If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, span) Then
                Return span
            Else
                Return 1
            End If
        End Function

    End Class

    ''' <summary>
    ''' All node kinds share the offsets and the tree-building methods; the methods branch on
    ''' NodeType rather than overriding. Each method returns the node that should be current after
    ''' the tag, and ParseText relies on that return value.
    ''' </summary>
    Friend MustInherit Class HtmlNode

        Protected Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer, ByVal nodeType As HtmlNodeType)
            If parent IsNot Nothing Then Me.Doc = parent.Doc

            Me.Parent = parent
            Me.StartIndex = startIndex
            Me.NodeType = nodeType
        End Sub

        Friend Property NodeType As HtmlNodeType
        Friend Property Doc As HtmlNodeDoc
        Friend Property Parent As HtmlNode
        Friend Property StartIndex As Integer
        Friend Property EndIndex As Integer

        ''' <summary>
        ''' A new table while a table or row is current first closes it, so
        ''' "&lt;table&gt;&lt;table&gt;" yields two sibling tables and tables nest only inside
        ''' cells. The new table's Number is the count of tables opened before it.
        ''' </summary>
        Friend Function AddTable(ByVal startIndex As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Return CloseTable(startIndex).AddTable(startIndex)
                Case HtmlNodeType.Row
                    Return CloseRow(startIndex).CloseTable(startIndex).AddTable(startIndex)
            End Select

            Dim table As New HtmlNodeTable(Me, startIndex) With {
                .Number = Me.Doc.DocTables.Count
            }
            Me.Doc.DocTables.Add(table)

            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Dim cell As HtmlNodeCell = Me
                    If cell.Tables Is Nothing Then cell.Tables = New List(Of HtmlNodeTable)
                    cell.Tables.Add(table)
                    ' A cell's parent is a row and the row's parent is a table, so this marks the
                    ' table that encloses the cell.
                    DirectCast(cell.Parent.Parent, HtmlNodeTable).HasChildTables = True
                Case HtmlNodeType.Root
                    Dim rootDoc As HtmlNodeDoc = Me
                    rootDoc.Tables.Add(table)
            End Select

            Return table
        End Function

        ''' <summary>
        ''' Closing from a cell or row first closes those enclosing levels at the same index, then
        ''' sets the table's EndIndex and returns its parent (the root or an enclosing cell); a
        ''' stray "&lt;/table&gt;" at the root changes nothing.
        ''' </summary>
        Friend Function CloseTable(ByVal index As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(index).CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Table
                    Me.EndIndex = index
                    Return Me.Parent
                Case Else
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' A row is created only under a table; an open cell or row is closed first at the new
        ''' row's start, so a missing "&lt;/td&gt;" or "&lt;/tr&gt;" still yields a separate row.
        ''' </summary>
        Friend Function AddRow(ByVal startIndex As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Dim row As New HtmlNodeRow(Me, startIndex)
                    DirectCast(Me, HtmlNodeTable).Rows.Add(row)
                    Return row
                Case HtmlNodeType.Cell
                    'unclosed row
                    Return Me.CloseCell(startIndex).CloseRow(startIndex).AddRow(startIndex)
                Case HtmlNodeType.Row
                    'unclosed row
                    Return Me.CloseRow(startIndex).AddRow(startIndex)
                ' A "<tr" outside a table is ignored.
                Case Else
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Closing a row records its cell count in the table's MaxColumnCount; a close from inside
        ''' a cell ends the cell as well, and at any other node the tag is ignored.
        ''' </summary>
        Friend Function CloseRow(ByVal index As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Row
                    Me.EndIndex = index

                    Dim row As HtmlNodeRow = Me
                    ' Rows are created only by AddRow with a table as the parent, so the parent is
                    ' always an HtmlNodeTable here.
                    Dim table As HtmlNodeTable = Me.Parent
                    If table.MaxColumnCount < row.Cells.Count Then table.MaxColumnCount = row.Cells.Count

                    Return Me.Parent
                Case HtmlNodeType.Cell
                    'unclosed cell
                    Me.EndIndex = index
                    Return Me.Parent.CloseRow(index)
                Case Else
                    Return Me
            End Select
        End Function

        Friend Function AddCell(ByVal startIndex As Integer) As HtmlNode
            Return AddCell(startIndex, False)
        End Function

        ''' <summary>
        ''' Cells are created only under a row, and a cell tag while a table or the root is current
        ''' is ignored. The header flag is copied to the row only when true, so a later td in the
        ''' same row never clears the row's IsHeader.
        ''' </summary>
        Friend Function AddCell(ByVal startIndex As Integer, ByVal isHeader As Boolean) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    'unclosed cell
                    Return Me.CloseCell(startIndex).AddCell(startIndex, isHeader)
                Case HtmlNodeType.Row
                    Dim cell As New HtmlNodeCell(Me, startIndex)
                    If isHeader Then
                        cell.IsHeader = isHeader
                        DirectCast(cell.Parent, HtmlNodeRow).IsHeader = isHeader
                    End If
                    DirectCast(Me, HtmlNodeRow).Cells.Add(cell)
                    Return cell
                Case Else
                    Return Me
            End Select
        End Function

        Friend Function CloseCell(ByVal index As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Me.EndIndex = index
                    Return Parent
                Case Else
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Unwinds one level per call, closing each open cell, row and table at the end index,
        ''' until it reaches the root, which takes that index as its EndIndex.
        ''' </summary>
        Friend Function CloseDoc(ByVal index As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    'unclosed cell
                    Return Me.CloseCell(index).CloseDoc(index)
                Case HtmlNodeType.Row
                    'unclosed row
                    Return Me.CloseRow(index).CloseDoc(index)
                Case HtmlNodeType.Table
                    'possible unclosed table
                    If Me.Parent.NodeType = HtmlNodeType.Cell Then
                        Return Me.CloseTable(index).CloseDoc(index)
                    Else
                        Return Me.CloseTable(index).CloseDoc(index)
                    End If
                Case Else
                    'nothing left to do
                    Me.EndIndex = index
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Only cells have a Value, so this returns Nothing for tables, rows and the root.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Value
        End Function

        Friend ReadOnly Property HeaderValue As String
            Get
                Return GetHeaderValue(Value)
            End Get
        End Property

        ''' <summary>
        ''' Recomputed from the document text on every access, not cached.
        ''' </summary>
        Friend ReadOnly Property Value As String
            Get
                If Me.NodeType <> HtmlNodeType.Cell Then Return Nothing

                Return GetValue(Me.Doc.Text, Me.StartIndex, Me.EndIndex)
            End Get
        End Property

        ''' <summary>
        ''' Text from the node's "&lt;" up to but excluding the first "&gt;", e.g. "&lt;td
        ''' colspan=2" for "&lt;td colspan=2&gt;x&lt;/td&gt;"; Nothing when that "&gt;" lies past
        ''' the node's EndIndex.
        ''' </summary>
        Friend ReadOnly Property OpenTag As String
            Get
                Dim index As Integer = Me.Doc.Text.IndexOf(">"c, Me.StartIndex)
                If index < 0 OrElse index > Me.EndIndex Then Return Nothing
                Return Me.Doc.Text.Substring(Me.StartIndex, index - Me.StartIndex)
            End Get
        End Property

        ''' <summary>
        ''' Each listed entity cuts the text at its first case-insensitive occurrence, applied in
        ''' turn to the already shortened value, and the result is trimmed.
        ''' </summary>
        Private Shared Function GetHeaderValue(ByVal value As String) As String
            'Remove all characters after the suffixes
            If String.IsNullOrEmpty(value) Then Return value

            Dim index As Integer
            Dim suffixes() As String = {"&#xe004;", "&#xe002;", "&#10005;"}
            For Each s In suffixes
                index = value.IndexOf(s, StringComparison.OrdinalIgnoreCase)
                If index >= 0 Then value = value.Substring(0, index)
            Next

            Return value.Trim
        End Function

        ''' <summary>
        ''' Gathers the text runs between tags from the first "&gt;" after startIndex up to endIndex
        ''' and joins them with single spaces. E.g. for "&lt;td&gt;&lt;b&gt;12&lt;/b&gt;
        ''' kg&lt;/td&gt;", with endIndex 16 at "&lt;/td&gt;", the empty run at 4 adds nothing, then
        ''' "12" is taken, then "kg", giving "12 kg".
        ''' </summary>
        Private Shared Function GetValue(ByVal text As String, ByVal startIndex As Integer, ByVal endIndex As Integer) As String
            If String.IsNullOrEmpty(text) Then Return Nothing

            Dim value As New StringBuilder()

            Dim boundaryIndex As Integer = text.IndexOf(">"c, startIndex)
            While boundaryIndex > 0 AndAlso boundaryIndex < endIndex
                boundaryIndex += 1
                Dim subTagOpenIndex As Integer = text.IndexOf("<"c, boundaryIndex)

                If value.Length > 0 AndAlso value(value.Length - 1) <> " " Then value.Append(" "c)
                If subTagOpenIndex < 0 Then
                    ' With no further "<" the rest up to endIndex is taken as the last run.
                    value.Append(text.Substring(boundaryIndex, endIndex - boundaryIndex).Trim)
                    Exit While
                ElseIf subTagOpenIndex = boundaryIndex Then
                Else
                    value.Append(text.Substring(boundaryIndex, subTagOpenIndex - boundaryIndex).Trim)
                End If

                boundaryIndex = text.IndexOf(">"c, subTagOpenIndex)
            End While

            Dim s As String = value.ToString.Trim
            If s.IndexOf("&"c) >= 0 Then
                ' &nbsp; becomes a plain space rather than the non-breaking character HtmlDecode
                ' would give, and &mdash; becomes an ASCII hyphen.
                s = (s.Replace("&nbsp;", " ").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&mdash;", "-").Trim)

                ' The cut happens before HtmlDecode, because after decoding the entity would no
                ' longer appear as text.
                Dim index As Integer
                Dim suffixes() As String = {"&#10005;"}
                For Each suffix In suffixes
                    index = s.IndexOf(suffix, StringComparison.OrdinalIgnoreCase)
                    If index >= 0 Then s = s.Substring(0, index).Trim
                Next

                ' Decoding runs after the manual replacements above, so those entities keep the
                ' replacements given there and only the others reach the decoder.
                s = WebUtility.HtmlDecode(s)
            End If

            Return s
        End Function

        ''' <summary>
        ''' Finds the name anywhere in the tag case-insensitively, skips spaces, needs an "=", and
        ''' accepts an optional single or double quote. If the name is not followed by "=", it
        ''' searches again in the rest of the text, e.g. "&lt;td data-colspanx colspan='2'" first
        ''' hits inside "data-colspanx", reaches "x", recurses, and returns "2".
        ''' </summary>
        Private Protected Shared Function GetAttributeValue(ByVal text As String, ByVal name As String) As String
            If String.IsNullOrEmpty(text) Then Return Nothing

            Dim index As Integer = text.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If index < 0 Then Return Nothing

            Dim endNameIndex As Integer = -1
            Dim quote As Char = ""
            index += name.Length
            For i As Integer = index To text.Length - 1
                index = i + 1
                Select Case text(i)
                    Case " "c
                    Case "="c
                        endNameIndex = index
                    Case """"c, "'"c
                        quote = text(i)
                        Exit For
                    Case Else
                        index = i
                        Exit For
                End Select
            Next

            If index > text.Length Then Return Nothing
            If endNameIndex = -1 Then Return GetAttributeValue(text.Substring(index), name)
            ' When no quote was seen the value ends at the next space, and if none follows it runs
            ' to the end of the text; e.g. for "<td colspan=2" it returns "2".
            If quote = Nothing Then quote = " "

            For i As Integer = index To text.Length - 1
                Select Case text(i)
                    Case quote
                        Return text.Substring(index, i - index)
                    ' A ">" before the closing quote ends the value, which is then taken from just
                    ' after the "=", any opening quote included.
                    Case ">"c
                        Return text.Substring(endNameIndex, i - endNameIndex)
                End Select
            Next

            If quote = " "c Then Return text.Substring(index)
            Return Nothing
        End Function

    End Class

End Namespace
