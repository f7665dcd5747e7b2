Imports System.Globalization

Namespace Data.Converters.Parsers
Partial Friend NotInheritable Class DataCleaner

#Region "Convert an array column"
    ''' <summary>
    ''' Converts the data rows of a column, row 0 being the header, to numbers in place. A value
    ''' that does not convert stays as it is and makes the column StringType; a column of whole
    ''' numbers only becomes IntegerType.
    ''' </summary>
    Private Shared Sub ChangeToDouble(arr As Object(,), columnIndex As Integer,
                                      emptyValues As ISet(Of String), culture As CultureInfo,
                                      ByRef dataType As DataType)
        Dim hasDecimals As Boolean = False
        Dim converted As Boolean = True
        For row As Integer = 1 To arr.GetUpperBound(1)
            If Not ChangeToDouble(arr(columnIndex, row), emptyValues, culture, hasDecimals) Then converted = False
        Next
        If Not converted Then
            dataType = DataType.StringType
        ElseIf Not hasDecimals Then
            dataType = DataType.IntegerType
        End If
    End Sub

    ''' <summary>
    ''' Converts the data rows of a column to dates with dateFormat in place. A value that does
    ''' not convert stays as it is and makes the column StringType.
    ''' </summary>
    Private Shared Sub ChangeToDate(arr As Object(,), columnIndex As Integer,
                                    emptyValues As ISet(Of String),
                                    dateFormat As Tuple(Of CultureInfo, String),
                                    ByRef dataType As DataType)
        Dim converted As Boolean = True
        For row As Integer = 1 To arr.GetUpperBound(1)
            If Not ChangeToDate(arr(columnIndex, row), emptyValues, dateFormat) Then converted = False
        Next
        If Not converted Then dataType = DataType.StringType
    End Sub
#End Region

End Class
End Namespace
