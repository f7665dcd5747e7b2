Imports System.Globalization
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
        ''' Items are filled by CoreParser.ExpandCurlyParameters, so JSON text such as {"a":1} is
        ''' left alone. Values go in as plain text: a date as yyyy-MM-dd, with HH:mm:ss when it has
        ''' a time, numbers in the invariant culture, Nothing as an empty string. A name missing
        ''' from values stays as written when skipAbsentValues is set, and otherwise takes its
        ''' default or nothing. Empty text gives Nothing, and a literal "{}" is dropped.
        ''' </summary>
        Friend Shared Function BuildQuery(text As String, values As IDictionary(Of String, Object), skipAbsentValues As Boolean) As String
            Return CoreParser.ExpandCurlyParameters(text, values, AddressOf GetTextValue, skipAbsentValues)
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
