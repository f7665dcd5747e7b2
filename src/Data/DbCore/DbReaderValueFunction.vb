Namespace Data.DbCore

''' <summary> Converts value from DbDataReader column </summary>
''' <param name="value">A raw value</param>
''' <param name="context">A reader column context</param>
''' <returns>An object result</returns>
Friend Delegate Function DbReaderValueFunction(
                    ByVal value As Object,
                    ByVal context As IDbReaderColumnContext) As Object

End Namespace
