Namespace Data.Converters.Parsers.JSON

    ''' <summary>
    ''' Finds a next page link given as a link object, the JSON form of
    ''' &lt;link rel="next" href="..."/&gt;: an object with "rel": "next" and "href" properties, in any order.
    ''' TestLink is fed the properties of one object at a time; Reset is called when an object ends.
    ''' </summary>
    Friend Class ParserJsonNextLink

        ''' <summary>The link found by the last TestLink or ParseJsonNextLink that returned True.</summary>
        Friend NextLink As String

        Private IsNextRel As Boolean
        Private Href As String

        ''' <summary>
        ''' Tests one property of the current object. Returns True when the object has both
        ''' "rel": "next" and a non-empty "href", and sets NextLink.
        ''' </summary>
        Friend Function TestLink(name As String, value As Object) As Boolean
            Dim s As String = ParserJsonSpecial.GetStringValue(value)
            If s Is Nothing Then
                Return False
            End If
            If String.Equals(name, "rel", StringComparison.OrdinalIgnoreCase) Then
                IsNextRel = String.Equals(s, "next", StringComparison.OrdinalIgnoreCase)
            ElseIf String.Equals(name, "href", StringComparison.OrdinalIgnoreCase) Then
                Href = s
            Else
                Return False
            End If
            If IsNextRel AndAlso Not String.IsNullOrEmpty(Href) Then
                NextLink = Href
                Return True
            End If
            Return False
        End Function

        ''' <summary>Forgets the properties seen in the object that has ended.</summary>
        Friend Sub Reset()
            IsNextRel = False
            Href = Nothing
        End Sub

        ''' <summary>
        ''' Walks a parsed JSON value (dictionaries, lists, raw values) and stops at the first link
        ''' object. The name is the property name of the value, or Nothing for the root or a list
        ''' element.
        ''' </summary>
        Friend Function ParseJsonNextLink(json As Object, name As String) As Boolean
            If name IsNot Nothing AndAlso TestLink(name, json) Then
                Return True
            End If
            Dim obj As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))
            If obj IsNot Nothing Then
                For Each de As KeyValuePair(Of String, Object) In obj
                    If ParseJsonNextLink(de.Value, de.Key) Then
                        Return True
                    End If
                Next
                Reset()
                Return False
            End If
            Dim list As IList(Of Object) = TryCast(json, IList(Of Object))
            If list IsNot Nothing Then
                For Each v As Object In list
                    If ParseJsonNextLink(v, Nothing) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

    End Class

End Namespace
