' Converts each raw value read from a database column into the object stored in the result, using
' a delegate chosen per column. GetValueFunction picks that delegate once from the column's
' declared type, its database type name and the provider. Each delegate is later called for every
' value in the column. The typed entry functions cast the boxed value and call the matching
' overridable GetValue overload, so a derived class changes the output for one type by overriding
' one overload. Provider-specific, dictionary and list values go through their own overridable
' hooks. In this base class every overload and hook returns the value unchanged, except BitArray,
' which becomes a bit string.
Imports System.Collections
Imports System.Collections.Generic

Namespace Data.DbCore
  Friend Class DbDataReaderAdaptiveFunctions
    ''' <summary>
    ''' Keyed by exact Type, with no base-type or interface matching, which is why both the concrete
    ''' and the interface dictionary and list types are registered.
    ''' </summary>
    Protected ReadOnly Property ValueFunctions As New Dictionary(Of Type, DbReaderValueFunction)()
    ''' <summary>
    ''' Keyed by the simple type Name, ignoring case and namespace, so a provider type such as
    ''' MySqlDateTime is recognised by name alone.
    ''' </summary>
    Protected ReadOnly Property SpecificValueFunctions As New Dictionary(Of String, DbReaderValueFunction)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Compared against Type.Name, both in the constructor's registration and in GetValueFunction.
    ''' </summary>
    Friend Const MySqlDateTime As String = "MySqlDateTime"
    ''' <summary>
    ''' Compared against Type.Namespace, exactly, so types in nested namespaces do not match.
    ''' </summary>
    Friend Const NpgsqlTypes As String = "NpgsqlTypes"

    ''' <summary>
    ''' The tables are filled here, so every instance, derived ones included, has them before
    ''' GetValueFunction runs.
    ''' </summary>
    Friend Sub New()
      InitializeFunctionDictinaries()
    End Sub

    ''' <summary>
    ''' AddressOf binds each delegate to this instance, so a derived class's GetValue overrides are
    ''' reached through these same entries.
    ''' </summary>
    Private Sub InitializeFunctionDictinaries()
      ValueFunctions(GetType(String)) = AddressOf GetString
      ValueFunctions(GetType(DateTime)) = AddressOf GetDateTime
      ValueFunctions(GetType(Short)) = AddressOf GetInt16
      ValueFunctions(GetType(Integer)) = AddressOf GetInt32
      ValueFunctions(GetType(Long)) = AddressOf GetInt64
      ValueFunctions(GetType(UShort)) = AddressOf GetUInt16
      ValueFunctions(GetType(UInteger)) = AddressOf GetUInt32
      ValueFunctions(GetType(ULong)) = AddressOf GetUInt64
      ValueFunctions(GetType(Double)) = AddressOf GetDouble
      ValueFunctions(GetType(Single)) = AddressOf GetFloat
      ValueFunctions(GetType(Decimal)) = AddressOf GetDecimal
      ValueFunctions(GetType(Boolean)) = AddressOf GetBoolean
      ValueFunctions(GetType(Char)) = AddressOf GetChar
      ValueFunctions(GetType(Guid)) = AddressOf GetGuid
      ValueFunctions(GetType(SByte)) = AddressOf GetSByte
      ValueFunctions(GetType(Byte)) = AddressOf GetByte
      ValueFunctions(GetType(Byte())) = AddressOf GetBytes
      ValueFunctions(GetType(DateTimeOffset)) = AddressOf GetDateTimeOffset
      ValueFunctions(GetType(TimeSpan)) = AddressOf GetTimeSpan
      ValueFunctions(GetType(BitArray)) = AddressOf GetBitArray
      ' The interface keys match a column whose declared type is the interface; GetTypedValue
      ' looks up runtime types, which are concrete, so there only the concrete keys can match.
      ValueFunctions(GetType(Dictionary(Of String, Object))) = AddressOf GetDictionary
      ValueFunctions(GetType(IDictionary(Of String, Object))) = AddressOf GetDictionary
      ValueFunctions(GetType(List(Of Object))) = AddressOf GetList
      ValueFunctions(GetType(IList(Of Object))) = AddressOf GetList

      ' The MySQL DATE variant is not registered here; GetValueFunction swaps it in by database
      ' type name.
      SpecificValueFunctions(MySqlDateTime) = AddressOf GetMySqlDateTime
    End Sub

    ' This function is cached and it should be fast
    Friend Overridable Function GetValueFunction(dataType As Type, dataTypeName As String, providerType As DbProviderType) As DbReaderValueFunction
      ' Without a declared type, no delegate can be fixed in advance, so GetTypedValue resolves
      ' each value by its runtime type at call time. Otherwise lookup tries the exact-type table,
      ' then the name table, then the namespace fallback.
      If dataType Is Nothing Then
        Return AddressOf GetTypedValue
      End If

      Dim valueFunction As DbReaderValueFunction = Nothing

      ' A type-table hit may be refined for date and time columns whose database type name calls
      ' for a provider-specific conversion.
      If ValueFunctions.TryGetValue(dataType, valueFunction) Then
        Select Case dataType.Name
          Case "DateTime"
            ' A DATE column gets GetDate; in this class it performs the same CDate conversion as
            ' GetDateTime.
            If dataTypeName = "DATE" OrElse dataTypeName = "date" Then
              If dataType Is GetType(DateTime) Then
                valueFunction = AddressOf GetDate
              End If
            End If
          ' Ordinal, case-sensitive name checks: "timestamp with time zone" gets
          ' GetPgSqlTimeStampTz only for PostgreSqlNet. "time with time zone" and "timetz" get
          ' GetPgSqlTimeTz for any provider. "timestamptz" or a Nothing name keeps
          ' GetDateTimeOffset.
          Case "DateTimeOffset"
            ' Check for https://www.postgresql.org/docs/current/datatype-datetime.html#DATATYPE-TIMEZONES

            If dataTypeName?.StartsWith("time", StringComparison.Ordinal) AndAlso dataTypeName.EndsWith("with time zone", StringComparison.Ordinal) Then
              If dataTypeName.StartsWith("timestamp", StringComparison.Ordinal) Then
                If providerType = DbProviderType.PostgreSqlNet Then
                  valueFunction = AddressOf GetPgSqlTimeStampTz
                End If
              Else
                valueFunction = AddressOf GetPgSqlTimeTz
              End If
            Else
              If dataTypeName = "timetz" Then
                valueFunction = AddressOf GetPgSqlTimeTz
              End If
            End If
          Case "TimeSpan"
            ' An "interval" column from another provider keeps the plain GetTimeSpan delegate.
            If dataTypeName = "interval" Then
              If providerType = DbProviderType.PostgreSqlNet Then
                ' https://www.postgresql.org/docs/current/datatype-datetime.html#DATATYPE-INTERVAL-INPUT
                valueFunction = AddressOf GetPgSqlInterval
              End If
            End If
        End Select

        ' Returns the table's delegate unless one of the cases above replaced it.
        Return valueFunction
      End If

      If SpecificValueFunctions.TryGetValue(dataType.Name, valueFunction) Then
        ' Only the exact spellings "DATE" and "date" choose the date-only MySQL hook; for example,
        ' a "DATETIME" column keeps GetMySqlDateTime.
        Select Case dataTypeName
          Case "DATE", "date"
            Select Case dataType.Name
              Case MySqlDateTime
                valueFunction = AddressOf GetMySqlDate
            End Select
        End Select

        Return valueFunction
      End If

      ' Unregistered types from NpgsqlTypes are turned into their string form. Any other unknown
      ' type is resolved per value by GetTypedValue.
      Select Case dataType.Namespace
        Case NpgsqlTypes
          Return AddressOf GetToString
        Case Else
          Return AddressOf GetTypedValue
      End Select
    End Function

    ''' <summary>
    ''' value must not be Nothing, because its runtime type is read. The lookup runs on every call.
    ''' </summary>
    Friend Function GetTypedValue(value As Object, context As IDbReaderColumnContext) As Object
      Dim key As Type = value.GetType

      Dim valueFunction As DbReaderValueFunction = Nothing

      If ValueFunctions.TryGetValue(key, valueFunction) Then
        Return valueFunction(value, context)
      End If

      ' On a name-table hit, the delegate is written into the column context, so later values in
      ' that column call it directly and skip this lookup. Exact-type hits are not stored this
      ' way.
      If SpecificValueFunctions.TryGetValue(key.Name, valueFunction) Then
        If context IsNot Nothing Then
          context.GetValue = valueFunction
        End If

        Return valueFunction(value, context)
      End If

      ' A value of unregistered type reaches the Object overload, which in this class returns it
      ' unchanged.
      Return GetValue(value, context)
    End Function

    ''' <summary>
    ''' The typed overloads below are the override points; the entry functions reach them by casting
    ''' first.
    ''' </summary>
    Friend Overridable Function GetValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function

    Friend Overridable Function GetValue(value As String, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Char, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Boolean, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Short, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As UShort, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As SByte, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Byte, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Integer, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As UInteger, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Long, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As ULong, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Single, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Double, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Decimal, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Date, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As DateTimeOffset, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As TimeSpan, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetValue(value As Byte(), context As IDbReaderColumnContext) As Object
      Return value
    End Function
    ''' <summary>
    ''' This is the only overload that changes its input in the base class: the BitArray becomes the
    ''' string produced by ToBitString.
    ''' </summary>
    Friend Overridable Function GetValue(value As BitArray, context As IDbReaderColumnContext) As Object
      Return DbDataReaderCommonFunctions.ToBitString(value)
    End Function
    Friend Overridable Function GetValue(value As Guid, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    ''' <summary>
    ''' These hooks receive the raw boxed value, because its provider type is not known at compile
    ''' time.
    ''' </summary>
    Friend Overridable Function GetMySqlDateValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetMySqlDateTimeValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetPgSqlTimeStampTzValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetPgSqlTimeTzValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetPgSqlIntervalValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetDictionaryValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    Friend Overridable Function GetListValue(value As Object, context As IDbReaderColumnContext) As Object
      Return value
    End Function
    ''' <summary>
    ''' Not registered in either table; it sends any value straight to the Object overload.
    ''' </summary>
    Friend Function GetObject(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(value, context)
    End Function
    ''' <summary>
    ''' The string form then passes through the String overload, so a derived string override also
    ''' applies. A Nothing value throws on ToString.
    ''' </summary>
    Friend Function GetToString(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(value.ToString(), context)
    End Function
    ''' <summary>
    ''' CType from Object uses Visual Basic runtime conversion, so these entry functions accept a
    ''' value of another compatible type. For example, a boxed Long 5 passed to GetInt32 yields 5,
    ''' while 3000000000 throws OverflowException.
    ''' </summary>
    Friend Function GetString(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, String), context)
    End Function
    Friend Function GetChar(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Char), context)
    End Function
    Friend Function GetBoolean(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Boolean), context)
    End Function
    Friend Function GetSByte(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, SByte), context)
    End Function
    Friend Function GetByte(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Byte), context)
    End Function
    Friend Function GetInt16(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Short), context)
    End Function
    Friend Function GetInt32(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Integer), context)
    End Function
    Friend Function GetInt64(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Long), context)
    End Function
    Friend Function GetUInt16(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, UShort), context)
    End Function
    Friend Function GetUInt32(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, UInteger), context)
    End Function
    Friend Function GetUInt64(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, ULong), context)
    End Function
    Friend Function GetFloat(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Single), context)
    End Function
    Friend Function GetDouble(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Double), context)
    End Function
    Friend Function GetDecimal(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Decimal), context)
    End Function

    ''' <summary>
    ''' CDate also parses date strings. GetDate is kept as a separate delegate so DATE columns can
    ''' be told apart in GetValueFunction.
    ''' </summary>
    Friend Function GetDate(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CDate(value), context)
    End Function
    Friend Function GetDateTime(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CDate(value), context)
    End Function
    Friend Function GetDateTimeOffset(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, DateTimeOffset), context)
    End Function
    Friend Function GetTimeSpan(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, TimeSpan), context)
    End Function

    Friend Function GetGuid(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Guid), context)
    End Function
    Friend Function GetBytes(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, Byte()), context)
    End Function
    Friend Function GetBitArray(value As Object, context As IDbReaderColumnContext) As Object
      Return GetValue(CType(value, BitArray), context)
    End Function

    ''' <summary>
    ''' Each provider-specific entry forwards to its overridable hook, which in this class returns
    ''' the value as is.
    ''' </summary>
    Friend Function GetMySqlDate(value As Object, context As IDbReaderColumnContext) As Object
      Return GetMySqlDateValue(value, context)
    End Function
    Friend Function GetMySqlDateTime(value As Object, context As IDbReaderColumnContext) As Object
      Return GetMySqlDateTimeValue(value, context)
    End Function
    Friend Function GetPgSqlTimeStampTz(value As Object, context As IDbReaderColumnContext) As Object
      Return GetPgSqlTimeStampTzValue(value, context)
    End Function
    Friend Function GetPgSqlTimeTz(value As Object, context As IDbReaderColumnContext) As Object
      Return GetPgSqlTimeTzValue(value, context)
    End Function
    Friend Function GetPgSqlInterval(value As Object, context As IDbReaderColumnContext) As Object
      Return GetPgSqlIntervalValue(value, context)
    End Function

    ''' <summary>
    ''' Dictionary and list values go to their hooks uncast, whatever their declared interface or
    ''' concrete type.
    ''' </summary>
    Friend Function GetDictionary(value As Object, context As IDbReaderColumnContext) As Object
      Return GetDictionaryValue(value, context)
    End Function

    Friend Function GetList(value As Object, context As IDbReaderColumnContext) As Object
      Return GetListValue(value, context)
    End Function
  End Class
End Namespace
