Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Galtario.Helpers

Namespace Data.Converters.Parsers.JSON

    ''' <summary>
    ''' Formats and links that the generic JSON walk does not handle.
    ''' </summary>
    Friend NotInheritable Class ParserJsonSpecial

        ''' <summary>
        ''' A bare M/D/YYYY value, as JsonHelper.PrepareContent writes for {y:YYYY,m:M,d:D} objects.
        ''' Quoted text never matches, as a quote stands between the separator and the digits.
        ''' </summary>
        Private Shared ReadOnly BareDate As New Regex("[:,\[]\s*\d\d?/\d\d?/\d{4}\s*[,\]}]")

        Private Sub New()
            ' static methods
        End Sub

        ''' <summary>
        ''' Turns the M/D/YYYY texts of the rows after startRow into dates when the prepared text
        ''' holds such bare values.
        ''' </summary>
        Friend Shared Sub ChangeSpecialFormats(text As String, arr As Object(,), startRow As Integer)
            If Not BareDate.IsMatch(text) Then
                Return
            End If
            For r As Integer = startRow + 1 To arr.GetUpperBound(1)
                For c As Integer = 0 To arr.GetUpperBound(0)
                    Dim s As String = TryCast(arr(c, r), String)
                    Dim d As Date
                    If s IsNot Nothing AndAlso Date.TryParseExact(s, "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                        arr(c, r) = d
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Gets the next page URL from a property of the response whose name contains "nextLink" or
        ''' ends with "__next". Only objects reached without passing through a list are searched,
        ''' nearest to the top first, so the links of the records are never taken. A relative link
        ''' is resolved against url.
        ''' </summary>
        ''' <returns>The URL, or Nothing when there is no such property.</returns>
        Friend Shared Function GetNextUrl(text As String, url As String) As String
            Dim objects As New Queue(Of IDictionary(Of String, Object))
            Dim root As IDictionary(Of String, Object) = TryCast(JsonHelper.ParseJsonRaw(text), IDictionary(Of String, Object))
            If root IsNot Nothing Then
                objects.Enqueue(root)
            End If
            While objects.Count > 0
                For Each de As KeyValuePair(Of String, Object) In objects.Dequeue()
                    Dim child As IDictionary(Of String, Object) = TryCast(de.Value, IDictionary(Of String, Object))
                    If child IsNot Nothing Then
                        objects.Enqueue(child)
                        Continue For
                    End If
                    If de.Key.IndexOf("nextLink", StringComparison.Ordinal) < 0 AndAlso
                        Not de.Key.EndsWith("__next", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    Dim link As String = GetStringValue(de.Value)
                    If String.IsNullOrEmpty(link) Then
                        Continue For
                    End If
                    If Not ParserUtils.IsUrl(link) AndAlso ParserUtils.IsUrl(url) Then
                        link = New Uri(New Uri(url), link).AbsoluteUri
                    End If
                    Return link
                Next
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the text of a raw JSON value (JsonHelper.ParseJsonRaw): a quoted string loses its
        ''' quotes and escapes, other values stay as written. Nothing for a null, object or list.
        ''' </summary>
        Friend Shared Function GetStringValue(value As Object) As String
            Dim s As String = TryCast(value, String)
            If s IsNot Nothing AndAlso s.Length >= 2 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then
                Return JsonHelper.UnquoteValue(s.Substring(1, s.Length - 2))
            End If
            Return s
        End Function

    End Class

End Namespace
