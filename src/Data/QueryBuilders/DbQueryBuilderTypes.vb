' Turns rows of a two-dimensional object array into SQL command text, and the rows' values into
' JSON. DbQueryBuilderTableProcedures hands each insert, update or delete to one of three row
' builders it is given. DbQueryBuilderTableSave builds its own command formats from the server and
' passes them to DbQueryBuilderRowTable together with its field list. DbQueryBuilderJsonHelper
' writes column lists and row values as JSON text and stores each parameter's encoded name in
' SqlName. DbQueryBuilderField adds per-column flags to a parameter, and the save builder uses
' three of those flags to decide on identity inserts and on dropping TOP(1).
Option Strict On
Option Explicit On

Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders
''' <summary>
''' Forwards every row query to one of three row builders. Inserts and deletes pass Nothing and 0 as
''' the second array and row, so each builder gets the same five-argument call.
''' </summary>
Friend Class DbQueryBuilderTableProcedures
    Inherits DbQueryBuilderTableBase

    Private ReadOnly InsertCommand As IDbQueryBuilderRow
    Private ReadOnly UpdateCommand As IDbQueryBuilderRow
    Private ReadOnly DeleteCommand As IDbQueryBuilderRow

    Public Sub New(server As DbServer, queryObject As String, insertProcedure As IDbQueryBuilderRow, updateProcedure As IDbQueryBuilderRow, deleteProcedure As IDbQueryBuilderRow, culture As Globalization.CultureInfo)
        MyBase.New(server, queryObject, culture)
        GetQuerySupported = True
        InsertCommand = insertProcedure
        UpdateCommand = updateProcedure
        DeleteCommand = deleteProcedure
    End Sub

    ''' <summary>
    ''' Reads from the first builder that is set, in the order insert, update, delete, and writes to
    ''' all builders that are set, so they keep the same orientation. With no builder set it reads
    ''' False.
    ''' </summary>
    Public Overrides Property InverseArray As Boolean
        Get
            If InsertCommand IsNot Nothing Then Return InsertCommand.InverseArray
            If UpdateCommand IsNot Nothing Then Return UpdateCommand.InverseArray
            If DeleteCommand IsNot Nothing Then Return DeleteCommand.InverseArray
            Return False
        End Get
        Set(value As Boolean)
            If InsertCommand IsNot Nothing Then InsertCommand.InverseArray = value
            If UpdateCommand IsNot Nothing Then UpdateCommand.InverseArray = value
            If DeleteCommand IsNot Nothing Then DeleteCommand.InverseArray = value
        End Set
    End Property

    Public Overrides Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String
        Return InsertCommand.Query(tableData, tableRow, Nothing, 0, row)
    End Function

    Public Overrides Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
        Return UpdateCommand.Query(tableData, tableRow, loadedData, loadedRow, row)
    End Function

    Public Overrides Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
        ' The loaded row takes the first-array slot here, because a delete has no new table
        ' values.
        Return DeleteCommand.Query(loadedData, loadedRow, Nothing, 0, row)
    End Function

End Class

''' <summary>
''' Builds insert, update and delete text from the server's row formats and a field list.
''' DbQueryBuilderRowTable.InitializeFields fills that list from the column maps and fixed values.
''' </summary>
Friend Class DbQueryBuilderTableSave
    Inherits DbQueryBuilderTableBase

    Private ReadOnly InsertCommandFormat As String
    Private ReadOnly UpdateCommandFormat As String
    Private ReadOnly DeleteCommandFormat As String
    Private ReadOnly Fields As New List(Of DbQueryBuilderField)
    Public Property InsertNulls As Boolean
    ''' <summary>
    ''' True only when the constructor was given a loaded-column map; GetDeleteQuery passes its
    ''' negation to the delete builder.
    ''' </summary>
    Private ReadOnly HasLoadedData As Boolean

    Public Sub New(server As DbServer, queryObject As String, tableFields As IEnumerable(Of IDbQueryBuilderField), fieldColumns As IDictionary(Of String, Integer), loadedFieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object), insertIdentity As Boolean, culture As Globalization.CultureInfo)
        MyBase.New(server, server.GetCanonicObject(queryObject), culture)
        If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
        If tableFields Is Nothing Then Throw New ArgumentNullException(NameOf(tableFields))
        If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))
        GetQuerySupported = True

        ' The server formats pass through FormatBatchCommand once here, so each later query call
        ' reuses the prepared text.
        InsertCommandFormat = DbServer.FormatBatchCommand(server.InsertRowFormat)
        UpdateCommandFormat = DbServer.FormatBatchCommand(server.UpdateRowFormat)
        DeleteCommandFormat = DbServer.FormatBatchCommand(server.DeleteRowFormat)
        HasLoadedData = (loadedFieldColumns IsNot Nothing)

        DbQueryBuilderRowTable.InitializeFields(server, tableFields, fieldColumns, loadedFieldColumns, values, insertIdentity, Fields)

        ' Only the first identity field counts. HasInsertIdentity is then set to whether that
        ' field is also an insert field, and it stays unchanged when insertIdentity is False or no
        ' identity field exists.
        If insertIdentity Then
            For Each field As DbQueryBuilderField In Fields
                If field.IsIdentity Then
                    HasInsertIdentity = field.IsInsertField
                    Exit For
                End If
            Next field
        End If

        ' A primary-key or identity field identifies the target row, so the literal " TOP(1)" is
        ' removed from the update and delete formats. The match is case-sensitive and needs the
        ' leading space, and the formats keep it when no such field exists.
        For Each f As DbQueryBuilderField In Fields
            If f.IsPrimaryKey OrElse f.IsIdentity Then
                UpdateCommandFormat = UpdateCommandFormat.Replace(" TOP(1)", "")
                DeleteCommandFormat = DeleteCommandFormat.Replace(" TOP(1)", "")
                Exit For
            End If
        Next f
    End Sub

    Public Overrides Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String
        Return DbQueryBuilderRowTable.BuildInsertQuery(tableData, tableRow, InverseArray, Culture, QueryObject, Fields, InsertCommandFormat, InsertNulls)
    End Function

    Public Overrides Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
        If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
        ' Both the insert and update formats are passed, so the update builder has both texts to
        ' work with.
        Return DbQueryBuilderRowTable.BuildUpdateQuery(tableData, tableRow, loadedData, loadedRow, InverseArray, Culture, QueryObject, Fields, InsertCommandFormat, UpdateCommandFormat, InsertNulls)
    End Function

    Public Overrides Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String
        If loadedData Is Nothing Then Throw New ArgumentNullException(NameOf(loadedData))
        Return DbQueryBuilderRowTable.BuildDeleteQuery(loadedData, loadedRow, Not HasLoadedData, InverseArray, Culture, QueryObject, Fields, DeleteCommandFormat)
    End Function

End Class

''' <summary>
''' Static helpers only; the private constructor means the class is never instantiated.
''' </summary>
Friend NotInheritable Class DbQueryBuilderJsonHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' TableColumn context codes of DbQueryBuilderParameter.GetParameterContext: a value fixed for
    ''' all rows, the JSON column list, and the row values as a JSON array (F1) or object (F2).
    ''' </summary>
    Friend Const CommonText As Integer = -1
    Friend Const JsonColumns As Integer = -4
    Friend Const JsonColumn As Integer = -5
    Friend Const JsonColumnBatch As Integer = -6

    ''' <summary>
    ''' Backslash, slash, double quote and the control characters 0 to 31: every character
    ''' JsonEncode escapes.
    ''' </summary>
    Private Shared ReadOnly QuotedChars() As Char = New Char() {"\"c, "/"c, """"c}.Concat(Enumerable.Range(0, 32).Select(Function(i) ChrW(i))).ToArray()
    ''' <summary>
    ''' Returns a JSON array of the encoded field names, such as ["a","b"]. An empty SqlName is
    ''' filled in on the field itself, so later calls reuse it. A comma is written only once the
    ''' text is longer than the opening bracket.
    ''' </summary>
    Friend Shared Function GetJsonColumns(fields As IList(Of DbQueryBuilderParameter)) As String
        If fields Is Nothing Then Return Nothing
        Dim sb As New StringBuilder
        sb.Append("[")
        For Each field As DbQueryBuilderParameter In fields
            If sb.Length > 1 Then sb.Append(",")
            If String.IsNullOrEmpty(field.SqlName) Then field.SqlName = JsonEncode(field.Name)
            sb.Append(field.SqlName)
        Next field
        sb.Append("]")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads each parameter's value from a column of tableData when TableColumn is zero or more.
    ''' Otherwise it reads from a column of loadedData when LoadedColumn is positive. Otherwise it
    ''' uses a value the code derives itself. inverseArray True indexes the arrays as (column, row)
    ''' rather than (row, column). asObject chooses {"name":value} output over [value] output.
    ''' </summary>
    Friend Shared Function GetJsonValues(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer, inverseArray As Boolean, culture As Globalization.CultureInfo, rowNumberOffset As Integer, fields As IList(Of DbQueryBuilderParameter), asObject As Boolean) As String
        If fields Is Nothing Then Return "null"
        Dim sb As New StringBuilder
        sb.Append(If(asObject, "{", "["))
        For Each namedValue As DbQueryBuilderParameter In fields
            Dim value As Object
            Dim c1 As Globalization.CultureInfo = culture
            If namedValue.TableColumn >= 0 Then
                value = If(inverseArray,
                            tableData(namedValue.TableColumn, tableRow),
                            tableData(tableRow, namedValue.TableColumn))
            ElseIf namedValue.LoadedColumn > 0 Then
                value = If(inverseArray,
                            loadedData(namedValue.LoadedColumn, loadedRow),
                            loadedData(loadedRow, namedValue.LoadedColumn))
            Else
                ' Code -2 gives a row number: tableRow 4 with rowNumberOffset 1 gives 5. Code -3
                ' gives the caller's row, and any other negative code gives the parameter's fixed
                ' Value.
                Select Case namedValue.TableColumn
                    Case -2
                        value = tableRow + rowNumberOffset
                    Case -3
                        value = row
                    Case Else
                        value = namedValue.Value
                End Select
                ' Derived and fixed values are not parsed with the caller's culture; GetJsonValue
                ' gets Nothing as the culture.
                c1 = Nothing
            End If
            If String.IsNullOrEmpty(namedValue.SqlName) Then namedValue.SqlName = JsonEncode(namedValue.Name)
            If sb.Length > 1 Then sb.Append(",")
            If asObject Then
                sb.Append(namedValue.SqlName)
                sb.Append(":")
            End If
            sb.Append(GetJsonValue(value, namedValue.ExcelType, c1))
        Next namedValue
        sb.Append(If(asObject, "}", "]"))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Object detects the type from the value on every call. Unknown detects it once and writes it
    ''' back through the ByRef argument, so the parameter keeps the detected type. Any other type
    ''' converts the value with TryParseExcelValue, and a failed conversion returns the raw text as
    ''' a JSON string.
    ''' </summary>
    Friend Shared Function GetJsonValue(value As Object, ByRef excelType As DbExcelType, culture As Globalization.CultureInfo) As String
        If value Is Nothing Then Return "null"
        Dim v1 As Object = value
        Dim c1 As DbExcelType = excelType
        If c1 = DbExcelType.Object Then
            c1 = DbSqlValueHelper.GetExcelType(value)
        ElseIf c1 = DbExcelType.Unknown Then
            c1 = DbSqlValueHelper.GetExcelType(value)
            excelType = c1
        ElseIf Not ExcelValueHelper.TryParseExcelValue(value, excelType, culture, v1) Then
            Return JsonEncode(value.ToString())
        End If
        ' Types the Select does not list, such as text, fall through to JSON string encoding
        ' below.
        Select Case c1
            Case DbExcelType.Double, DbExcelType.Integer
                Return Convert.ToString(v1, Globalization.CultureInfo.InvariantCulture)
            Case DbExcelType.Date
                Return CDate(v1).ToString("'""'yyyy'-'MM'-'dd'""'", Globalization.CultureInfo.InvariantCulture)
            Case DbExcelType.DateTime
                Dim dt As DateTime = CDate(v1)
                ' f7 marks a fraction of a second and f1 marks a fraction of a millisecond. For
                ' example .5 seconds has 5,000,000 ticks left over a whole second and none over a
                ' millisecond, so it is written as .500. A value with sub-millisecond ticks gets
                ' all seven digits.
                Dim f7 As Boolean = (dt.Ticks Mod TimeSpan.TicksPerSecond > 0)
                Dim f1 As Boolean = (f7 AndAlso dt.Ticks Mod TimeSpan.TicksPerMillisecond > 0)
                If f1 Then Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'", Globalization.CultureInfo.InvariantCulture)
                If f7 Then Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'", Globalization.CultureInfo.InvariantCulture)
                Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'", Globalization.CultureInfo.InvariantCulture)
            Case DbExcelType.Time
                Dim ts As TimeSpan = DirectCast(v1, TimeSpan)
                Dim f7 As Boolean = (ts.Ticks Mod TimeSpan.TicksPerSecond > 0)
                Dim f1 As Boolean = (f7 AndAlso ts.Ticks Mod TimeSpan.TicksPerMillisecond > 0)
                ' The same precision rule as for DateTime; hh writes the TimeSpan's hours
                ' component.
                If f1 Then Return ts.ToString("'""'hh':'mm':'ss'.'fffffff'""'", Globalization.CultureInfo.InvariantCulture)
                If f7 Then Return ts.ToString("'""'hh':'mm':'ss'.'fff'""'", Globalization.CultureInfo.InvariantCulture)
                Return ts.ToString("'""'hh':'mm':'ss'""'", Globalization.CultureInfo.InvariantCulture)
            Case DbExcelType.DateTimeOffset
                Dim dt As DateTimeOffset = DirectCast(v1, DateTimeOffset)
                Dim f7 As Boolean = (dt.Ticks Mod TimeSpan.TicksPerSecond > 0)
                Dim f1 As Boolean = (f7 AndAlso dt.Ticks Mod TimeSpan.TicksPerMillisecond > 0)
                If f1 Then Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'", Globalization.CultureInfo.InvariantCulture)
                If f7 Then Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'", Globalization.CultureInfo.InvariantCulture)
                Return dt.ToString("'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'", Globalization.CultureInfo.InvariantCulture)
            Case DbExcelType.Boolean
                ' Booleans are written as the numbers 1 and 0, not as JSON true and false.
                Return If(CBool(v1), "1", "0")
            Case DbExcelType.Guid
                Return """" & CType(v1, Guid).ToString & """"
        End Select
        Return JsonEncode(v1.ToString())
    End Function

    ''' <summary>
    ''' Returns a quoted JSON string, or the bare literal null for Nothing. Text with no character
    ''' from QuotedChars is only wrapped in quotes.
    ''' </summary>
    Friend Shared Function JsonEncode(value As String) As String
        If value Is Nothing Then Return "null"
        Dim index As Integer = value.LastIndexOfAny(QuotedChars)
        If index < 0 Then Return """" & value & """"
        Dim sb As New StringBuilder(value)
        ' Works from the last special character back to the first. Each edit then grows the text
        ' only at or after index, so the positions found in the unchanged value still match sb.
        ' For example a"b becomes "a\"b".
        Do While index >= 0
            Select Case sb.Chars(index)
                Case ControlChars.Cr
                    sb.Chars(index) = "r"c
                Case ControlChars.Lf
                    sb.Chars(index) = "n"c
                Case ControlChars.Tab
                    sb.Chars(index) = "t"c
                Case ControlChars.FormFeed
                    sb.Chars(index) = "f"c
                Case Is < " "c
                    sb.Remove(index, 1).Insert(index, "u" & AscW(value(index)).ToString("x4", Globalization.CultureInfo.InvariantCulture))
            End Select
            sb.Insert(index, "\"c)
            ' Stops at the first position, because a search start of index - 1 = -1 would be out
            ' of range.
            If index = 0 Then Exit Do
            index = value.LastIndexOfAny(QuotedChars, index - 1)
        Loop
        sb.Insert(0, """"c)
        sb.Append(""""c)
        Return sb.ToString
    End Function

End Class

''' <summary>
''' A column taking part in a save, with flags for the statements and clauses it belongs to. In this
''' file only IsIdentity, IsInsertField and IsPrimaryKey are read, all by DbQueryBuilderTableSave's
''' constructor.
''' </summary>
Friend Class DbQueryBuilderField
    Inherits DbQueryBuilderParameter

    Friend IsInsertField As Boolean
    Friend IsUpdateField As Boolean
    Friend IsWhereField As Boolean
    Friend IsInsertGuid As Boolean
    Friend IsNullable As Boolean
    Friend IsPrimaryKey As Boolean
    Friend IsIdentity As Boolean
    Friend IsRequired As Boolean
    Friend IsSkipField As Boolean

    Friend ColumnDefault As String

    Friend Sub New(server As DbServer, name As String)
        MyBase.New(server, name)
    End Sub

End Class
End Namespace
