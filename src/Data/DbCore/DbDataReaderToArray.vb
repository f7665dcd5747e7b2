' Reads every row of a DbDataReader into object arrays through a wrapper, then builds one column
' context per column holding the conversion delegate chosen by the container's function set. If
' the container has no function set, it is given the shared common one. A list-object function set
' also gets the container's ValuesQuoted and a binary prefix for the server type, and each context
' samples up to 20 rows of date and time values. Rows are read before the contexts are built,
' because that sampling reads them. Everything ends up on the container through DataContainer.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common

Namespace Data.DbCore
  Friend NotInheritable Class DbDataReaderToArray
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Created on first access and then reused by every later caller; the two properties below
    ''' follow the same pattern.
    ''' </summary>
    Friend Shared ReadOnly Property CommonReaderFunctions As DbDataReaderAdaptiveFunctions
      Get
        If _CommonReaderFunctions Is Nothing Then
          _CommonReaderFunctions = New DbDataReaderAdaptiveFunctions
        End If

        Return _CommonReaderFunctions
      End Get
    End Property
    Private Shared _CommonReaderFunctions As DbDataReaderAdaptiveFunctions

    Friend Shared ReadOnly Property ListObjectReaderFunctions As DbDataReaderListObjectFunctions
      Get
        If _ListObjectReaderFunctions Is Nothing Then
          _ListObjectReaderFunctions = New DbDataReaderListObjectFunctions
        End If

        Return _ListObjectReaderFunctions
      End Get
    End Property
    Private Shared _ListObjectReaderFunctions As DbDataReaderListObjectFunctions

    Friend Shared ReadOnly Property PivotTableReaderFunctions As DbDataReaderPivotTableFunctions
      Get
        If _PivotTableReaderFunctions Is Nothing Then
          _PivotTableReaderFunctions = New DbDataReaderPivotTableFunctions
        End If

        Return _PivotTableReaderFunctions
      End Get
    End Property
    Private Shared _PivotTableReaderFunctions As DbDataReaderPivotTableFunctions

    ''' <summary>
    ''' data must not be Nothing. With no reader or zero columns, the method returns without
    ''' changing data.
    ''' </summary>
    Friend Shared Sub ReadToArray(reader As DbDataReader, ByRef data As DataContainer)
      If reader Is Nothing Then
        Return
      End If

      Dim maxColumnIndex = reader.FieldCount - 1

      If maxColumnIndex = -1 Then
        Return
      End If

      ' Without a provider, NotInitialized is passed on. In GetValueFunction, that matches none of
      ' the PostgreSqlNet-only cases.
      Dim provider = If(data.Provider?.ProviderType, DbProviderType.NotInitialized)
      Dim readerWrapper = New DbDataReaderWrapper(reader, provider)
      readerWrapper.ConfigureReaderColumns(data.FieldTypes)
      Dim rows = New List(Of IList(Of Object))()

      While reader.Read()
        ' A new array per row is needed because rows keeps each array by reference; the array
        ' holds FieldCount elements.
        Dim values(maxColumnIndex) As Object

        readerWrapper.GetValues(values)

        rows.Add(values)
      End While

      Dim useListObjectReader = False

      ' The default is written back into data, so later uses of this container get the same
      ' function set.
      If data.DataReaderFunctions Is Nothing Then
        data.DataReaderFunctions = CommonReaderFunctions
      Else
        If TypeOf data.DataReaderFunctions Is DbDataReaderListObjectFunctions Then
          useListObjectReader = True

          Dim readerFunctions = CType(data.DataReaderFunctions, DbDataReaderListObjectFunctions)

          data.ValuesQuoted = readerFunctions.ValuesQuoted

          If data.Provider IsNot Nothing Then
            ' The prefix is written onto the function-set instance itself, so it stays set on that
            ' object after this call.
            Select Case data.Provider.ServerType
              Case DbServerType.Oracle
                readerFunctions.BinaryPrefix = ""
              Case DbServerType.PostgreSQL
                readerFunctions.BinaryPrefix = "\x"
              Case Else
                readerFunctions.BinaryPrefix = "0x"
            End Select
          Else
            readerFunctions.BinaryPrefix = "0x"
          End If
        End If
      End If

      data.DataReaderColumnNames = readerWrapper.ColumnNames
      data.DataReaderColumnTypeNames = readerWrapper.DataTypeNames
      data.DataReaderColumnTypes = readerWrapper.DataTypes

      ' Caps the sample at the first 20 rows: 7 rows gives 7, and 500 rows gives 20.
      Dim rowCount = If(rows.Count < 20, rows.Count, 20)

      data.DataReaderColumnContexts = New DbReaderColumnContext(reader.FieldCount - 1) {}

      For index = 0 To readerWrapper.ColumnNames.Length - 1
        Dim context = New DbReaderColumnContext

        data.DataReaderColumnContexts(index) = context
        ' The delegate is chosen once per column and then used for every value in that column.
        context.GetValue = data.DataReaderFunctions.GetValueFunction(readerWrapper.DataTypes(index), readerWrapper.DataTypeNames(index), readerWrapper.ProviderType)

        If useListObjectReader = False Then
          Continue For
        End If

        Select Case readerWrapper.DataTypes(index).Name
          Case "DateTime"
            For rowIndex = 0 To rowCount - 1
              Dim value = rows(rowIndex)(index)

              ' Values of other types, such as DBNull, are skipped. Sampling stops at the first
              ' value for which the context's check returns True.
              If TypeOf value Is Date Then
                If context.CheckDateTimeValue(CDate(value)) Then
                  Exit For
                End If
              End If
            Next
          Case "DateTimeOffset"
            For rowIndex = 0 To rowCount - 1
              Dim value = rows(rowIndex)(index)

              If TypeOf value Is DateTimeOffset Then
                If context.CheckDateTimeOffsetValue(CType(value, DateTimeOffset)) Then
                  Exit For
                End If
              End If
            Next
          Case "TimeSpan"
            For rowIndex = 0 To rowCount - 1
              Dim value = rows(rowIndex)(index)

              If TypeOf value Is TimeSpan Then
                If context.CheckTimeSpanValue(CType(value, TimeSpan)) Then
                  Exit For
                End If
              End If
            Next
        End Select
      Next

      ' By now data holds the column names, type names, types, contexts and function set that
      ' these two calls can read.
      DataContainer.SetContainerProperties(data)
      DataContainer.ConvertValuesToArray(data, rows)
    End Sub
  End Class
End Namespace
