Imports System.Net
Imports System.Text.RegularExpressions

Namespace Data.Converters.Parsers.HTML

    ''' <summary>
    ''' Finds the link to the next page of an HTML page.
    ''' </summary>
    Friend NotInheritable Class HtmlNextPage

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Captures the tag name and the raw attribute text of each opening a or link tag;
        ''' AttributeRegex then reads that text.
        ''' </summary>
        Private Shared ReadOnly LinkRegex As New Regex("<(?<tag>a|link)\b(?<attributes>[^>]*)>", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ''' <summary>
        ''' The lookbehind stops names such as data-href from matching; the three value forms
        ''' (double-quoted, single-quoted, bare) share one group name, so Groups("value") holds
        ''' whichever one matched.
        ''' </summary>
        Private Shared ReadOnly AttributeRegex As New Regex("(?<![\w-])(?<name>href|rel|title|aria-label)\s*=\s*(?:""(?<value>[^""]*)""|'(?<value>[^']*)'|(?<value>[^\s>]+))", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ''' <summary>
        ''' Strips inner markup so that anchor text such as &lt;span&gt;Next&lt;/span&gt; reads as
        ''' "Next".
        ''' </summary>
        Private Shared ReadOnly TagRegex As New Regex("<[^>]*>", RegexOptions.Compiled)

        ''' <summary>
        ''' Link texts, titles and labels taken for a next-page link, compared ignoring case.
        ''' </summary>
        Private Shared ReadOnly NextLabels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "next", "next page", "next >", "next ›", "next »", "›", "»", ">"
        }

        ''' <summary>
        ''' A link or anchor with rel="next" wins; otherwise the first anchor whose text, title or
        ''' aria-label reads as "next" is taken. The href is resolved against currentUrl. nextUrl
        ''' is Nothing when no usable link is found.
        ''' </summary>
        Friend Shared Sub GetNextLink(ByVal text As String, ByVal currentUrl As String, ByRef nextUrl As String)
            nextUrl = Nothing
            If String.IsNullOrEmpty(text) Then Return

            ' Holds the first labelled anchor but is used only after the loop, because a later
            ' rel="next" link still wins.
            Dim labelledLink As String = Nothing
            For Each m As Match In LinkRegex.Matches(text)
                Dim href As String = Nothing
                Dim rel As String = Nothing
                Dim labels As New List(Of String)
                For Each a As Match In AttributeRegex.Matches(m.Groups("attributes").Value)
                    Dim value As String = WebUtility.HtmlDecode(a.Groups("value").Value).Trim()
                    Select Case a.Groups("name").Value.ToLowerInvariant()
                        Case "href" : href = value
                        Case "rel" : rel = value
                        Case Else : labels.Add(value)
                    End Select
                Next
                ' Fragment-only and javascript: hrefs are dropped before either the rel test or
                ' the label test.
                If String.IsNullOrEmpty(href) OrElse href.StartsWith("#", StringComparison.Ordinal) OrElse
                   href.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' rel is a space-separated list, so rel="prev next" splits into "prev" and "next"
                ' and matches.
                If rel IsNot Nothing AndAlso Array.IndexOf(rel.ToLowerInvariant().Split(" "c), "next") >= 0 Then
                    nextUrl = GetAbsoluteUrl(href, currentUrl)
                    Return
                End If

                ' Only anchors have text to read, and once one labelled link is found, later
                ' anchors skip this work.
                If labelledLink Is Nothing AndAlso String.Equals(m.Groups("tag").Value, "a", StringComparison.OrdinalIgnoreCase) Then
                    Dim endIndex As Integer = text.IndexOf("</a", m.Index + m.Length, StringComparison.OrdinalIgnoreCase)
                    If endIndex > 0 Then
                        ' For <a href="p2">Next &raquo;</a>, inner is "Next &raquo;", which
                        ' decodes to "Next »" and matches a NextLabels entry.
                        Dim inner As String = TagRegex.Replace(text.Substring(m.Index + m.Length, endIndex - m.Index - m.Length), "")
                        ' &nbsp; decodes to U+00A0, so it is turned into a plain space that
                        ' NextLabels entries such as "next »" contain.
                        labels.Add(WebUtility.HtmlDecode(inner).Replace(ChrW(160), " "c).Trim())
                    End If
                    If labels.Exists(Function(label) NextLabels.Contains(label)) Then labelledLink = href
                End If
            Next

            If labelledLink IsNot Nothing Then nextUrl = GetAbsoluteUrl(labelledLink, currentUrl)
        End Sub

        Private Shared Function GetAbsoluteUrl(ByVal href As String, ByVal currentUrl As String) As String
            Dim baseUri As Uri = Nothing
            Dim result As Uri = Nothing
            ' A relative href such as "page2.html" on a base ending in "/list/page1.html" resolves
            ' to that folder's page2.html.
            If Uri.TryCreate(currentUrl, UriKind.Absolute, baseUri) AndAlso Uri.TryCreate(baseUri, href, result) Then Return result.AbsoluteUri
            ' Without an absolute currentUrl, only an absolute href can be used; otherwise Nothing
            ' reaches nextUrl.
            If Uri.TryCreate(href, UriKind.Absolute, result) Then Return result.AbsoluteUri
            Return Nothing
        End Function

    End Class

End Namespace
