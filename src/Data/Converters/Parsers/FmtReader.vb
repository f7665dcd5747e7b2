' Parses a text format file into a list of FmtField records. The constructor reads each line from
' the third on, and ReadLine splits every non-blank trimmed line into eight tokens in a fixed
' order, from number to collation. ReadField moves one position through the line across those
' calls, returning a token and skipping the spaces after it.
Namespace Data.Converters.Parsers
Friend Class FmtReader
    Friend ReadOnly Property Fields As New List(Of FmtField)

    Private Shared Sub ReadField(ByVal s As String, ByRef position As Integer, ByRef value As String)
        ' Past the end, value is left as it was, so a line with fewer than eight tokens leaves the
        ' later FmtField members untouched.
        If (position >= s.Length) Then
            Return
        End If
        Dim ind As Integer
        If (s(position) = """"c) Then
            ind = s.IndexOf(""""c, position + 1)
            ' A quote preceded by an odd number of backslashes is escaped, so the search goes on. The returned
            ' value keeps both enclosing quotes.
            While ind > 0 AndAlso IsEscaped(s, ind)
                ind = s.IndexOf(""""c, ind + 1)
            End While
            ' With no closing quote the token runs to the end of the line; for "ab at position 0,
            ' ind becomes 2 and then 3, so the token is "ab.
            If ind < 0 Then
                ind = s.Length - 1
            End If
            ind += 1
        Else
            ind = s.IndexOf(" "c, position + 1)
            If ind < 0 Then
                ind = s.Length
            End If
        End If
        value = s.Substring(position, ind - position)
        position = ind + 1
        While position < s.Length AndAlso s(position) = " "c
            position += 1
        End While
    End Sub

    ''' <summary>
    ''' Counts the backslashes directly before ind, so in \\" the count is 2, which is even, and the
    ''' quote still closes the token.
    ''' </summary>
    Private Shared Function IsEscaped(ByVal s As String, ByVal ind As Integer) As Boolean
        Dim count As Integer = 0
        Dim i As Integer = ind - 1
        While i >= 0 AndAlso s(i) = "\"c
            count += 1
            i -= 1
        End While
        Return (count Mod 2) = 1
    End Function

    Private Sub ReadLine(ByVal s As String)
        Dim position As Integer = 0
        Dim result As New FmtField
        ReadField(s, position, result.Number)
        ReadField(s, position, result.DataType)
        ReadField(s, position, result.F)
        ReadField(s, position, result.Size)
        ReadField(s, position, result.Separator)
        ReadField(s, position, result.Order)
        ReadField(s, position, result.Name)
        ReadField(s, position, result.Collation)
        Fields.Add(result)
    End Sub

    Friend Sub New(ByVal fileName As String, ByVal inputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            Return
        End If
        If Not IO.File.Exists(fileName) Then
            Throw New ArgumentException(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                      "File {0} not exists",
                                                      fileName))
        Else
            Dim Data As IList(Of String) = IO.File.ReadAllLines(fileName, If(inputEncoding, System.Text.Encoding.Default))
            ' The first two lines are skipped; MakeCsvFmt and MakeFixedFmt write the version and
            ' then the field count there.
            For i As Integer = 2 To Data.Count - 1
                If Not String.IsNullOrEmpty(Data(i).Trim()) Then
                    ReadLine(Data(i).Trim())
                End If
            Next
        End If
    End Sub
End Class
End Namespace
