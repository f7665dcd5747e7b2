' Builds insert, update and delete statements for rows of two-dimensional arrays: tableData holds
' current values and loadedData holds a loaded copy, each with its own row index plus a separate
' row number. Each statement kind has a Function form that returns the text and a Sub form that
' returns nothing. The remaining members configure or read back the object's output, including
' group size, a memory line limit, commands, a file name and an encoding. It inherits IDisposable,
' so callers dispose it when done.
Imports System.Text

Namespace Data.QueryBuilders

Friend Interface IDbQueryBuilderTable
    Inherits IDisposable

    Property GetQuerySupported As Boolean

    Function GetInsertQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal row As Integer) As String

    Function GetUpdateQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal row As Integer) As String

    ''' <summary>
    ''' This overload adds the loaded array and row alongside the current values.
    ''' </summary>
    Function GetUpdateQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal loadedData As Object(,),
                    ByVal loadedRow As Integer,
                    ByVal row As Integer) As String

    ''' <summary>
    ''' Delete takes only the loaded array and row, never tableData.
    ''' </summary>
    Function GetDeleteQuery(
                    ByVal loadedData As Object(,),
                    ByVal loadedRow As Integer,
                    ByVal row As Integer) As String

    Sub InsertQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal row As Integer)

    Sub UpdateQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal row As Integer)

    Sub UpdateQuery(
                    ByVal tableData As Object(,),
                    ByVal tableRow As Integer,
                    ByVal loadedData As Object(,),
                    ByVal loadedRow As Integer,
                    ByVal row As Integer)

    Sub DeleteQuery(
                    ByVal loadedData As Object(,),
                    ByVal loadedRow As Integer,
                    ByVal row As Integer)

    Sub AppendDirective(ByVal value As String)

    Property InverseArray As Boolean

    Property GroupSize As Integer

    Property TotalCount As Integer

    ReadOnly Property Length As Long

    Function HasData() As Boolean

    Property MaxMemoryLines As Integer

    Function Query() As String

    Property BuildCommands As Boolean

    ReadOnly Property Commands As IList(Of IList(Of String))

    Property FileName As String

    Property Encoding As Encoding

    Sub Close()

End Interface

End Namespace
