Imports Galtario.Data.DbCore
Imports Galtario.Data.QueryBuilders

Namespace gsqlcmd

Partial Public NotInheritable Class MakeCreate

    ''' <summary>
    ''' Sets the type, key and identity flags of one field from its column of cleaned data. arr is
    ''' indexed (column, row) with the names in row 0. Empty cells do not count. The type is the
    ''' narrowest of Int32, Int64, Double and DateTime that holds every value, else String. A
    ''' whole-number column with no empty cell that counts up by one is an identity; with key fields
    ''' given, only a key column may be one. A field is a key when its name is in keyFields, or,
    ''' with no key fields given, when it is an identity.
    ''' </summary>
    Friend Shared Sub GetField(ByVal arr As Object(,), ByVal server As DbServer, ByVal field As DbCreateTableFieldInfo,
                               ByVal columnIndex As Integer, ByVal keyFields As ISet(Of String))
        Dim isInteger As Boolean = True
        Dim isLong As Boolean = True
        Dim isNumber As Boolean = True
        Dim isDate As Boolean = True
        Dim hasValues As Boolean = False
        Dim hasEmpty As Boolean = False
        Dim isSequence As Boolean = True
        Dim previous As Double

        For row As Integer = 1 To arr.GetLength(1) - 1
            Dim value As Object = arr(columnIndex, row)
            If value Is Nothing OrElse IsDBNull(value) OrElse (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value))) Then
                hasEmpty = True
                Continue For
            End If

            Dim number As Double
            Select Case Type.GetTypeCode(value.GetType)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    number = CDbl(value)
                    isDate = False
                Case TypeCode.DateTime
                    isInteger = False
                    isLong = False
                    isNumber = False
                Case Else
                    isInteger = False
                    isLong = False
                    isNumber = False
                    isDate = False
            End Select

            If isNumber Then
                If number <> Math.Floor(number) Then
                    isInteger = False
                    isLong = False
                Else
                    If number < Integer.MinValue OrElse number > Integer.MaxValue Then isInteger = False
                    If number < Long.MinValue OrElse number > Long.MaxValue Then isLong = False
                End If
                If hasValues AndAlso number <> previous + 1 Then isSequence = False
                previous = number
            End If
            hasValues = True
        Next

        If Not hasValues Then
            field.SystemType = GetType(String)
        ElseIf isInteger Then
            field.SystemType = GetType(Integer)
        ElseIf isLong Then
            field.SystemType = GetType(Long)
        ElseIf isNumber Then
            field.SystemType = GetType(Double)
        ElseIf isDate Then
            field.SystemType = GetType(DateTime)
        Else
            field.SystemType = GetType(String)
        End If
        field.DataType = GetDbType(server, field.SystemType)

        field.IsIdentity = hasValues AndAlso Not hasEmpty AndAlso isSequence AndAlso (isInteger OrElse isLong) AndAlso
            (keyFields Is Nothing OrElse keyFields.Contains(field.FieldName))
        If keyFields IsNot Nothing Then
            field.IsPrimaryKey = keyFields.Contains(field.FieldName)
        Else
            field.IsPrimaryKey = field.IsIdentity
        End If
    End Sub

End Class

End Namespace
