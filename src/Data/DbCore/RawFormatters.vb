' Turns typed values into text for several output syntaxes. RawFormatter writes plain
' invariant-culture text, and each subclass changes only what its syntax needs: URL escaping,
' OData quoting with type prefixes, or JSON quoting and escaping. The date and time format strings
' are protected instance fields, so JsonFormatter swaps in quoted versions in its constructor and
' reuses RawFormatter's methods unchanged, keeping the choice between 0, 3 and 7 fraction digits
' in one place. Each class hands out one shared instance through its own Instance property.
' Overridden members call one another virtually, so FormatDate ends in a subclass's
' FormatDateTime.
Imports System.Globalization
Imports System.Text

Namespace Data.DbCore

''' <summary>A formatter class that adds no encoding.</summary>
Friend Class RawFormatter
  Inherits ValueFormatter

  ''' <summary>
  ''' Filled on the first read of Instance and returned on every later read. Each subclass declares
  ''' its own field, so RawUrlFormatter.Instance returns a RawUrlFormatter and never the base
  ''' object.
  ''' </summary>
  Private Shared _Instance As RawFormatter

  ''' <summary>A singleton instance of this class.</summary>
  Friend Shared ReadOnly Property Instance As RawFormatter
    Get
      If _Instance Is Nothing Then _Instance = New RawFormatter()
      Return _Instance
    End Get
  End Property

  ' Default formats
  Protected DateFormat As String = "yyyy'-'MM'-'dd"
  ''' <summary>
  ''' Used only with TimeSpan values in FormatTime. The separators are quoted because TimeSpan
  ''' custom formats reject unquoted ':' and '.'. Here 'hh' is the hours within a day, so a day
  ''' count is not written.
  ''' </summary>
  Protected TimeFormat0 As String = "hh':'mm':'ss"
  Protected TimeFormat3 As String = "hh':'mm':'ss'.'fff"
  Protected TimeFormat7 As String = "hh':'mm':'ss'.'fffffff"
  ''' <summary>
  ''' The date-time formats use 'HH' for the 24-hour clock. The suffix 0, 3 or 7 is the number of
  ''' second-fraction digits that the methods below choose between.
  ''' </summary>
  Protected DateTimeFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss"
  Protected DateTimeFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff"
  Protected DateTimeFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff"
  ''' <summary>
  ''' The Z is a quoted literal, so it is written as is after the clock digits of the value passed
  ''' in.
  ''' </summary>
  Protected DateTimeZFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z'"
  Protected DateTimeZFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z'"
  Protected DateTimeZFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z'"
  ''' <summary>
  ''' zzz writes the offset as a sign, hours and minutes, for example +02:00.
  ''' </summary>
  Protected DateTimeOffsetFormat0 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'sszzz"
  Protected DateTimeOffsetFormat3 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz"
  Protected DateTimeOffsetFormat7 As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz"

  ''' <summary>
  ''' The field initialisers above run as part of this constructor, before a subclass constructor
  ''' body runs, which is what lets JsonFormatter overwrite them.
  ''' </summary>
  Friend Sub New()
  End Sub

  ''' <inheritdoc/>
  Friend Overrides Function FormatSimpleString(value As String) As Object
    ' A Nothing string maps to NullValue. ODataUrlFormatter and JsonFormatter replace NullValue
    ' with the text null.
    If value Is Nothing Then Return NullValue
    Return value
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatEncodedString(value As String) As Object
    If value Is Nothing Then Return NullValue
    Return value
  End Function

  Friend Overrides Function FormatGuid(value As Guid) As Object
    ' Guid.ToString() gives the 36-character hyphenated form with lowercase hex digits.
    Return value.ToString()
  End Function

  Friend Overrides Function FormatDate(value As Date) As Object
    ' A value at exact midnight has a Date equal to itself and is written date-only. Any time of
    ' day goes through the overridable FormatDateTime, so ODataUrlFormatter and ODataJsonFormatter
    ' send it on to their own form.
    Return If(value.Date = value, value.ToString(DateFormat, CultureInfo.InvariantCulture), FormatDateTime(value))
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDateTime(value As Date) As Object
    ' Ticks are 100 ns units. A remainder against TicksPerSecond means there is a fraction, and a
    ' remainder against TicksPerMillisecond means the fraction is finer than whole milliseconds.
    ' At 0.15 s past the second the remainder is 1,500,000 ticks, which divides by 10,000, so 3
    ' digits are written (.150). At 1,500,001 ticks it does not divide, so 7 digits are written
    ' (.1500001). Whole seconds get no fraction.
    Dim hasFraction = value.Ticks Mod TimeSpan.TicksPerSecond > 0
    Dim hasMs = hasFraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
    If hasMs Then Return value.ToString(DateTimeFormat7, CultureInfo.InvariantCulture)
    If hasFraction Then Return value.ToString(DateTimeFormat3, CultureInfo.InvariantCulture)
    Return value.ToString(DateTimeFormat0, CultureInfo.InvariantCulture)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDateTimeOffset(value As Date) As Object
    ' Uses the same digit choice as FormatDateTime but with the Z formats. The DateTimeOffset
    ' overload below writes the value's own offset instead.
    Dim hasFraction = value.Ticks Mod TimeSpan.TicksPerSecond > 0
    Dim hasMs = hasFraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
    If hasMs Then Return value.ToString(DateTimeZFormat7, CultureInfo.InvariantCulture)
    If hasFraction Then Return value.ToString(DateTimeZFormat3, CultureInfo.InvariantCulture)
    Return value.ToString(DateTimeZFormat0, CultureInfo.InvariantCulture)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDateTimeOffset(value As DateTimeOffset) As Object
    ' DateTimeOffset.Ticks counts the clock time as shown, so the fraction test matches the digits
    ' that get written.
    Dim hasFraction = value.Ticks Mod TimeSpan.TicksPerSecond > 0
    Dim hasMs = hasFraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
    If hasMs Then Return value.ToString(DateTimeOffsetFormat7, CultureInfo.InvariantCulture)
    If hasFraction Then Return value.ToString(DateTimeOffsetFormat3, CultureInfo.InvariantCulture)
    Return value.ToString(DateTimeOffsetFormat0, CultureInfo.InvariantCulture)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatTime(value As TimeSpan) As Object
    ' For a TimeSpan, 90.25 seconds is 902,500,000 ticks. That leaves 2,500,000 after whole
    ' seconds and 0 after whole milliseconds, so the 3-digit format gives 00:01:30.250.
    Dim hasFraction = value.Ticks Mod TimeSpan.TicksPerSecond > 0
    Dim hasMs = hasFraction AndAlso value.Ticks Mod TimeSpan.TicksPerMillisecond > 0
    If hasMs Then Return value.ToString(TimeFormat7, CultureInfo.InvariantCulture)
    If hasFraction Then Return value.ToString(TimeFormat3, CultureInfo.InvariantCulture)
    Return value.ToString(TimeFormat0, CultureInfo.InvariantCulture)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDuration(value As TimeSpan) As Object
    ' XmlConvert writes an ISO 8601 duration, for example PT1H30M for ninety minutes, with no
    ' quoting. The OData and JSON subclasses wrap the same text in their own quotes.
    Return Xml.XmlConvert.ToString(value)
  End Function

End Class

''' <summary>A formatter class that adds url encoding to ENCODED strings.</summary>
Friend Class RawUrlFormatter
  Inherits RawFormatter

  Private Shared _Instance As RawUrlFormatter

  ''' <summary>A singleton instance of this class.</summary>
  Friend Shared ReadOnly Property Instance As RawUrlFormatter
    Get
      If _Instance Is Nothing Then _Instance = New RawUrlFormatter()
      Return _Instance
    End Get
  End Property

  ''' <inheritdoc/>
  Friend Overrides Function FormatEncodedString(value As String) As Object
    If value Is Nothing Then Return NullValue
    ' Uri.EscapeDataString percent-encodes every character outside the unreserved set, so a space
    ' becomes %20. Simple strings are still written as RawFormatter writes them.
    Return Uri.EscapeDataString(value)
  End Function

End Class

''' <summary>A formatter class that adds OData encoding.</summary>
Friend Class ODataUrlFormatter
  Inherits RawFormatter

  Private Shared _Instance As ODataUrlFormatter

  ''' <summary>A singleton instance of this class.</summary>
  Friend Shared ReadOnly Property Instance As ODataUrlFormatter
    Get
      If _Instance Is Nothing Then _Instance = New ODataUrlFormatter()
      Return _Instance
    End Get
  End Property

  Friend Sub New()
    ' Set after the RawFormatter constructor has run, so it replaces the base NullValue for this
    ' instance only. The null literal is written unquoted.
    NullValue = "null"
    DurationStringFormat = "'{0}'"
  End Sub

  ''' <inheritdoc/>
  Friend Overrides Function FormatEncodedString(value As String) As Object
    If value Is Nothing Then Return NullValue
    ' Embedded single quotes are doubled before escaping, so it's becomes 'it''s' with the inner
    ' text then percent-encoded. The outer quotes are added after EscapeDataString, so they are
    ' never encoded.
    Return "'" & Uri.EscapeDataString(value.Replace("'", "''")) & "'"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDateTime(value As Date) As Object
    ' Plain DateTime values take the Z form with 0, 3 or 7 fraction digits. FormatDate also lands
    ' here for values that have a time part.
    Return FormatDateTimeOffset(value)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDuration(value As TimeSpan) As Object
    Return "'" & Xml.XmlConvert.ToString(value) & "'"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatGeometry(value As Object) As Object
    If value Is Nothing Then Return NullValue
    ' The prefix marks the literal's kind. The value's text gets the same quote doubling and
    ' escaping as encoded strings.
    Return "geometry'" & Uri.EscapeDataString(value.ToString().Replace("'", "''")) & "'"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatGeography(value As Object) As Object
    If value Is Nothing Then Return NullValue
    Return "geography'" & Uri.EscapeDataString(value.ToString().Replace("'", "''")) & "'"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatBinary(value As Object) As Object
    If value Is Nothing Then Return NullValue
    ' MyBase.FormatBinary supplies the inner text, which is wrapped as binary'...'. A Nothing
    ' value returns the null literal before the base method is called.
    Return "binary'" & MyBase.FormatBinary(value) & "'"
  End Function

End Class

''' <summary>A formatter class that adds JSON encoding to strings.</summary>
Friend Class JsonFormatter
  Inherits RawFormatter

  Private Shared _Instance As JsonFormatter

  Friend Shared ReadOnly Property Instance As JsonFormatter
    Get
      If _Instance Is Nothing Then _Instance = New JsonFormatter()
      Return _Instance
    End Get
  End Property

  ''' <summary>
  ''' JsonEncode puts a backslash before these characters, and control characters are also replaced
  ''' by their escape letter or a u with four hex digits.
  ''' </summary>
  Private Shared ReadOnly QuotedChars() As Char = New Char() {"\"c, """"c}.Concat(Enumerable.Range(0, 32).Select(Function(i) ChrW(i))).ToArray()

  Friend Sub New()
    NullValue = "null"

    ' Each format is RawFormatter's with a quoted literal '"' added at both ends. ToString
    ' therefore returns a finished JSON string, and the shared digit-choosing methods need no
    ' change.
    DateFormat = "'""'yyyy'-'MM'-'dd'""'"
    TimeFormat0 = "'""'hh':'mm':'ss'""'"
    TimeFormat3 = "'""'hh':'mm':'ss'.'fff'""'"
    TimeFormat7 = "'""'hh':'mm':'ss'.'fffffff'""'"
    DateTimeFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'""'"
    DateTimeFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'""'"
    DateTimeFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'""'"
    DateTimeZFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'Z''""'"
    DateTimeZFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff'Z''""'"
    DateTimeZFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffff'Z''""'"
    DateTimeOffsetFormat0 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'sszzz'""'"
    DateTimeOffsetFormat3 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffzzz'""'"
    DateTimeOffsetFormat7 = "'""'yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffzzz'""'"

    ' These composite formats wrap their {0} argument in double quotes.
    DateTimeStringFormat = """{0}"""
    DurationStringFormat = """{0}"""

  End Sub

  ''' <summary>JSON encodes a value.</summary>
  Friend Shared Function JsonEncode(value As String) As String
    ' Nothing gives the unquoted null literal directly, not NullValue.
    If value Is Nothing Then Return "null"
    ' Searches backward from the last character that needs escaping. If there is none, the text is
    ' only wrapped in quotes and no StringBuilder is built.
    Dim index = value.LastIndexOfAny(QuotedChars)
    If index < 0 Then Return """" & value & """"

    Dim builder As New StringBuilder(value)
    ' Working right to left means each insertion shifts only later characters. The index, found in
    ' the unchanged value, therefore still points at the same character in builder.
    Do While index >= 0
      Select Case builder(index)
        Case ControlChars.Cr : builder(index) = "r"c
        Case ControlChars.Lf : builder(index) = "n"c
        Case ControlChars.Tab : builder(index) = "t"c
        Case ControlChars.FormFeed : builder(index) = "f"c
        Case Is < " "c
          Dim code = "u" & AscW(builder(index)).ToString("x4", CultureInfo.InvariantCulture)
          builder.Remove(index, 1).Insert(index, code)
      End Select
      builder.Insert(index, "\"c)
      ' Stops at position 0 because index - 1 would be -1, which LastIndexOfAny rejects as a start
      ' index.
      If index = 0 Then Exit Do
      index = value.LastIndexOfAny(QuotedChars, index - 1)
    Loop
    ' Quotes go on last. For the input a"b, the loop has already made a\"b, and the result is
    ' "a\"b".
    builder.Insert(0, """"c)
    builder.Append(""""c)
    Return builder.ToString()
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatSimpleString(value As String) As Object
    If value Is Nothing Then Return NullValue
    ' Adds quotes but no escaping, unlike FormatEncodedString.
    Return """" & value & """"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatEncodedString(value As String) As Object
    Return JsonEncode(value)
  End Function

  Friend Overrides Function FormatFloat(value As Object) As Object
    If value Is Nothing Then Return NullValue
    ' Invariant culture keeps the dot as the decimal separator. A result with no dot or exponent
    ' gets .0 appended, so 5 is written as 5.0, while 1E+20 passes unchanged.
    Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
    Return If(text.IndexOfAny({"."c, "E"c, "e"c}) < 0, text & ".0", text)
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatGuid(value As Guid) As Object
    ' Writes the same 36-character text as RawFormatter, wrapped in double quotes.
    Return """" & value.ToString() & """"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatDuration(value As TimeSpan) As Object
    Return """" & Xml.XmlConvert.ToString(value) & """"
  End Function

  ''' <inheritdoc/>
  Friend Overrides Function FormatBinary(value As Object) As Object
    If value Is Nothing Then Return NullValue
    ' The base text goes through FormatSimpleString, which adds the quotes.
    Return MyBase.FormatBinary(value)
  End Function

End Class

''' <summary>
''' JSON formatting in which plain DateTime values go through FormatDateTimeOffset, so they take the
''' quoted Z forms.
''' </summary>
Friend Class ODataJsonFormatter
  Inherits JsonFormatter

  Private Shared _Instance As ODataJsonFormatter

  ''' <summary>A singleton instance of this class.</summary>
  Friend Shared ReadOnly Property Instance As ODataJsonFormatter
    Get
      If _Instance Is Nothing Then _Instance = New ODataJsonFormatter()
      Return _Instance
    End Get
  End Property

  ''' <inheritdoc/>
  Friend Overrides Function FormatDateTime(value As Date) As Object
    ' Picks the Date overload, so the quoted Z formats are used. FormatDate reaches here too for
    ' values that have a time of day.
    Return FormatDateTimeOffset(value)
  End Function

End Class

End Namespace
