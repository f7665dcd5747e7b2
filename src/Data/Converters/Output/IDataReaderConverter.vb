Imports Galtario.Data.DbCore

Namespace Data.Converters.Output

Friend Interface IDataReaderConverter

    Property ServerType As DbServerType

    ''' <summary>
    ''' Result is a settable string alongside the conversion methods.
    ''' </summary>
    Property Result As String

    Property DetectDatesInStrings As Boolean

    ''' <summary> Gets or sets Excel column types </summary>
    ''' <remarks> If null then default converter should be used </remarks>
    Property ColumnTypes As IDictionary(Of String, DbTypeEx)

    Sub SetOutputColumns(ByVal columns As IList(Of String), ByVal aliases As IList(Of String))

    Sub AddValues(ByVal values As IList(Of KeyValuePair(Of String, Object)))

    ''' <summary>
    ''' ConvertDataReader reads a DbDataReader. ConvertArray takes an array whose transposed flag
    ''' gives its orientation.
    ''' </summary>
    Sub ConvertDataReader(ByVal reader As Common.DbDataReader)

    Sub ConvertArray(ByVal data As Object(,), ByVal transposed As Boolean)

End Interface

End Namespace
