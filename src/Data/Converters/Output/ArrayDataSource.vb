' Exposes a two-dimensional object array as a forward-only IDataSource whose first record holds
' the column names. The constructor picks one name getter and one value getter by orientation and
' by whether the array is zero-based, so later calls never branch. Read moves CurrentRow forward
' from the header record, and GetValue reads the record Read last reached.
Namespace Data.Converters.Output

  Friend Class ArrayDataSource
    Implements IDataSource

    ''' <summary>
    ''' The lower bound of the first dimension serves as the base for both dimensions. A nonzero
    ''' bound selects getters that add one to the zero-based field index. Example: a 1-based array
    ''' 1..3 by 1..2 gives RowCount 3 (header included), FieldCount 2 and LastRow 3.
    ''' </summary>
    Public Sub New(ByVal data As Object(,), ByVal transposed As Boolean)
      If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
      Me.Cells = data : Me.Offset = data.GetLowerBound(0) : Me.CurrentRow = Me.Offset
      If transposed Then
        Me._RowCount = data.GetUpperBound(1) - data.GetLowerBound(1) + 1
        Me._FieldCount = data.GetUpperBound(0) - data.GetLowerBound(0) + 1
        Me.LastRow = data.GetUpperBound(1)
        If Me.Offset = 0 Then
          GetNameFunc = AddressOf GetNameT0
          GetValueFunc = AddressOf GetValueT0
        Else
          GetNameFunc = AddressOf GetNameT1
          GetValueFunc = AddressOf GetValueT1
        End If
      Else
        Me._RowCount = data.GetUpperBound(0) - data.GetLowerBound(0) + 1
        Me._FieldCount = data.GetUpperBound(1) - data.GetLowerBound(1) + 1
        Me.LastRow = data.GetUpperBound(0)
        If Offset = 0 Then
          GetNameFunc = AddressOf GetName0
          GetValueFunc = AddressOf GetValue0
        Else
          GetNameFunc = AddressOf GetName1
          GetValueFunc = AddressOf GetValue1
        End If
      End If
    End Sub

    Public ReadOnly Property FieldCount As Integer Implements IDataSource.FieldCount
    Public ReadOnly Property RowCount As Integer Implements IDataSource.RowCount
    Public Property HasHeaders As Boolean = True Implements IDataSource.HasHeaders

    Private ReadOnly Cells As Object(,)
    Private ReadOnly Offset As Integer
    Private ReadOnly LastRow As Integer
    Private CurrentRow As Integer
    Private ReadOnly GetNameFunc As Func(Of Integer, String)
    Private ReadOnly GetValueFunc As Func(Of Integer, Integer, Object)

    Public Function Read() As Boolean Implements IDataSource.Read
      ' CurrentRow starts on the header record, so the first call moves to the first data record.
      ' With records 1..3, calls return True (record 2), True (record 3), then False.
      If CurrentRow >= LastRow Then Return False
      CurrentRow += 1
      Return True
    End Function

    ''' <summary>
    ''' Only Nothing counts as null, so a DBNull.Value cell is reported as present.
    ''' </summary>
    Public Function IsDBNull(i As Integer) As Boolean Implements IDataSource.IsDBNull
      Return GetValue(i) Is Nothing
    End Function

    Public Function GetValue(i As Integer) As Object Implements IDataSource.GetValue
      Return GetValueFunc.Invoke(CurrentRow, i)
    End Function

    Public Function GetName(i As Integer) As String Implements IDataSource.GetName
      Return GetNameFunc.Invoke(i)
    End Function

    ''' <summary>
    ''' No type information is kept for cells.
    ''' </summary>
    Public Function GetDataTypeName(i As Integer) As String Implements IDataSource.GetDataTypeName
      Return Nothing
    End Function

    Public Function GetFieldType(i As Integer) As Type Implements IDataSource.GetFieldType
      Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetValue, this ignores CurrentRow. The row is shifted by Offset, so row 0 addresses
    ''' the header record.
    ''' </summary>
    Public Function Value(row As Integer, col As Integer) As Object Implements IDataSource.Value
      Return GetValueFunc.Invoke(row + Offset, col)
    End Function

    Public Function GetValue0(row As Integer, col As Integer) As Object
      Return Cells(row, col)
    End Function

    Public Function GetValue1(row As Integer, col As Integer) As Object
      Return Cells(row, col + 1)
    End Function

    Public Function GetValueT0(row As Integer, col As Integer) As Object
      Return Cells(col, row)
    End Function

    Public Function GetValueT1(row As Integer, col As Integer) As Object
      Return Cells(col + 1, row)
    End Function

    ''' <summary>
    ''' The header sits at index Offset of the record dimension. The other name getters apply the
    ''' same field shift as their value getters.
    ''' </summary>
    Private Function GetName0(i As Integer) As String
      Return CStr(Cells(Offset, i))
    End Function

    Private Function GetName1(i As Integer) As String
      Return CStr(Cells(Offset, i + 1))
    End Function

    Private Function GetNameT0(i As Integer) As String
      Return CStr(Cells(i, Offset))
    End Function

    Private Function GetNameT1(i As Integer) As String
      Return CStr(Cells(i + 1, Offset))
    End Function

  End Class

End Namespace
