' Converts values between data-source form and a target kind chosen by DbTypeEx. ValueConverters
' keeps a table of delegates indexed by DbTypeEx, and in the base class they all pass the input
' through. StringToConverters parses text into typed values, with the XML and JSON subclasses
' differing in how they read dates and untyped values. ToStringConverters goes the other way and
' turns typed values into text through a ValueFormatter chosen by the concrete subclass's
' constructor. A caller gets a delegate from GetConverter and invokes it per value. Because the
' table binds overridable methods, each delegate runs the most-derived override.
Imports System.Globalization
Imports System.Xml

Namespace Data.DbCore

''' <summary>An instance of this class provides conversion functions for each DbTypeEx value.</summary>
''' <remarks>
''' The return type of these functions is always an 'untyped' object.
''' When the input value is DbNull, Nothing is typically returned
''' </remarks>
Friend MustInherit Class ValueConverters

  ''' <summary>
  ''' Returned in place of a Nothing input. It stays Nothing here and is set to the text null by the
  ''' OData URL and JSON converters.
  ''' </summary>
  Protected Null As Object  ' Value to be return for NULL values

  ''' <summary>
  ''' This array of function delegates is used by the most generic GetConverter method.
  ''' The delegates are relevant only for the derived classes that override this entry,
  ''' and thus provide an entry for the value type or types included in the DbTypeEx value,
  ''' like ToBinary for Byte(), ToBoolean for bool etc.
  ''' Other value's delegate, like ToGuid, ToBoolean etc, is simply returning the input value untouched.
  ''' </summary>
  Private ReadOnly ConvertFunctions() As Func(Of Object, Object) = {
                                                  AddressOf ToUntyped,
                                                  AddressOf ToStringValue,
                                                  AddressOf ToStringValue,            ' Xml is returned as string by SqlClient!
                                                  AddressOf ToBinary,
                                                  AddressOf ToBitArray,
                                                  AddressOf ToBoolean,
                                                  AddressOf ToByte,
                                                  AddressOf ToCurrency,
                                                  AddressOf ToDate,
                                                  AddressOf ToDateTime,
                                                  AddressOf ToDateTime,               ' SmallDateTime is treated as DateTime
                                                  AddressOf ToDateTimeOffset,
                                                  AddressOf ToDecimal,
                                                  AddressOf ToDouble,
                                                  AddressOf ToDuration,
                                                  AddressOf ToGuid,
                                                  AddressOf ToBinary,                 ' Image is converted to Byte()
                                                  AddressOf ToInt16,
                                                  AddressOf ToInt32,
                                                  AddressOf ToInt64,
                                                  AddressOf ToStringValue,
                                                  AddressOf ToObject,
                                                  AddressOf ToNotSupported,
                                                  AddressOf ToSByte,
                                                  AddressOf ToSingle,
                                                  AddressOf ToBinary,
                                                  AddressOf ToStringValue,
                                                  AddressOf ToStringValue,            ' Time is returned as string by SqlCleint!
                                                  AddressOf ToTimeOfDay,
                                                  AddressOf ToUInt16,
                                                  AddressOf ToUInt32,
                                                  AddressOf ToUInt64,
                                                  AddressOf ToVarNumeric,
                                                  AddressOf ToStringValue,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeography,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToGeometry,
                                                  AddressOf ToNotSupported
                      }

  ''' <summary>
  ''' Field initialisers, including the delegate table, run here, before any subclass constructor
  ''' sets Formatter or Null. The delegates read those fields only when invoked, so the later
  ''' assignments still take effect.
  ''' </summary>
  Protected Sub New()
  End Sub

  ''' <summary>Gets the conversion function for a given type.</summary>
  Friend Overridable Function GetConverter(type As DbTypeEx) As Func(Of Object, Object)
    ' The DbTypeEx value is the array index, so each table entry's position must equal the numeric
    ' value it serves. A value past the last entry throws IndexOutOfRangeException.
    Return ConvertFunctions(type)
  End Function

  ''' <summary>Gets the conversion function for a given type.</summary>
  Friend Overridable Function GetConverter(type As DbType) As Func(Of Object, Object)
    ' Maps to DbTypeEx and calls the overridable DbTypeEx overload, so a subclass that overrides
    ' that overload also changes this path.
    Dim x = type.GetDbTypeEx()
    Return GetConverter(x)
  End Function

  ''' <summary>Gets the conversion function for a given type.</summary>
  Friend Overridable Function GetConverter(type As Type) As Func(Of Object, Object)
    ' Follows the same route, starting from a CLR type.
    Dim x = type.GetDbTypeEx()
    Return GetConverter(x)
  End Function

  ''' <summary>Untyped is already converted to the proper type. Simply returns this to avoid overhead.</summary>
  Friend Overridable Function ToUntyped(value As Object) As Object
    ' Goes through ToObject virtually, so in ToStringConverters an untyped value is formatted
    ' according to its runtime type.
    Return ToObject(value)
  End Function

  ''' <summary>
  ''' The base conversions return the input unchanged. Subclasses override the ones their format
  ''' needs, and the table picks up those overrides.
  ''' </summary>
  Friend Overridable Function ToBinary(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToBitArray(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToBoolean(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToByte(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToCurrency(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDate(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDateTime(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDateTimeOffset(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDecimal(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDouble(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToDuration(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToGuid(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToInt16(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToInt32(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToInt64(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToObject(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToSByte(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToSingle(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToStringValue(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToTimeOfDay(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToUInt16(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToUInt32(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToUInt64(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToVarNumeric(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToGeography(value As Object) As Object
    Return value
  End Function
  Friend Overridable Function ToGeometry(value As Object) As Object
    Return value
  End Function
  ''' <summary>
  ''' None of the converters here override this, so values of unsupported types pass through
  ''' unchanged.
  ''' </summary>
  Friend Overridable Function ToNotSupported(value As Object) As Object
    Return value
  End Function

End Class

''' <summary>
''' Parses text into typed values. Each override maps Nothing to Null and then reads the input
''' through CStr, so a non-string input is first turned into its text.
''' </summary>
Friend MustInherit Class StringToConverters
  Inherits ValueConverters

  Protected Sub New()
  End Sub

  Friend Overrides Function ToBoolean(value As Object) As Object
    If value Is Nothing Then Return Null
    ' Checked first because CStr(True) gives True with a capital, which XmlConvert.ToBoolean
    ' rejects; it accepts only true, false, 1 and 0.
    If TypeOf (value) Is Boolean Then Return value
    Return XmlConvert.ToBoolean(CStr(value))
  End Function
  Friend Overrides Function ToByte(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToByte(CStr(value))
  End Function
  Friend Overrides Function ToSByte(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToSByte(CStr(value))
  End Function
  Friend Overrides Function ToInt16(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToInt16(CStr(value))
  End Function
  Friend Overrides Function ToInt32(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToInt32(CStr(value))
  End Function
  Friend Overrides Function ToInt64(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToInt64(CStr(value))
  End Function
  Friend Overrides Function ToUInt16(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToUInt16(CStr(value))
  End Function
  Friend Overrides Function ToUInt32(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToUInt32(CStr(value))
  End Function
  Friend Overrides Function ToUInt64(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToUInt64(CStr(value))
  End Function
  Friend Overrides Function ToDouble(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim d As Double
    ' NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding spaces, but
    ' no thousands separator. Text that fails to parse stays as the original object.
    If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
    Return value
  End Function
  Friend Overrides Function ToDecimal(value As Object) As Object
    If value Is Nothing Then Return Null
    Return XmlConvert.ToDecimal(CStr(value))
  End Function
  Friend Overrides Function ToSingle(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim f As Single
    If Single.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, f) Then Return f
    Return value
  End Function
  Friend Overrides Function ToGuid(value As Object) As Object
    If value Is Nothing Then Return Null
    Try
      ' Returns the canonical lowercase hyphenated string, not a Guid, so input in any other
      ' layout that parses comes back normalised. Text that is not a Guid is returned as it came.
      Return XmlConvert.ToGuid(CStr(value)).ToString()
    Catch e As FormatException    ' Sql Server Express may not support UUID at all! 
      Return value
    End Try
  End Function
  Friend Overrides Function ToDate(value As Object) As Object
    ' Calls the overridable ToDateTime, so the XML and JSON subclasses decide how a date-only
    ' value is read.
    Return ToDateTime(value)
  End Function
  Friend Overrides Function ToDateTimeOffset(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim s = TryCast(value, String)
    Dim x As DateTimeOffset
    ' Only string inputs are parsed. A value that is already typed, or text that ValueParser
    ' cannot read, is returned unchanged.
    If s IsNot Nothing AndAlso ValueParser.TryParse(s, Nothing, x) Then Return x
    Return value
  End Function
  Friend Overrides Function ToTimeOfDay(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim s = TryCast(value, String)
    Dim x As TimeSpan
    If s IsNot Nothing AndAlso ValueParser.TryParse(s, Nothing, x) Then Return x
    Return value
  End Function
  Friend Overrides Function ToDuration(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim s = TryCast(value, String)
    Dim x As TimeSpan
    ' Empty or non-string values pass through. Text starting with P is read as an ISO 8601
    ' duration, so PT1H30M gives 1:30:00, and malformed P text throws. Any other text goes to
    ' ValueParser.
    If Not String.IsNullOrEmpty(s) Then
      If s(0) = "P"c Then
        x = XmlConvert.ToTimeSpan(s)
        Return x
      ElseIf ValueParser.TryParse(s, Nothing, x) Then
        Return x
      End If
    End If
    Return value
  End Function
End Class

Friend Class XmlToConverters
  Inherits StringToConverters

  Public Sub New()
  End Sub

  Friend Overrides Function ToDateTime(value As Object) As Object
    If value Is Nothing Then Return Null
    ' Local mode converts text that carries an offset or Z to local time. Text that does not parse
    ' throws FormatException.
    Return XmlConvert.ToDateTime(CStr(value), XmlDateTimeSerializationMode.Local)
  End Function
End Class

Friend Class JsonToConverters
  Inherits StringToConverters

  Public Sub New()
  End Sub

  Friend Overrides Function ToDateTime(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim s = TryCast(value, String)
    Dim x As Date
    ' Non-string input, and text that TryParseJsonDate rejects, are returned as given.
    If s IsNot Nothing AndAlso ValueParser.TryParseJsonDate(s, x) Then Return x
    Return value
  End Function
  Friend Overrides Function ToObject(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim s = TryCast(value, String)
    If s Is Nothing Then Return value

    Dim d As Double
    Dim x As Date
    Dim b As Boolean
    ' A dot after the first character tries Double with only a sign and decimal point allowed, so
    ' 3.5 gives 3.5 but 1.5e3 does not parse. A hyphen after the first character tries a date,
    ' while -7 has its hyphen at position 0 and goes to the Integer branch. Every failed branch
    ' falls through to Boolean.TryParse, which accepts true or false in any case. Anything else,
    ' such as 12345678901, which is too large for Integer, is returned as the original string.
    If s.IndexOf("."c) > 0 Then
      If Double.TryParse(s, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, d) Then Return d
    ElseIf s.IndexOf("-"c) > 0 Then
      If ValueParser.TryParseJsonDate(s, x) Then Return x
    Else
      Dim n As Integer
      If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
    End If
    If Boolean.TryParse(s, b) Then Return b
    Return value
  End Function

End Class

''' <summary>
''' Formats typed values as text. Numeric kinds go through ToInteger or ToFloat, and the rest map
''' one-to-one onto Formatter methods.
''' </summary>
Friend MustInherit Class ToStringConverters
  Inherits ValueConverters

  ''' <summary>
  ''' Must be set by a derived constructor, because the methods below call it without a Nothing
  ''' check.
  ''' </summary>
  Protected Formatter As ValueFormatter

  Protected Sub New()
  End Sub

  Friend Overrides Function ToObject(value As Object) As Object
    If value Is Nothing Then Return Null
    Dim t = value.GetType()
    Dim type = t.GetDbTypeEx()
    ' Object and Untyped are mapped to String because their own table entries lead back to
    ' ToObject, which would then recurse without end.
    If type = DbTypeEx.Object OrElse type = DbTypeEx.Untyped Then type = DbTypeEx.String
    ' GetConverter is overridable, so the returned delegate runs this subclass's conversion for
    ' the value's type.
    Dim f = GetConverter(type)
    Return f.Invoke(value)
  End Function

  Friend Overridable Function ToInteger(value As Object) As Object
    Dim s = TryCast(value, String)
    If s Is Nothing Then     ' Not a string, format as iteger
      ' A value that is not a string, such as a typed number, goes straight to FormatInteger.
      Return Formatter.FormatInteger(value)
    End If
    Dim v As Object = Nothing
    ' Text is parsed first, so 42 is formatted as the Integer 42. Text that is not a number, such
    ' as abc, is written as an encoded string instead.
    If TryParseNumber(s, v) Then Return Formatter.FormatInteger(v)
    Return Formatter.FormatEncodedString(s)
  End Function

  Friend Overridable Function ToFloat(value As Object) As Object
    Dim s = TryCast(value, String)
    If s Is Nothing Then     ' Not a string, format as float (not single!)
      Return Formatter.FormatFloat(value)
    End If
    Dim v As Object = Nothing
    ' Works like ToInteger but calls FormatFloat. With JsonFormatter, the text 5 parses to the
    ' Integer 5 and is written as 5.0.
    If TryParseNumber(s, v) Then Return Formatter.FormatFloat(v)
    Return Formatter.FormatEncodedString(s)
  End Function

  ''' <summary>
  ''' With a dot, text of up to 15 characters (16 with a leading minus) is read as Double, which
  ''' keeps about 15 significant digits. Longer text, or a failed Double parse, tries Decimal.
  ''' Without a dot, up to 10 characters (11 with a minus) are read as Int32, and longer text, or a
  ''' failed Int32 parse, as Int64. So 0.25 gives a Double, 1234567890.123456 (17 characters) a Decimal, and 12345678901 a
  ''' Long. A dot at the first position does not count, so .5 is not taken as a number.
  ''' </summary>
  Private Shared Function TryParseNumber(s As String, ByRef value As Object) As Boolean
    If s Is Nothing Then Return False
    If s.IndexOf("."c) > 0 Then
      ' For example, -123456789012.12 is 16 characters with a leading minus, so it still tries
      ' Double first.
      If s.Length < 16 OrElse (s(0) = "-"c AndAlso s.Length < 17) Then
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
          value = d
          Return True
        End If
      End If
      Dim m As Decimal
      If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, m) Then
        value = m
        Return True
      End If
    Else
      If s.Length < 11 OrElse (s(0) = "-"c AndAlso s.Length < 12) Then
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
          value = n
          Return True
        End If
      End If
      Dim q As Long
      If Long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, q) Then
        value = q
        Return True
      End If
    End If
    ' Reached when every parse fails, for example for 1e5 (no dot, and NumberStyles.Integer allows
    ' no exponent) or abc. The value keeps whatever the caller passed in.
    Return False
  End Function

  Friend Overrides Function ToStringValue(value As Object) As Object
    ' Every table entry mapped to ToStringValue is written through FormatEncodedString, so the
    ' formatter's escaping and quoting apply.
    Return Formatter.FormatEncodedString(value)
  End Function
  Friend Overrides Function ToBoolean(value As Object) As Object
    Return Formatter.FormatBoolean(value)
  End Function
  Friend Overrides Function ToGuid(value As Object) As Object
    Return Formatter.FormatGuid(value)
  End Function
  Friend Overrides Function ToDate(value As Object) As Object
    Return Formatter.FormatDate(value)
  End Function
  Friend Overrides Function ToDateTime(value As Object) As Object
    Return Formatter.FormatDateTime(value)
  End Function
  Friend Overrides Function ToDateTimeOffset(value As Object) As Object
    Return Formatter.FormatDateTimeOffset(value)
  End Function
  Friend Overrides Function ToTimeOfDay(value As Object) As Object
    Return Formatter.FormatTime(value)
  End Function
  Friend Overrides Function ToDuration(value As Object) As Object
    Return Formatter.FormatDuration(value)
  End Function
  Friend Overrides Function ToGeometry(value As Object) As Object
    Return Formatter.FormatGeometry(value)
  End Function
  Friend Overrides Function ToGeography(value As Object) As Object
    Return Formatter.FormatGeography(value)
  End Function
  Friend Overrides Function ToBinary(value As Object) As Object
    Return Formatter.FormatBinary(value)
  End Function

  Friend Overrides Function ToByte(value As Object) As Object
    ' All integer widths share ToInteger, and all fractional kinds, including currency and
    ' decimal, share ToFloat. The formatter sees only the type of the given or parsed value.
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToCurrency(value As Object) As Object
    Return ToFloat(value)
  End Function
  Friend Overrides Function ToDecimal(value As Object) As Object
    Return ToFloat(value)
  End Function
  Friend Overrides Function ToDouble(value As Object) As Object
    Return ToFloat(value)
  End Function
  Friend Overrides Function ToInt16(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToInt32(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToInt64(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToSByte(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToSingle(value As Object) As Object
    Return ToFloat(value)
  End Function
  Friend Overrides Function ToUInt16(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToUInt32(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToUInt64(value As Object) As Object
    Return ToInteger(value)
  End Function
  Friend Overrides Function ToVarNumeric(value As Object) As Object
    Return ToFloat(value)
  End Function

End Class

''' <summary>
''' Null stays Nothing here, so ToObject returns Nothing for a Nothing input.
''' </summary>
Friend Class ToRawConverters
  Inherits ToStringConverters

  Friend Sub New()
    Formatter = RawFormatter.Instance
  End Sub
End Class

Friend Class ToRawUrlConverters
  Inherits ToRawConverters

  Friend Sub New()
    ' Runs after the ToRawConverters constructor and replaces its formatter; only the last
    ' assignment in the constructor chain counts.
    Formatter = RawUrlFormatter.Instance
  End Sub
End Class

Friend Class ToODataUrlConverters
  Inherits ToRawUrlConverters

  Friend Sub New()
    ' Runs after both base constructors, replacing the formatter again. It also sets Null to the
    ' unquoted null literal that ToObject returns for Nothing.
    Formatter = ODataUrlFormatter.Instance
    Null = "null"
  End Sub
End Class

Friend Class ToJsonConverters
  Inherits ToStringConverters

  Friend Sub New()
    ' Null matches JsonFormatter's NullValue, so ToObject and the formatter write the same null
    ' literal.
    Null = "null"
    Formatter = JsonFormatter.Instance
  End Sub
End Class

Friend Class ToODataJsonConverters
  Inherits ToJsonConverters

  ''' <summary>
  ''' Runs only the ToJsonConverters setup, so Formatter is JsonFormatter.Instance and Null is null.
  ''' </summary>
  Public Sub New()
    MyBase.New
  End Sub
End Class

End Namespace
