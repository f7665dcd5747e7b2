' Builds one row's query text from a current and a loaded data array, each with its own row index,
' under a Culture and an InverseArray setting.
Imports System.Globalization

Namespace Data.QueryBuilders

Friend Interface IDbQueryBuilderRow

    Property InverseArray As Boolean

    Property Culture As CultureInfo

    Function Query(
                ByVal tableData As Object(,),
                ByVal tableRow As Integer,
                ByVal loadedData As Object(,),
                ByVal loadedRow As Integer,
                ByVal row As Integer) As String

End Interface

End Namespace
