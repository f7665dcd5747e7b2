' Adapts the shared conversions for pivot-table cells: intervals become hour-based text, and
' dictionary and list values become Nothing. All other types keep the base behaviour.
Imports System.Globalization

Namespace Data.DbCore
  Friend Class DbDataReaderPivotTableFunctions
    Inherits DbDataReaderAdaptiveFunctions

    Friend Overrides Function GetValue(value As TimeSpan, context As IDbReaderColumnContext) As Object
      ' Hours are not wrapped into days: 1 day 2:03:04 gives TotalHours 26.05 and so "26:03:04",
      ' while 5:03:04 gives "05:03:04".
      If value.TotalHours >= 24 Then
        Return String.Format(CultureInfo.InvariantCulture, "{0}:{1:mm}:{1:ss}", CInt(Math.Truncate(value.TotalHours)), value)
      Else
        Return value.ToString("hh':'mm':'ss", CultureInfo.InvariantCulture)
      End If
    End Function
    Friend Overrides Function GetDictionaryValue(value As Object, context As IDbReaderColumnContext) As Object
      ' Cannot be stored in a cell:
      Return Nothing
    End Function
    Friend Overrides Function GetListValue(value As Object, context As IDbReaderColumnContext) As Object
      ' Cannot be stored in a cell:
      Return Nothing
    End Function
  End Class
End Namespace
