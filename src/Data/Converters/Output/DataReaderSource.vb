' Adapts a DbDataReader to IDataSource for forward-only reading: each Read advances the wrapped
' reader and copies the current row into an array that IsDBNull and GetValue index, while names
' and types come from the wrapper's column metadata. The row count is reported as unknown and
' random access through Value is not supported.
Imports System.Data.Common
Imports Galtario.Data.DbCore

Namespace Data.Converters.Output
    Friend Class DataReaderSource
        Implements IDataSource

        Private ReadOnly Reader As DbDataReaderWrapper
        Private Values() As Object

        Public Sub New(dataReader As DbDataReader)
            Me.Reader = New DbDataReaderWrapper(dataReader)
            ' The field count is taken once here, and Read sizes each row array from it.
            Me._FieldCount = dataReader.FieldCount
            Me.HasHeaders = True
        End Sub

        Public ReadOnly Property FieldCount As Integer Implements IDataSource.FieldCount

        Public ReadOnly Property RowCount As Integer Implements IDataSource.RowCount
            Get
                ' -1 marks the count as unknown, since a forward-only reader cannot tell it
                ' without reading every row.
                Return -1
            End Get
        End Property

        Public Property HasHeaders As Boolean Implements IDataSource.HasHeaders

        Public Function Read() As Boolean Implements IDataSource.Read
            If Not Reader.Reader.Read() Then
                Return False
            End If
            ' Values stays Nothing until the first successful Read, so IsDBNull and GetValue may
            ' only be called after one.
            ReDim Values(FieldCount - 1)
            Reader.GetValues(Values)
            Return True
        End Function

        Public Function IsDBNull(i As Integer) As Boolean Implements IDataSource.IsDBNull
            ' Both Nothing and DBNull count as null here.
            Return Values(i) Is Nothing OrElse DBNull.Value.Equals(Values(i))
        End Function

        Public Function GetValue(i As Integer) As Object Implements IDataSource.GetValue
            Return Values(i)
        End Function

        Public Function GetName(i As Integer) As String Implements IDataSource.GetName
            Return Reader.ColumnNames(i)
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataSource.GetDataTypeName
            Return Reader.DataTypeNames(i)
        End Function

        Public Function GetFieldType(i As Integer) As Type Implements IDataSource.GetFieldType
            Return Reader.DataTypes(i)
        End Function

        Public Function Value(row As Integer, col As Integer) As Object Implements IDataSource.Value
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
