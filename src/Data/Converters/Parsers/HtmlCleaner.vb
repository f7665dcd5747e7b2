' Strips and tidies an HTML page in one forward pass. GetPageHtml fills the shared tag, attribute
' and id settings on first use, then a fresh instance scans the unchanged source string for '<'
' and edits a StringBuilder copy of it. Comments, scripts, styles, listed tags and elements with
' listed ids are removed, unwanted attributes are cut from kept tags, whitespace in text and
' inside tags is collapsed, and a line break is inserted before block-level tags. Positions are
' found in the source string and mapped into the builder through the Offset field, so every
' insertion or deletion must go through Remove or AdjustTagNewLine to keep that mapping right.
Imports System.Text

Namespace Data.Converters.Parsers
    ''' <summary>
    ''' Provides HTML page cleaning.
    ''' </summary>
    ''' <remarks>
    ''' <c>HtmlCleaner</c> uses limited memory when delete tags,
    ''' doesn't create instance of <see cref="System.String"/> for the resulting html,
    ''' and doesn't create a collection to build an input page on each step.
    ''' </remarks>
    Friend NotInheritable Class HtmlCleaner
        ''' <summary>
        ''' Tag names before which a line break is inserted. Closing tags are looked up with their
        ''' leading slash, so entries such as /ul match "&lt;/ul&gt;" and not "&lt;ul&gt;".
        ''' </summary>
        Private Shared ReadOnly DefaultNewLineTags As String = "p div h1 h2 h3 h4 h5 h6 hr table tr th td ol ul li form /ol /ul head meta title body /body /html header section footer /header /section /footer"
        Private Shared ReadOnly DefaultAutoCorrectedTags As String = "li p a"
        ''' <summary>
        ''' Tags treated as having no end tag: CleanPage removes such a tag on its own instead of
        ''' waiting for a closer, and never pushes it onto its nesting stacks.
        ''' </summary>
        Private Shared ReadOnly DefaultSingleTags As String = "meta link base br hr img input wbr col button"
        ''' <summary>
        ''' Elements removed together with everything up to their matching end tag; script and style
        ''' are also caught by dedicated branches in CleanPage.
        ''' </summary>
        Private Shared ReadOnly DefaultTagsToCut As String = "script noscript style link meta iframe"
        ''' <summary>
        ''' A trailing '*' makes a prefix, so on* removes onclick, onload and any other attribute
        ''' starting with 'on'.
        ''' </summary>
        Private Shared ReadOnly DefaultAttributesToCut As String = "style on* bgcolor"
        ''' <summary>
        ''' Shared settings read by every cleaning run. Each stays Nothing until
        ''' SetDefaultCongiguration or the matching Set method fills it, and a Set method replaces
        ''' the whole collection.
        ''' </summary>
        Private Shared NewLineTags As ISet(Of String)
        Private Shared AutoCorrectedTags As ISet(Of String)
        Private Shared SingleTags As ISet(Of String)
        Private Shared RemoveAttributes As ISet(Of String)
        ''' <summary>
        ''' Prefixes taken from entries ending in '*'. They are matched case-sensitively, unlike the
        ''' sets, which ignore case.
        ''' </summary>
        Private Shared RemoveAttributePrefixes As IList(Of String)
        Private Shared RemoveTags As ISet(Of String)
        Private Shared RemoveTagPrefixes As IList(Of String)
        ''' <summary>
        ''' Ids whose first carrying element is removed; CleanPage works on a copy, so this shared
        ''' set keeps its entries.
        ''' </summary>
        Private Shared RemoveIds As ISet(Of String)
        ''' <summary>
        ''' Fills any missing settings first, because CleanPage reads the shared sets directly. Each
        ''' call cleans with a new instance, so per-page state such as Offset starts at zero.
        ''' </summary>
        Public Shared Function GetPageHtml(html As String) As String
            SetDefaultCongiguration()
            Return New HtmlCleaner(html).CleanPage()
        End Function
        ''' <summary>
        ''' Fills only settings that are still Nothing, so values set through the public Set methods
        ''' survive. It then reconciles the nullable CutScripts and CutStyles flags with RemoveTags.
        ''' It runs on every GetPageHtml call, so anything it adds stays in the shared collections.
        ''' </summary>
        Private Shared Sub SetDefaultCongiguration()
            If NewLineTags Is Nothing Then SetNewLineTags(DefaultNewLineTags)
            If AutoCorrectedTags Is Nothing Then SetAutoCorrectedTags(DefaultAutoCorrectedTags)
            If SingleTags Is Nothing Then SetSingleTags(DefaultSingleTags)
            If RemoveTags Is Nothing Then SetCutTags(DefaultTagsToCut)
            If RemoveAttributes Is Nothing Then SetCutAttributes(DefaultAttributesToCut)
            ' An empty id set turns id-based removal off in CleanPage.
            If RemoveIds Is Nothing Then SetCutIDs(Nothing)

            ' An unset flag follows the tag list: with the default list, script is listed, so
            ' CutScripts becomes True. An explicit True also strips noscript elements and every
            ' attribute starting with 'on'.
            If Not CutScripts.HasValue Then
                CutScripts = RemoveTags.Contains("script")
            ElseIf CutScripts.Value Then
                RemoveTags.Add("noscript")
                RemoveAttributePrefixes.Add("on")
            End If

            ' Same pattern for styles; an explicit True also strips style and class attributes
            ' from kept tags.
            If Not CutStyles.HasValue Then
                CutStyles = RemoveTags.Contains("style")
            ElseIf CutStyles.Value Then
                RemoveTags.Add("style")
                RemoveAttributes.Add("style")
                RemoveAttributes.Add("class")
            End If
        End Sub
        ''' <summary>
        ''' Gets or sets a flag specifying whether comments should be cleaned.
        ''' </summary>
        ''' <value>If <c>True</c> comments should be cleaned.</value>
        Public Shared Property CutComments As Boolean = True
        ''' <summary>
        ''' Gets or sets a flag specifying whether scripts should be cleaned.
        ''' </summary>
        ''' <value>If <b>True</b> scripts should be cleaned.</value>
        Public Shared Property CutScripts As Boolean?
        ''' <summary>
        ''' Gets or sets a flag specifying whether styles should be cleaned.
        ''' </summary>
        ''' <value>If <b>True</b> styles should be cleaned.</value>
        Public Shared Property CutStyles As Boolean?
        ''' <summary>
        ''' Gets or sets a flag specifying whether "content-type:text/html" meta should be kept if meta tags are cleaned.
        ''' </summary>
        ''' <value>If <b>True</b> meta should be kept.</value>
        Public Shared Property KeepContentTypeTag As Boolean = True
        ''' <summary>
        ''' Each Set method builds a fresh case-insensitive set and fills it through SetTags;
        ''' calling one after the first GetPageHtml replaces the lazily created default.
        ''' </summary>
        Public Shared Sub SetNewLineTags(tags As String)
            NewLineTags = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SetTags(tags, NewLineTags)
        End Sub
        Public Shared Sub SetAutoCorrectedTags(tags As String)
            AutoCorrectedTags = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SetTags(tags, AutoCorrectedTags)
        End Sub
        Public Shared Sub SetSingleTags(tags As String)
            SingleTags = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SetTags(tags, SingleTags)
        End Sub
        ''' <summary>
        ''' Tag entries ending in '*' also become prefixes, tested with StartsWith against every
        ''' opening tag name.
        ''' </summary>
        Public Shared Sub SetCutTags(tags As String)
            RemoveTags = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            RemoveTagPrefixes = New List(Of String)
            SetTags(tags, RemoveTags, RemoveTagPrefixes)
        End Sub
        ''' <summary>
        ''' Null or empty input leaves the set empty, which disables id matching.
        ''' </summary>
        Public Shared Sub SetCutIDs(ids As String)
            RemoveIds = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SetTags(ids, RemoveIds)
        End Sub
        Public Shared Sub SetCutAttributes(attributes As String)
            RemoveAttributes = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            RemoveAttributePrefixes = New List(Of String)
            SetTags(attributes, RemoveAttributes, RemoveAttributePrefixes)
        End Sub
        Private Shared Sub SetTags(tags As String, config As ICollection(Of String))
            SetTags(tags, config, Nothing)
        End Sub
        ''' <summary>
        ''' Clears both targets before parsing, so a call replaces rather than extends. Entries may
        ''' be separated by spaces, semicolons, commas, tabs or line breaks, and empty pieces are
        ''' dropped. Example: "style on* bgcolor" gives the set {style, on*, bgcolor} and the prefix
        ''' list [on]; the starred entry stays in the set as well.
        ''' </summary>
        Private Shared Sub SetTags(tags As String, config As ICollection(Of String), prefixes As ICollection(Of String))
            config.Clear()
            If Not prefixes Is Nothing Then
                prefixes.Clear()
            End If

            If String.IsNullOrEmpty(tags) Then
                Return
            End If
            Dim items As String() = tags.Split({" "c, ";"c, ","c, Chr(13), Chr(10), Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
            For Each item As String In items
                config.Add(item)
                If Not prefixes Is Nothing AndAlso item.EndsWith("*", StringComparison.Ordinal) Then
                    prefixes.Add(item.Substring(0, item.Length - 1))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Unchanged source; every position CleanPage computes refers to this string.
        ''' </summary>
        Private ReadOnly s As String
        ''' <summary>
        ''' Working copy that receives all removals and inserted line breaks; its text is the
        ''' result.
        ''' </summary>
        Private ReadOnly sb As StringBuilder
        ''' <summary>
        ''' Net number of characters removed from sb so far, minus inserted line-break characters; a
        ''' source index p sits at sb index p - Offset. Example: after a 10-character comment is
        ''' removed, Offset is 10 and a tag at source index 50 sits at builder index 40.
        ''' </summary>
        Private Offset As Integer
        ''' <summary>
        ''' Line-break sequence taken from the page itself, so inserted breaks match the existing
        ''' style.
        ''' </summary>
        Private NewLine As String
        Private Sub New(html As String)
            s = html
            sb = New StringBuilder(html)
            DetectNewLine()
        End Sub
        ''' <summary>
        ''' Walks from one '&lt;' to the next. i is the current '&lt;' and i1 the '&gt;' ending the
        ''' previous construct, so the text between them is collapsed first. Each construct is then
        ''' handled as a closing tag, comment, script, style or other tag. While deleting is True,
        ''' nothing is cleaned and the stack tracks nested open tags until the element that started
        ''' the deletion closes. autoCorrectTags holds the closers expected since the last inserted
        ''' line break, such as "/p".
        ''' </summary>
        Private Function CleanPage() As String
            Dim i As Integer = s.IndexOf("<"c)
            Dim i1 As Integer = -1 ' closing tag
            ' Position of the next whitespace-preceded "id=" ahead of the scan, or -1 when id
            ' matching is off or all listed ids have been found.
            Dim i2 As Integer = -1 ' id tag
            Dim ids As ISet(Of String) = Nothing
            If RemoveIds.Count > 0 Then
                i2 = FindIdIndex(i2)
                ' Local copy: each matched id is removed from it, so only the first element
                ' carrying a given id is deleted per page.
                ids = New HashSet(Of String)(RemoveIds, StringComparer.OrdinalIgnoreCase)
            End If
            Dim tag As String
            Dim deleting As Boolean = False
            Dim deletingStartIndex As Integer
            Dim stack As New List(Of String)
            Dim autoCorrectTags As New List(Of String)
            While i >= 0
                ' At least one character lies between the previous '>' and this '<'; it is text
                ' content.
                If i > i1 + 1 Then
                    If Not deleting Then
                        CleanValue(i1 + 1, i - 1)
                    End If
                End If

                Dim y As Char = s(i + 1)
                If y = "/"c Then
                    i1 = s.IndexOf(">"c, i)
                    If deleting Then
                        ' Name without the "</", trimmed so that "</div >" still matches.
                        tag = s.Substring(i + 2, i1 - i - 2).TrimEnd
                        ' Pops back to the nearest matching open tag, dropping any unclosed tags
                        ' above it; a closer with no match leaves the stack unchanged.
                        For j As Integer = stack.Count - 1 To 0 Step -1
                            If String.Equals(stack(j), tag, StringComparison.OrdinalIgnoreCase) Then
                                For k As Integer = stack.Count - 1 To j Step -1
                                    stack.RemoveAt(k)
                                Next
                                Exit For
                            End If
                        Next
                        ' The element that began the deletion is now closed, so everything from
                        ' its '<' to this '>' goes in one Remove.
                        If stack.Count = 0 Then
                            deleting = False
                            RemoveTag(deletingStartIndex, i1)
                        End If
                    Else
                        ' Keeps the slash, e.g. "/p", to match the "/"-prefixed entries of
                        ' NewLineTags and autoCorrectTags.
                        tag = s.Substring(i + 1, i1 - i - 1)

                        Dim corrected As Boolean = False
                        ' A closer that matches an element opened since the last line break, e.g.
                        ' "</p>" in "<p>text</p>", stays on that line; any other closer gets its
                        ' own line break. Example: in "<div><p>a</p></div>" the break before <p>
                        ' clears "/div" from the list, so "</div>" is not found and moves to a new
                        ' line.
                        If Not NewLineTags.Contains(tag) Then
                            For j As Integer = autoCorrectTags.Count - 1 To 0 Step -1
                                If String.Equals(autoCorrectTags(j), tag, StringComparison.OrdinalIgnoreCase) Then
                                    For k As Integer = autoCorrectTags.Count - 1 To j Step -1
                                        autoCorrectTags.RemoveAt(k)
                                    Next
                                    corrected = True
                                    Exit For ' For j
                                End If
                            Next ' For j
                        End If
                        If Not corrected Then
                            AdjustTagNewLine(i)
                            autoCorrectTags.Clear()
                        End If
                    End If
                ElseIf y = "!"c AndAlso s(i + 2) = "-"c AndAlso s(i + 3) = "-"c Then
                    ' i1 points at the final '>' of "-->", two past where the match starts.
                    i1 = s.IndexOf("-->", i + 3) + 2
                    If Not deleting AndAlso CutComments Then
                        RemoveComment(i, i1)
                    End If
                ElseIf (y = "s"c OrElse y = "S"c) AndAlso (s(i + 2) = "c"c OrElse s(i + 2) = "C"c) AndAlso (s(i + 3) = "r"c OrElse s(i + 3) = "R"c) AndAlso (s(i + 4) = "i"c OrElse s(i + 4) = "I"c) AndAlso (s(i + 5) = "p"c OrElse s(i + 5) = "P"c) AndAlso (s(i + 6) = "t"c OrElse s(i + 6) = "T"c) Then
                    ' Matches "<script" in any letter case. The scan jumps past the whole element
                    ' either way, so markup and text inside a kept script are never cleaned. A
                    ' self-closed "<script/>" ends at its own '>'; otherwise i1 is the last '>' of
                    ' "</script>", eight past the match start.
                    i1 = s.IndexOf(">"c, i + 7)
                    If i1 > 0 AndAlso s(i1 - 1) = "/"c Then
                    Else
                        i1 = s.IndexOf("</script>", i + 7, StringComparison.OrdinalIgnoreCase) + 8
                    End If
                    If Not deleting AndAlso CutScripts.GetValueOrDefault() Then
                        RemoveScript(i, i1)
                    End If
                ElseIf (y = "s"c OrElse y = "S"c) AndAlso (s(i + 2) = "t"c OrElse s(i + 2) = "T"c) AndAlso (s(i + 3) = "y"c OrElse s(i + 3) = "Y"c) AndAlso (s(i + 4) = "l"c OrElse s(i + 4) = "L"c) AndAlso (s(i + 5) = "e"c OrElse s(i + 5) = "E"c) Then
                    ' Same handling for style: i1 lands on the last '>' of "</style>", seven past
                    ' the match start.
                    i1 = s.IndexOf(">"c, i + 6)
                    If i1 > 0 AndAlso s(i1 - 1) = "/"c Then
                    Else
                        i1 = s.IndexOf("</style>", i + 6, StringComparison.OrdinalIgnoreCase) + 7
                    End If
                    If Not deleting AndAlso CutStyles.GetValueOrDefault() Then
                        RemoveStyle(i, i1)
                    End If
                Else
                    ' Any other opening tag, including doctype and other '<!' forms.
                    i1 = s.IndexOf(">"c, i)

                    ' The name ends at the first space or line break before '>', or else at '>'
                    ' with a trailing '/' dropped. Example: "<br/>" gives "br", and "<img src=x>"
                    ' gives "img" with i0 at the space.
                    Dim i0 As Integer = s.IndexOfAny({" "c, Chr(13), Chr(10)}, i)
                    If i0 > 0 AndAlso i0 < i1 Then
                        tag = s.Substring(i + 1, i0 - i - 1)
                    Else
                        tag = s.Substring(i + 1, i1 - i - 1 - If(s(i1 - 1) = "/"c, 1, 0))
                    End If
                    ' True when no matching end tag is expected: the tag is self-closed or has a
                    ' SingleTags name.
                    Dim closingTag As Boolean = s(i1 - 1) = "/"c OrElse SingleTags.Contains(tag)
                    If deleting Then
                        If Not closingTag Then
                            ' Inside a deleted element, only tags that will be closed raise the
                            ' nesting depth.
                            stack.Add(tag)
                        End If
                    Else
                        ' Exact names ignore case; prefixes are matched case-sensitively.
                        If RemoveTags.Contains(tag) Then
                            deleting = True
                        ElseIf RemoveTagPrefixes.Count > 0 Then
                            For Each prefix As String In RemoveTagPrefixes
                                If tag.StartsWith(prefix, StringComparison.Ordinal) Then
                                    deleting = True
                                    Exit For
                                End If
                            Next
                        End If

                        If Not deleting AndAlso i2 > 0 Then
                            ' The remembered id position is behind the scan, so look for the next
                            ' one after this '<'.
                            If i2 < i Then
                                i2 = FindIdIndex(i)
                            End If
                            ' The id lies inside this tag. Its value is looked up in the local
                            ' copy; a hit starts deletion and uses that id up.
                            If i2 > 0 AndAlso i2 < i1 Then
                                Dim className As String = GetIdValue(i2)
                                deleting = ids.Remove(className)
                                ' No ids are left to find, so id searching stops for the rest of
                                ' the page.
                                If ids.Count = 0 Then
                                    i2 = -1
                                End If
                            End If
                        End If

                        ' A meta tag chosen for removal is kept when it declares the encoding,
                        ' either through http-equiv with content-type or through a charset
                        ' attribute. The name check is case-sensitive. Positions greater than 0
                        ' suffice because index 0 of the slice is '<'.
                        If deleting AndAlso KeepContentTypeTag AndAlso String.Equals(tag, "meta", StringComparison.Ordinal) Then
                            Dim html As String = s.Substring(i, i1 - i)
                            If (html.IndexOf("http-equiv", StringComparison.OrdinalIgnoreCase) > 0 AndAlso html.IndexOf("content-type", StringComparison.OrdinalIgnoreCase) > 0) OrElse html.IndexOf("charset") > 0 Then
                                deleting = False
                            End If
                        End If

                        If deleting Then
                            ' A tag without an end tag is removed alone and deletion ends at once;
                            ' otherwise deletion runs until the stack empties at its closer.
                            If closingTag Then
                                RemoveTag(i, i1)
                                deleting = False
                            Else
                                stack.Add(tag)

                                deletingStartIndex = i ' store an index of the opening tag
                            End If
                        Else
                            ' Break before block tags; clearing the list means closers of earlier
                            ' elements will get their own line.
                            If NewLineTags.Contains(tag) Then
                                AdjustTagNewLine(i)
                                autoCorrectTags.Clear()
                            End If
                            If Not closingTag Then
                                ' Expected closer, e.g. "/p", so a matching end tag on the same
                                ' line is left in place.
                                autoCorrectTags.Add("/" & tag)
                            End If
                            ' Only tags with whitespace after the name have attributes or spacing
                            ' to clean.
                            If i0 > 0 AndAlso i0 < i1 Then
                                CleanTag(i0, i1)
                            End If
                        End If
                    End If
                End If

                ' Resumes after the construct's '>', which skips everything inside comments,
                ' scripts, styles and deleted elements.
                i = s.IndexOf("<"c, i1)
            End While
            Return sb.ToString
        End Function
        ''' <summary>
        ''' Returns True for a P when the last list entry is "/LI" or "/TD", or for a DIV when it is
        ''' "/LI", "/TD" or "/DIV", compared case-insensitively. Only the last entry is checked, and
        ''' an empty list gives False.
        ''' </summary>
        Private Shared Function SkipNewLine(inlineTags As IList(Of String), tag As String) As Boolean
            If inlineTags.Count = 0 Then
                Return False
            End If
            Select Case tag.ToUpperInvariant
                Case "P"
                    Dim lastTag As String = inlineTags(inlineTags.Count - 1).ToUpperInvariant
                    If lastTag = "/LI" OrElse lastTag = "/TD" Then
                        Return True
                    End If
                Case "DIV"
                    Dim lastTag As String = inlineTags(inlineTags.Count - 1).ToUpperInvariant
                    If lastTag = "/LI" OrElse lastTag = "/TD" OrElse lastTag = "/DIV" Then
                        Return True
                    End If
            End Select
            Return False
        End Function
        ''' <summary>
        ''' Finds the next "id=" after index that is preceded by a space, tab or line break, so
        ''' names such as data-id= or uid= are skipped. Returns -1 when none remains; a match at
        ''' position 0 is never returned.
        ''' </summary>
        Private Function FindIdIndex(index As Integer) As Integer
            index = s.IndexOf("id=", index + 1, StringComparison.Ordinal)
            While index > 0
                Select Case s(index - 1)
                    Case Chr(9), Chr(10), Chr(13), " "c
                        Return index
                End Select
                index = s.IndexOf("id=", index + 3, StringComparison.Ordinal)
            End While
            Return index
        End Function
        ''' <summary>
        ''' Reads the value after the "id=" at index, skipping whitespace first. A leading quote is
        ''' excluded and ends the value when met again; the value also ends at whitespace or '&gt;'.
        ''' Example: id= 'menu' gives menu.
        ''' </summary>
        Private Function GetIdValue(index As Integer) As String
            index += 3
            While index < s.Length
                Select Case s(index)
                    Case Chr(9), Chr(10), Chr(13), " "c
                        index += 1
                    Case Else
                        Exit While
                End Select
            End While
            Dim startIndex As Integer = index
            Dim q As Char = s(index)
            If q = """"c OrElse q = "'"c Then
                startIndex += 1
            Else
                ' Unquoted value: q becomes the null character, so only whitespace or '>' ends the
                ' value.
                q = Nothing
            End If
            index += 1
            While index < s.Length
                Dim c As Char = s(index)
                If c = " "c OrElse c = Chr(13) OrElse c = Chr(10) OrElse c = Chr(9) OrElse c = ">"c OrElse c = q Then
                    Exit While
                End If
                index += 1
            End While
            Return s.Substring(startIndex, index - startIndex)
        End Function
        ''' <summary>
        ''' Copies the first line break in the page: LF first gives LF, CR followed by LF gives
        ''' CRLF, and a lone CR gives CR. A page with no line break gets LF.
        ''' </summary>
        Private Sub DetectNewLine()
            Dim index As Integer = s.IndexOfAny({Chr(13), Chr(10)})
            If index < 0 Then
                NewLine = vbLf
            ElseIf s(index) = Chr(10) Then
                NewLine = vbLf
            ElseIf index + 1 < s.Length AndAlso s(index + 1) = Chr(10) Then
                NewLine = vbCrLf
            Else
                NewLine = vbCr
            End If
        End Sub
        ''' <summary>
        ''' Inserts a new line before the tag
        ''' </summary>
        ''' <param name="startIndex">An offset of a start tag in the source string which begins a new line.</param>
        Private Sub AdjustTagNewLine(startIndex As Integer)
            ' Inserting lengthens sb, so Offset falls by the break length. Example: with CRLF,
            ' Offset becomes -2 after one insertion, and source index 30 then maps to builder
            ' index 32.
            sb.Insert(startIndex - Offset, NewLine)
            Offset -= NewLine.Length
        End Sub
        ''' <summary>
        ''' endIndex is inclusive, so a construct from 10 to 20 removes 11 characters; all four
        ''' Remove helpers share this arithmetic.
        ''' </summary>
        Private Sub RemoveComment(startIndex As Integer, endIndex As Integer)
            Remove(startIndex - Offset, endIndex - startIndex + 1)
        End Sub
        Private Sub RemoveScript(startIndex As Integer, endIndex As Integer)
            Remove(startIndex - Offset, endIndex - startIndex + 1)
        End Sub
        Private Sub RemoveStyle(startIndex As Integer, endIndex As Integer)
            Remove(startIndex - Offset, endIndex - startIndex + 1)
        End Sub
        Private Sub RemoveTag(startIndex As Integer, endIndex As Integer)
            Remove(startIndex - Offset, endIndex - startIndex + 1)
        End Sub
        ''' <summary>
        ''' Removes white spaces but one before and one after
        ''' </summary>
        ''' <param name="startIndex">Offset of the value start index</param>
        ''' <param name="endIndex">Offset of the tag which follows the value</param>
        Private Sub CleanValue(startIndex As Integer, endIndex As Integer)
            ' Maps source indexes into sb; endIndex is the last text character before the next
            ' '<'.
            startIndex -= Offset
            endIndex -= Offset
            Dim i As Integer = startIndex
            ' Leading whitespace shrinks to one space, or vanishes if it was the whole text.
            ' Example: a line break plus two spaces between two tags is removed entirely.
            If IsWhiteSpace(sb(i)) Then
                RemoveSpacesAfter(i, endIndex)
                If endIndex = i Then
                    Remove(i, 1)
                Else
                    sb(i) = " "c
                    i += 1
                End If
            End If
            ' Inside the text, each space or line break absorbs the whitespace after it, and line
            ' breaks become spaces. Example: "  a", CR, LF, "  b" becomes " a b". A tab is kept
            ' unless it follows a space or line break.
            While i <= endIndex
                If sb(i) = " "c Then
                    RemoveSpacesAfter(i, endIndex)
                ElseIf sb(i) = Chr(13) OrElse sb(i) = Chr(10) Then
                    sb(i) = " "c
                    RemoveSpacesAfter(i, endIndex)
                End If
                i += 1
            End While
        End Sub
        ''' <summary>
        ''' Collapses whitespace inside a tag, from the first whitespace after its name (startIndex)
        ''' to its '&gt;' (endIndex). It also removes the name, '=' and value of each attribute that
        ''' IsDeletedAttribute selects. endIndex is lowered after each removal so it keeps pointing
        ''' at '&gt;'. Example: &lt;div style="x"  id=a&gt; becomes &lt;div id=a&gt;.
        ''' </summary>
        Private Sub CleanTag(startIndex As Integer, endIndex As Integer)
            startIndex -= Offset
            endIndex -= Offset
            Dim i As Integer = startIndex
            RemoveSpaces(startIndex, endIndex)
            i += 1 ' for RemoveSpaces
            ' Only whitespace came before '>', so the remaining space is dropped and "<br >"
            ' becomes "<br>"; before "/>" the space stays.
            If sb(i) = ">"c Then
                Remove(i - 1, 1)
            ElseIf sb(i) = "/"c Then
            Else
                Dim attr As String
                Dim nameStartIndex As Integer = i
                While i < endIndex
                    Select Case sb(i)
                        ' Attribute with a value: its name runs from nameStartIndex to '='. Kept
                        ' attributes lose the whitespace after '='; deleted ones only skip it,
                        ' because it is removed with them.
                        Case "="c
                            attr = sb.ToString(nameStartIndex, i - nameStartIndex)
                            Dim deleteAttr As Boolean = IsDeletedAttribute(attr)
                            If deleteAttr Then
                                MoveToNonSpace(i) ' start of an attribute
                            Else
                                RemoveSpacesAfter(i, endIndex) ' end of an attribute
                                i += 1 ' start of an attribute
                            End If
                            Select Case sb(i)
                                ' Quoted value: moves to the closing quote, then on to the next
                                ' whitespace or '>'.
                                Case """"c, "'"c
                                    Dim q As Char = sb(i)
                                    i += 1
                                    While sb(i) <> q AndAlso i < endIndex
                                        i += 1
                                    End While
                                    While sb(i) <> " "c AndAlso sb(i) <> ">"c AndAlso sb(i) <> Chr(13) AndAlso sb(i) <> Chr(10) AndAlso i < endIndex
                                        i += 1
                                    End While
                                Case Else
                                    While sb(i) <> " "c AndAlso sb(i) <> ">"c AndAlso sb(i) <> Chr(13) AndAlso sb(i) <> Chr(10) AndAlso i < endIndex
                                        i += 1
                                    End While
                                    ' Turns a line break after an unquoted value into a space.
                                    If i < endIndex Then sb(i) = " "c
                            End Select
                            ' Removes name, '=' and value but not the separator before them. i
                            ' steps back onto that separator, so RemoveSpaces below merges the
                            ' whitespace on both sides.
                            If deleteAttr Then
                                Dim count As Integer = i - nameStartIndex
                                Remove(nameStartIndex, count)
                                endIndex -= count
                                i = nameStartIndex - 1
                            ElseIf i = endIndex Then
                                Exit While
                            End If
                            RemoveSpaces(i, endIndex)
                            i += 1
                            nameStartIndex = i
                            Continue While
                        ' Whitespace: if '=' follows, the space in "name =value" is removed and
                        ' the loop rereads the '='. Otherwise the name just read was an attribute
                        ' without a value and is tested for deletion the same way.
                        Case Chr(10), Chr(13), " "c
                            RemoveSpaces(i, endIndex)
                            If sb(i + 1) = "="c Then
                                Remove(i, 1)
                                endIndex -= 1
                                Continue While
                            Else
                                attr = sb.ToString(nameStartIndex, i - nameStartIndex)
                                Dim deleteAttr As Boolean = IsDeletedAttribute(attr)
                                If deleteAttr Then
                                    Dim count As Integer = i - nameStartIndex
                                    Remove(nameStartIndex, count)
                                    endIndex -= count
                                    i = nameStartIndex - 1
                                End If
                                nameStartIndex = i + 1
                            End If
                    End Select
                    i += 1
                End While

                ' Drops a single space left before '>' after a removal at the end of the tag.
                If sb(endIndex - 1) = " "c Then
                    Remove(endIndex - 1, 1)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Exact names ignore case; prefixes, e.g. 'on' for onclick, are matched case-sensitively.
        ''' An empty name is never deleted.
        ''' </summary>
        Private Shared Function IsDeletedAttribute(name As String) As Boolean
            If String.IsNullOrEmpty(name) Then
                Return False
            End If
            If RemoveAttributes.Contains(name) Then
                Return True
            End If
            For Each prefix As String In RemoveAttributePrefixes
                If name.StartsWith(prefix, StringComparison.Ordinal) Then
                    Return True
                End If
            Next
            Return False
        End Function
        Private Shared Function IsWhiteSpace(ch As Char) As Boolean
            Return ch = " "c OrElse ch = Chr(13) OrElse ch = Chr(10) OrElse ch = Chr(9)
        End Function
        ''' <summary>
        ''' Like RemoveSpacesAfter, but also turns a line break at startIndex into a space; a tab
        ''' there is kept.
        ''' </summary>
        Private Sub RemoveSpaces(startIndex As Integer, ByRef endIndex As Integer)
            RemoveSpacesAfter(startIndex, endIndex)
            If sb(startIndex) = Chr(13) OrElse sb(startIndex) = Chr(10) Then
                sb(startIndex) = " "c
            End If
        End Sub
        ''' <summary>
        ''' Removes the whitespace run right after startIndex, stopping at the first other character
        ''' rather than at endIndex. endIndex is reduced by the count, so the caller's bound still
        ''' marks the same character.
        ''' </summary>
        Private Sub RemoveSpacesAfter(startIndex As Integer, ByRef endIndex As Integer)
            Dim i As Integer = startIndex + 1
            Dim ch As Char = sb(i)
            While IsWhiteSpace(ch)
                i += 1
                ch = sb(i)
            End While
            Dim count As Integer = i - startIndex - 1
            If count > 0 Then
                Remove(startIndex + 1, count)
                endIndex -= count
            End If
        End Sub
        ''' <summary>
        ''' Advances index to the first non-whitespace character after it, without editing sb.
        ''' </summary>
        Private Sub MoveToNonSpace(ByRef index As Integer)
            index += 1
            Dim ch As Char = sb(index)
            While IsWhiteSpace(ch)
                index += 1
                ch = sb(index)
            End While
        End Sub
        ''' <summary>
        ''' Every deletion from sb passes through here, so Offset stays equal to the net characters
        ''' removed and later source-to-builder mapping stays right.
        ''' </summary>
        Private Sub Remove(index As Integer, count As Integer)
            sb.Remove(index, count)
            Offset += count
        End Sub
    End Class
End Namespace
