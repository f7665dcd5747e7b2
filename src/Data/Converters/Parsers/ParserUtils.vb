' Helpers shared by the parsers: reading typed settings from a parameter dictionary into a parser,
' working out the next page URL from common paging query parameters, and a quick test that a
' string starts with an http or https scheme. GetNextPageUrl uses GetIndexOfAny to find the
' page-size and offset parameters. SetParserValues hands each setting to a SetParserValue
' overload. The Integer and Boolean overloads go through their nullable forms, so a missing or
' unparseable entry leaves the current value as it was.
Imports System.Globalization

Namespace Data.Converters.Parsers

    Friend NotInheritable Class ParserUtils
        Private Sub New()
            ' static methods
        End Sub

        ''' <summary>
        ''' Returns the position of the first name in the list that occurs at or after startIndex,
        ''' ignoring case. List order decides the result, not position in the string: if both
        ''' "$start=" and "$skip=" occur, "$start=" wins even when "$skip=" comes first.
        ''' </summary>
        Private Shared Function GetIndexOfAny(ByVal s As String, ByVal values As String(), ByVal startIndex As Integer) As Integer

            For i As Integer = 0 To values.Length - 1
                Dim index As Integer = s.IndexOf(values(i), startIndex, StringComparison.OrdinalIgnoreCase)
                If index >= 0 Then
                    Return index
                End If
            Next
            Return -1

        End Function

        ''' <summary>
        ''' Gets the next page for a URL based on popular http paging parameters.
        ''' </summary>
        ''' <param name="url">URL to calculate the next paging URL</param>
        ''' <returns>The next paging URL or Nothing if has not recognized paging parameters.</returns>
        Public Shared Function GetNextPageUrl(ByVal url As String) As String

            If String.IsNullOrEmpty(url) Then Return Nothing

            ' Only the text after "?" is searched, so a matching name in the path is ignored.
            Dim i As Integer = url.IndexOf("?"c)
            If i < 0 Then Return Nothing

            ' The first list holds page-size or range-end names, the second offset or range-start
            ' names; both kinds must be present or Nothing is returned.
            Dim start As String() = {"$limit=", "$top=", "max-results=", "toIndex="}
            Dim length As String() = {"$start=", "$offset=", "$skip=", "start-index=", "fromIndex="}

            ' We assume here that number of rows per page is first
            Dim j = GetIndexOfAny(url, start, i)
            If j < 0 Then Return Nothing

            Dim k As Integer = GetIndexOfAny(url, length, i)
            If k < 0 Then Return Nothing

            ' 1st = numberOfRows, 2nd = startIndex
            Dim l As Integer = url.IndexOf("="c, j)
            Dim m As Integer = url.IndexOf("&"c, l)
            If m = -1 Then m = url.Length

            ' The positions of the size value are saved because l and m are reused for the offset
            ' value, and the toIndex branch needs both ranges.
            Dim toL As Integer = l
            Dim toM As Integer = m
            Dim numberOfRows As Integer = 0

            ' A value that is not an integer, such as the empty one in "?$top=&$skip=0", gives
            ' Nothing rather than a guessed URL.
            If Not Integer.TryParse(url.Substring(l + 1, m - l - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, numberOfRows) Then
                Return Nothing
            End If

            l = url.IndexOf("="c, k)
            m = url.IndexOf("&"c, l)
            If m = -1 Then m = url.Length

            Dim startIndex As Integer = 0

            If Not Integer.TryParse(url.Substring(l + 1, m - l - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, startIndex) Then
                Return Nothing
            End If

            ' With a fromIndex/toIndex pair both ends move on by the range size, so
            ' "?fromIndex=0&toIndex=50" becomes "?fromIndex=50&toIndex=100".
            If String.Compare(url, j, "toIndex=", 0, "toIndex=".Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim size As Integer = numberOfRows - startIndex
                Dim newFrom As String = numberOfRows.ToString("G", CultureInfo.InvariantCulture)
                Dim newTo As String = (numberOfRows + size).ToString("G", CultureInfo.InvariantCulture)
                ' The value that sits later in the URL is replaced first, so the positions of the
                ' earlier value stay valid while its text is rewritten.
                If toL > l Then
                    Return url.Remove(toL + 1, toM - toL - 1).Insert(toL + 1, newTo).Remove(l + 1, m - l - 1).Insert(l + 1, newFrom)
                End If
                Return url.Remove(l + 1, m - l - 1).Insert(l + 1, newFrom).Remove(toL + 1, toM - toL - 1).Insert(toL + 1, newTo)
            End If

            ' For example, "?$top=10&$skip=20" gives a startIndex of 30, and the URL becomes
            ' "?$top=10&$skip=30".
            startIndex += numberOfRows

            ' Sets the new start index
            Dim replacement As String = startIndex.ToString("G", CultureInfo.InvariantCulture)
            Return url.Remove(l + 1, m - l - 1).Insert(l + 1, replacement)

        End Function

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object),
                                       ByVal name As String, ByRef value As String)
            Dim val As Object = Nothing
            ' A missing key or a Nothing entry leaves value unchanged.
            If Not parserParameters.TryGetValue(name, val) OrElse val Is Nothing Then Return
            value = CStr(val)
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object),
                                       ByVal name As String, ByRef value As Integer)
            Dim v As Integer?
            ' A missing entry, or text that is not a number, leaves v as Nothing, so value keeps
            ' its prior setting.
            SetParserValue(parserParameters, name, v)
            If v IsNot Nothing Then value = v.Value
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object),
                                       ByVal name As String, ByRef value As Integer?)
            Dim val As Object = Nothing
            If Not parserParameters.TryGetValue(name, val) OrElse val Is Nothing Then Return
            If TypeOf val Is Integer Then
                value = DirectCast(val, Integer)
                Return
            Else
                Dim i As Integer
                ' Other types are converted to text and parsed with invariant culture, so "42" is
                ' taken, while "4.2" or "abc" is ignored without error.
                If Integer.TryParse(CStr(val), NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                    value = i
                End If
            End If
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object),
                                       ByVal name As String, ByRef value As Boolean)
            Dim v As Boolean?
            SetParserValue(parserParameters, name, v)
            If v IsNot Nothing Then value = v.Value
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object),
                                       ByVal name As String, ByRef value As Boolean?)
            Dim val As Object = Nothing
            If Not parserParameters.TryGetValue(name, val) OrElse val Is Nothing Then Return
            If TypeOf val Is Boolean Then
                value = DirectCast(val, Boolean)
                Return
            End If
            ' Integer entries count as True when non-zero, so 0 gives False and 5 gives True. Any
            ' other value must parse as "True" or "False" text, ignoring case.
            If TypeOf val Is Integer Then
                value = DirectCast(val, Integer) <> 0
                Return
            End If
            Dim i As Boolean
            If Boolean.TryParse(CStr(val), i) Then
                value = i
            End If
        End Sub

        ''' <summary>
        ''' Sets common parser values, taking them from the parameters dictionary.
        ''' </summary>
        ''' <param name="parserParameters">Parsing parameters values.</param>
        ''' <param name="parser">Parser to set its values.</param>
        Friend Shared Sub SetParserValues(ByVal parserParameters As IDictionary(Of String, Object), ByVal parser As IParser)

            ' FirstRow is set to 1 before the null check, so it gets this default even with no
            ' parameters and changes only when a valid "FirstRow" entry is present.
            parser.FirstRow = 1

            If parserParameters Is Nothing Then Return

            ' Visual Basic copies a property passed ByRef back after the call, so each property
            ' ends with either the parsed value or its earlier value.
            SetParserValue(parserParameters, "AddRowNum", parser.AddRowNum)
            SetParserValue(parserParameters, "RowNumBase", parser.RowNumBase)
            SetParserValue(parserParameters, "HasRowNum", parser.HasRowNum)
            SetParserValue(parserParameters, "FirstRow", parser.FirstRow)
            SetParserValue(parserParameters, "FirstRowHasNames", parser.FirstRowHasNames)

        End Sub


        Friend Shared Function IsUrl(ByVal value As String) As Boolean

            If String.IsNullOrEmpty(value) OrElse value.Length < 15 Then Return False

            If value(6) <> "/"c OrElse
                value(0) <> "h"c OrElse value(1) <> "t"c OrElse value(2) <> "t"c OrElse
                value(3) <> "p"c Then Return False

            If value(4) = "s"c Then
                Return value(5) = ":"c AndAlso value(7) = "/"c
            Else
                Return value(4) = ":"c AndAlso value(5) = "/"c
            End If

        End Function


    End Class

End Namespace
