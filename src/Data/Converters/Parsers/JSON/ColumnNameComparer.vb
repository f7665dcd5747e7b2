Namespace Data.Converters.Parsers.JSON

    ''' <summary>
    ''' Orders the output columns of price data: the other columns (symbol, date and so on) first,
    ''' by name, then the prices in the usual order open, high, low, close, volume, or Op, Hp, Lp,
    ''' Cp for the short names. Names are compared ignoring case.
    ''' </summary>
    Friend Class ColumnNameComparer
        Implements IComparer(Of String)

        Private Shared ReadOnly PriceColumns() As String = {"open", "high", "low", "close", "volume", "Op", "Hp", "Lp", "Cp"}

        Friend Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim result As Integer = GetRank(x).CompareTo(GetRank(y))
            If result <> 0 Then
                Return result
            End If
            Return String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
        End Function

        ' 0 for other columns, 1 and up for the price columns
        Private Shared Function GetRank(name As String) As Integer
            For i As Integer = 0 To PriceColumns.Length - 1
                If String.Equals(name, PriceColumns(i), StringComparison.OrdinalIgnoreCase) Then
                    Return i + 1
                End If
            Next
            Return 0
        End Function

    End Class

End Namespace
