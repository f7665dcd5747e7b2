' Abstract base that turns loosely typed values into formatted output objects. Derived classes
' supply the typed Format* overrides. This class adds Object overloads that map Nothing to
' NullValue, unbox known types, read Double values as OLE Automation dates, and send other types
' through a composite format string. NullValue is never assigned here, so it stays Nothing unless
' a derived class sets it.
Namespace Data.DbCore
Friend MustInherit Class ValueFormatter
    Protected NullValue As Object
    ''' <summary>
    ''' A composite format applied with the invariant culture to date or time inputs of types the
    ''' overloads do not recognise. The default "{0}" only converts the value to text.
    ''' </summary>
    Protected DateTimeStringFormat As String = "{0}"
    Protected DurationStringFormat As String = "{0}"

    'Encoded string.
    Friend MustOverride Function FormatSimpleString(value As String) As Object

    'Encoded string enquoted, etc... if need.
    Friend MustOverride Function FormatEncodedString(value As String) As Object

    Friend MustOverride Function FormatGuid(value As Guid) As Object
    Friend MustOverride Function FormatDate(value As Date) As Object
    Friend MustOverride Function FormatDateTime(value As Date) As Object
    Friend MustOverride Function FormatDateTimeOffset(value As DateTime) As Object
    Friend MustOverride Function FormatDateTimeOffset(value As DateTimeOffset) As Object
    Friend MustOverride Function FormatTime(value As TimeSpan) As Object
    Friend MustOverride Function FormatDuration(value As TimeSpan) As Object

    ''' <summary>
    ''' Non-null values are converted with ToString and then passed to the derived string overload.
    ''' </summary>
    Friend Function FormatEncodedString(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        Return FormatEncodedString(value.ToString)
    End Function
    Friend Overridable Function FormatInteger(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        Return value.ToString
    End Function
    Friend Overridable Function FormatFloat(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        ' The invariant culture keeps "." as the decimal point for every culture, as in 1.5
        ' printed as "1.5".
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function
    Friend Overridable Function FormatBoolean(value As Boolean) As Object
        Return If(value, "true", "false")
    End Function
    Friend Function FormatBoolean(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        Dim b As Boolean = GetBoolean(value)
        Return Me.FormatBoolean(b)
    End Function
    ''' <summary>
    ''' Returns True only for a boxed Boolean True, a boxed Integer 1 or a boxed Double 1.
    ''' Integer.Equals and Double.Equals need the exact boxed type, so Long 1, Decimal 1 or the
    ''' string "true" all give False.
    ''' </summary>
    Friend Shared Function GetBoolean(value As Object) As Boolean
        If TypeOf value Is Boolean Then
            Return CBool(value)
        ElseIf CInt(1).Equals(value) OrElse CDbl(1).Equals(value) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Strings that do not parse as a Guid, and every type other than Guid or String, give
    ''' NullValue.
    ''' </summary>
    Friend Function FormatGuid(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        If TypeOf value Is Guid Then Return Me.FormatGuid(CType(value, Guid))
        If TypeOf value Is String Then
            Dim g As Guid
            If Guid.TryParse(value.ToString, g) Then Return Me.FormatGuid(g)
        End If
        Return Me.NullValue
    End Function
    Friend Function FormatTime(value As DateTime) As Object
        Return Me.FormatTime(value.TimeOfDay)
    End Function
    ''' <summary>
    ''' Reads the date as a length of time counted from the OLE Automation base date, or from
    ''' MinValue for earlier values. For example, 1899-12-31 02:00 gives 1 day 2 hours. Results
    ''' longer than 365 days are treated as an ordinary date, and only the time of day is kept;
    ''' 2020-05-01 10:00 gives 10:00.
    ''' </summary>
    Friend Function FormatDuration(value As DateTime) As Object
        Dim ts As TimeSpan
        If value < OADate0 Then
            ts = value.Subtract(DateTime.MinValue)
        Else
            ts = value.Subtract(OADate0)
        End If
        If ts.TotalDays > 365 Then
            ts = value.TimeOfDay
        End If
        Return Me.FormatDuration(ts)
    End Function
    Friend Function FormatDate(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        If TypeOf value Is DateTime Then
            Return Me.FormatDate(CDate(value))
        ElseIf TypeOf value Is Double Then
            ' A Double is read as an OLE Automation date, so 1.5 becomes 1899-12-31 12:00.
            Return Me.FormatDate(DateTime.FromOADate(CDbl(value)))
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End If
    End Function
    Friend Function FormatDateTime(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue

        If TypeOf value Is DateTime Then
            Return Me.FormatDateTime(CDate(value))
        ElseIf TypeOf value Is Double Then
            Return Me.FormatDateTime(DateTime.FromOADate(CDbl(value)))
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End If
    End Function

    ''' <summary>
    ''' Unlike the date and time overloads, this one has no Double branch, so a Double goes to the
    ''' composite format.
    ''' </summary>
    Friend Function FormatDateTimeOffset(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue

        If TypeOf value Is Date Then
            Return Me.FormatDateTimeOffset(CDate(value))
        ElseIf TypeOf value Is DateTimeOffset Then
            Return Me.FormatDateTimeOffset(CType(value, DateTimeOffset))
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End If
    End Function
    Friend Function FormatTime(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue

        If TypeOf value Is DateTime Then
            Return Me.FormatTime(CDate(value).TimeOfDay)
        ElseIf TypeOf value Is TimeSpan Then
            Return Me.FormatTime(CType(value, TimeSpan))
        ElseIf TypeOf value Is Double Then
            ' The whole-day part of the OLE Automation value is dropped, so 1.25 becomes 06:00.
            Return Me.FormatTime(DateTime.FromOADate(CDbl(value)).TimeOfDay)
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DateTimeStringFormat, value)
        End If
    End Function

    Friend Function FormatDuration(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue

        If TypeOf value Is DateTime Then
            Return Me.FormatDuration(CDate(value))
        ElseIf TypeOf value Is TimeSpan Then
            Return Me.FormatDuration(CType(value, TimeSpan))
        ElseIf TypeOf value Is Double Then
            ' The OLE Automation date then goes through the DateTime overload, so 1.25 becomes a
            ' duration of 1 day 6 hours.
            Return Me.FormatDuration(DateTime.FromOADate(CDbl(value)))
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DurationStringFormat, value)
        End If
    End Function
    Friend Const OADate0 As Date = #12/30/1899# '1899/12/30

    ''' <summary>
    ''' The argument is typed Object, so this binds to the Object overload of FormatEncodedString,
    ''' and Nothing gives NullValue.
    ''' </summary>
    Friend Overridable Function FormatGeometry(value As Object) As Object
        Return FormatEncodedString(value)
    End Function
    Friend Overridable Function FormatGeography(value As Object) As Object
        Return FormatEncodedString(value)
    End Function
    ''' <summary>
    ''' Values that are not byte arrays are written with their own ToString text.
    ''' </summary>
    Friend Overridable Function FormatBinary(value As Object) As Object
        If value Is Nothing Then Return Me.NullValue
        ' Binary goes through the simple-string path, not through FormatEncodedString. A byte
        ' array is written as Base64 text.
        Return FormatSimpleString(If(TypeOf value Is Byte(), Convert.ToBase64String(DirectCast(value, Byte())), value.ToString))
    End Function
End Class
End Namespace
