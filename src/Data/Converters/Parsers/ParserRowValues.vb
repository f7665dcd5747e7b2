Imports System.Globalization

Namespace Data.Converters.Parsers

    Friend NotInheritable Class ParserRowValues
        Private Sub New()
        End Sub

#Region "XML"

        ''' <summary>
        ''' Parses the XML text and fills the 2D array with the key-value pairs for each node's name-text.
        ''' </summary>
        ''' <param name="text">XML text to parse</param>
        ''' <param name="arr">The 2D array to fill with the key-value pairs for each node's name-text.</param>
        ''' <param name="rootPath"> valid XPath expression that identifies a single root
        ''' node from which start parsing XML data to extract key-value pairs, if provided; otherwise, Nothing.</param>
        Friend Shared Sub ParseXmlValues(ByVal text As String, ByRef arr As Object(,), ByVal rootPath As String)

            ' Invalid XML returns early and leaves arr unchanged.
            Dim doc As New System.Xml.XmlDocument
            Try
                doc.LoadXml(text)
            Catch ex As System.Xml.XmlException
                Return
            End Try

            Dim root As System.Xml.XmlNode = doc.DocumentElement

            Dim keys As New List(Of String)
            Dim values As New List(Of Object)
            ' Every key starts with the root element's local name, e.g. <root><a>1</a></root>
            ' gives key "root.a" with value "1".
            ReadNode(root, root.LocalName, keys, values)
            AddOutputValues(keys, values, arr, rootPath)

        End Sub

        ''' <summary>
        ''' Recursively reads all nodes and adds their names and values to the key and values list.
        ''' In each call of the function adds the name and value of the current node to the output list.
        ''' </summary>
        ''' <param name="e">Node to add its name and value</param>
        ''' <param name="parent">Full parent's name of the node separated by dots.</param>
        ''' <param name="keys">List of full node names separated by dots.</param>
        ''' <param name="values">List of value for each corresponding node's name in the "<paramref name="keys"></paramref>" list.</param>
        Private Shared Sub ReadNode(ByVal e As System.Xml.XmlNode, ByVal parent As String, ByVal keys As IList(Of String), ByVal values As IList(Of Object))

            If e IsNot Nothing Then
                ' Process current node's attributes
                If e.Attributes IsNot Nothing Then
                    For Each attribute As System.Xml.XmlAttribute In e.Attributes
                        ' Attributes get a ".#" segment, e.g. <root id="7"> gives key "root.#id".
                        keys.Add(parent + ".#" + attribute.LocalName)
                        values.Add(attribute.Value)
                    Next
                End If

                If e.HasChildNodes Then
                    Dim counter As Integer = 0
                    For Each n As System.Xml.XmlNode In e.ChildNodes
                        Dim isInArray As Boolean = False
                        ' A child counts as an array item when its previous or next sibling has
                        ' the same name. One counter is shared by all repeated names under the
                        ' parent, so <a>x</a><a>y</a><b>z</b><b>w</b> gives root.a.0, root.a.1,
                        ' root.b.2 and root.b.3.
                        If n.NextSibling IsNot Nothing AndAlso n.NextSibling.Name = n.Name OrElse
                            n.PreviousSibling IsNot Nothing AndAlso n.PreviousSibling.Name = n.Name Then
                            isInArray = True
                        End If

                        ' If node has children, recurse
                        If n.HasChildNodes Then
                            ' Only nodes with children recurse, and only they get the array index
                            ' in their key.
                            ReadNode(n, parent + "." + n.LocalName + If(isInArray, String.Format(CultureInfo.InvariantCulture, ".{0}", counter), ""), keys, values)
                        Else
                            ' This is the case like  <node>value1</node>

                            If n.Name = "#text" Then
                                ' Text content takes the key of its element, with no extra
                                ' segment.
                                keys.Add(parent)
                                values.Add(n.Value)
                            Else
                                ' A childless element such as <x/> gets key parent.x and a Nothing
                                ' value, since an element node's Value is Nothing.
                                keys.Add(parent + "." + n.LocalName)
                                values.Add(n.Value)
                            End If
                        End If

                        If isInArray Then
                            counter += 1
                        End If

                    Next
                Else
                    ' This is the case like <Node1>Data1</Node1>
                    keys.Add(parent)
                    ' Reached only for a root without children, because recursion only goes into
                    ' nodes that have children.
                    values.Add(e.Value)
                End If
            End If
        End Sub

#End Region

        Friend Shared Sub AddOutputValues(ByVal keys As IList(Of String), ByVal values As IList(Of Object),
                                       ByRef arr As Object(,), ByVal rootPath As String)

            ' No keys leaves arr unchanged.
            If keys.Count = 0 Then Return

            Dim paths As New List(Of IList(Of String))
            ' Once reads all rootPaths and stores them in the list
            If rootPath IsNot Nothing Then
                ' Paths are separated by ';' or ','. Empty entries are dropped, so a rootPath made
                ' only of separators keeps no key at all.
                Dim buf As String() = rootPath.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To buf.Length - 1
                    paths.Add(buf(i).Split(New Char() {"."c}))
                Next

                ' Runs backwards so RemoveAt does not shift keys not yet visited.
                For i As Integer = keys.Count - 1 To 0 Step -1
                    Dim keep As Boolean = True

                    Dim key As String() = keys(i).Split(New Char() {"."c})

                    For j As Integer = 0 To buf.Length - 1
                        If paths(j).Count > key.Length Then Continue For

                        Dim b As Boolean = True
                        For k As Integer = paths(j).Count - 1 To 0 Step -1
                            ' A path matches when each of its segments equals the key's segment at
                            ' the same position, ignoring case, or is "*". The first matching path
                            ' wins.
                            If paths(j)(k) <> "*" AndAlso Not String.Equals(paths(j)(k), key(k), StringComparison.OrdinalIgnoreCase) Then
                                b = False
                                Exit For
                            End If
                        Next

                        ' The key must be longer than the path, and the matched prefix is cut off.
                        ' Path "root.items.*" turns "root.items.0.name" into "name", while
                        ' "root.items.0" itself is dropped.
                        If b AndAlso key.Length > paths(j).Count Then
                            Dim s As String = String.Join(".", key, paths(j).Count, key.Length - paths(j).Count)
                            keys(i) = s
                            keep = False
                            Exit For
                        End If
                    Next

                    ' Unmatched keys are removed together with their values, so both lists stay
                    ' aligned.
                    If keep Then
                        keys.RemoveAt(i)
                        values.RemoveAt(i)
                    End If
                Next i
            End If

            AddOutputValues(keys, values, arr)

        End Sub

        Friend Shared Sub AddOutputValues(ByVal keys As IList(Of String), ByVal values As IList(Of Object), ByRef arr As Object(,))

            If keys.Count = 0 Then Return

            ' Row 0 of the second dimension is the header. 3 keys give arr(0 To 1, 0 To 3), with
            ' keys in arr(0, n) and values in arr(1, n).
            ReDim arr(1, keys.Count)

            arr(0, 0) = "Key"
            arr(1, 0) = "Value"
            For i As Integer = 0 To keys.Count - 1
                arr(0, i + 1) = keys(i)
                arr(1, i + 1) = values(i)
            Next
        End Sub

    End Class

End Namespace
