Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Galtario.Data.SqlHelper.Core

Namespace Data.SqlHelper

    ''' <summary>
    ''' Fills "{name}" and "{name=default}" items in plain text, such as /Set, /Add and /PostData
    ''' values and output file names.
    ''' </summary>
    Friend NotInheritable Class TextParser

        Private Sub New()
            ' static methods
        End Sub

        ''' <summary>
        ''' Items are found with CoreParser.CurlyParameterRegex, so JSON text such as {"a":1} is
        ''' left alone. Values go in as plain text: a date as yyyy-MM-dd, with HH:mm:ss when it has
        ''' a time, numbers in the invariant culture, Nothing as an empty string. A name missing
        ''' from values stays as written when skipAbsentValues is set, and otherwise takes its
        ''' default or nothing.
        ''' </summary>
        Friend Shared Function BuildQuery(text As String, values As IDictionary(Of String, Object), skipAbsentValues As Boolean) As String
            If String.IsNullOrEmpty(text) OrElse text.IndexOf("{"c) < 0 Then Return text

            Return CoreParser.CurlyParameterRegex.Replace(text,
                Function(m As Match) As String
                    Dim value As Object = Nothing
                    If values IsNot Nothing AndAlso values.TryGetValue(m.Groups("name").Value, value) Then
                        Return GetTextValue(value)
                    ElseIf skipAbsentValues Then
                        Return m.Value
                    Else
                        Return m.Groups("value").Value
                    End If
                End Function)
        End Function

        Private Shared Function GetTextValue(value As Object) As String
            If value Is Nothing Then Return String.Empty
            If TypeOf value Is DateTime Then
                Dim dt As DateTime = CDate(value)
                If dt = dt.Date Then Return dt.ToString("yyyy'-'MM'-'dd", CultureInfo.InvariantCulture)
                Return dt.ToString("yyyy'-'MM'-'dd HH':'mm':'ss", CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
