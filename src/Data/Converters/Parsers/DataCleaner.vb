' Guesses a data type for each column of a two-dimensional object array and prepares those columns
' for conversion. The array is indexed as (column, row), and row 0 holds the column headers.
' GetColumns samples up to 100 data rows per column through TestType. TestType narrows fresh
' copies of the candidate cultures from GetNumberFormats and date patterns from GetDateFormats as
' it tries each value, and records a type, culture and date format on an InputColumn. CleanArray
' then passes each number or date-time column, with its recorded culture or format, to the
' column-wide conversion, while caller-supplied name sets can force a column to string or number.
' FmtField is a separate holder of string fields with a helper that strips surrounding quotes.
Imports System.Globalization
Imports Galtario.Data.Converters.Parsers

Namespace Data.Converters.Parsers
<System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE0079")>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Reliability", "CA2007")>
Partial Friend NotInheritable Class DataCleaner
    ''' <summary>
    ''' The private constructor blocks instantiation, because every member of the class is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new list on each call, so callers may remove entries without affecting other
    ''' callers. The four entries cover the combinations of dot or comma as the decimal separator
    ''' with comma, dot or space as the group separator. TestType relies on this order, because
    ''' after pruning it takes the first surviving entry as the column culture.
    ''' </summary>
    Friend Shared Function GetNumberFormats() As IList(Of CultureInfo)
        ' Four separate culture instances are created so that each one can have its separators
        ' overwritten independently below.
        Dim numberFormats As New List(Of CultureInfo) From {
            New CultureInfo(""),
            New CultureInfo(""),
            New CultureInfo(""),
            New CultureInfo("")
        }

        ' Dot for decimals and comma for grouping, so "1,234.5" parses as 1234.5.
        With numberFormats(0).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = ","
            .CurrencyGroupSeparator = ","
        End With

        ' Dot for decimals and space for grouping, so "1 234.5" parses as 1234.5.
        With numberFormats(1).NumberFormat
            .NumberDecimalSeparator = "."
            .CurrencyDecimalSeparator = "."
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        ' Comma for decimals and dot for grouping, so "1.234,5" parses as 1234.5; this is the only
        ' entry that TestCanDouble's three-dot check can remove.
        With numberFormats(2).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = "."
            .CurrencyGroupSeparator = "."
        End With

        ' Comma for decimals and space for grouping, so "1 234,5" parses as 1234.5.
        With numberFormats(3).NumberFormat
            .NumberDecimalSeparator = ","
            .CurrencyDecimalSeparator = ","
            .NumberGroupSeparator = " "
            .CurrencyGroupSeparator = " "
        End With

        Return numberFormats
    End Function

    ''' <summary>
    ''' Returns a new ordered list of culture and pattern pairs: standard patterns under en-US, the
    ''' same standard patterns under the invariant culture, then custom invariant patterns. TestType
    ''' keeps only the patterns that parse every sampled value, and without a preferred format it
    ''' picks the first survivor, so earlier entries win ties.
    ''' </summary>
    Friend Shared Function GetDateFormats() As IList(Of Tuple(Of CultureInfo, String))

        Dim dateFormats As New List(Of Tuple(Of CultureInfo, String))

        Dim culture As CultureInfo = New CultureInfo("en-US")

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "g"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "G"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "D"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "f"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "F"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "O"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "R"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "s"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "t"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "T"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "u"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "U"))

        '' Invariant culture

        culture = CultureInfo.InvariantCulture

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "g"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "G"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "D"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "f"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "F"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "O"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "R"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "s"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "t"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "T"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "u"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "U"))

        ' Custom ISO-like patterns run from the most precise to the least precise, because
        ' TryParseExact needs the whole string to match a single pattern.
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm:ss.fff"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyy-MM-dd"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm:ss.fff"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "yyyyMMdd"))

        ' The backslash escapes make "/" and "." literal characters instead of the culture's date
        ' separator, so "5/6/2020" and "5.6.2020" can both match.
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yyyy"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\/M\/yy"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d\.M\.yyyy"))

        ' Month-first twins of the day-first patterns above; an ambiguous value such as "5/6/2020"
        ' keeps both kinds, and the preferred format in TestType chooses between them.
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yyyy"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\/d\/yy"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "M\.d\.yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yyyy"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "d-MMM-yy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy HH:mm:ss"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy HH:mm"))
        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "MMM d, yyyy"))

        dateFormats.Add(New Tuple(Of CultureInfo, String)(culture, "dd MMM yyyy"))

        Return dateFormats
    End Function

    ''' <summary>
    ''' Returns a new set with the same markers as EmptyValues, so a caller can modify it without
    ''' touching the shared set. It uses the default comparer, so matching is case-sensitive: "N/A"
    ''' is a marker but "n/a" is not.
    ''' </summary>
    Friend Shared Function GetEmptyValues2() As ISet(Of String)
        Dim emptyValues As New HashSet(Of String) From {"--", "-", "N/A", "null", "n.a."}
        Return emptyValues
    End Function

    ''' <summary>
    ''' A shared set of missing-value markers used by GetColumns and CleanArray. Matching is
    ''' case-sensitive, and any change to the set affects every later call.
    ''' </summary>
    Friend Shared ReadOnly Property EmptyValues As HashSet(Of String) =
        New HashSet(Of String) From {"--", "-", "N/A", "null", "n.a."}

    ''' <summary>
    ''' Parses a caller's list of column names into a case-insensitive set. The list may be
    ''' separated by commas or by semicolons, and whichever split gives more pieces is used. Names
    ''' are not trimmed, so "a, b" yields "a" and " b". A null or empty input gives an empty set.
    ''' </summary>
    Friend Shared Function GetFieldSet(stringFields As String) As ISet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(stringFields) Then Return result

        Dim listByComma As String() = stringFields.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim listBySemicolon As String() = stringFields.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)

        ' On a tie the semicolon split wins. For example, "a,b;c" gives two pieces either way, so
        ' the result is {"a,b", "c"}.
        Dim cols As String() = If(listBySemicolon.Length >= listByComma.Length, listBySemicolon, listByComma)
        For Each m As String In cols
            result.Add(m)
        Next
        Return result
    End Function

    ''' <summary>
    ''' When True, TestCanDouble rejects any value longer than 15 characters, so long numeric codes
    ''' stay strings instead of being read as numbers.
    ''' </summary>
    Friend Shared Property KeepLongAsString As Boolean

#Region "CleanArray"
    ''' <summary>
    ''' Runs type detection with no preferred date format and no forced columns, then converts the
    ''' array.
    ''' </summary>
    Friend Shared Sub CleanArray(arr As Object(,))
        CleanArray(arr, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A new column list is created here because GetColumns clears and refills the list it
    ''' receives.
    ''' </summary>
    Friend Shared Sub CleanArray(arr As Object(,), inputDateFormat As String,
                                 stringColumns As ISet(Of String), numberColumns As ISet(Of String))
        Dim columns As New List(Of InputColumn)
        CleanArray(arr, inputDateFormat, stringColumns, numberColumns, columns)
    End Sub
    ''' <summary>
    ''' Detection always runs before conversion, because CleanArray(arr, columns) relies on the
    ''' DataType, Culture and DateFormat that GetColumns stores on each column.
    ''' </summary>
    Friend Shared Sub CleanArray(arr As Object(,), inputDateFormat As String,
                          stringColumns As ISet(Of String), numberColumns As ISet(Of String),
                          columns As IList(Of InputColumn))
        GetColumns(arr, inputDateFormat, stringColumns, numberColumns, columns)
        CleanArray(arr, columns)
    End Sub

    ''' <summary>
    ''' Only number and date-time columns are handed on for conversion; string, boolean and
    ''' undetected columns are left as they are. A null or empty column list does nothing.
    ''' </summary>
    Friend Shared Sub CleanArray(arr As Object(,), columns As IList(Of InputColumn))
        If columns Is Nothing OrElse columns.Count = 0 Then
            Return
        End If

        For Each col As InputColumn In columns
            Select Case col.DataType
                Case DataType.NumberType
                    ' The culture may still be Nothing when no surviving cultures agreed on a
                    ' decimal separator and no other column supplied a default.
                    ChangeToDouble(arr, col.DataIndex,
                                   EmptyValues,
                                   col.Culture, col.DataType)
                Case DataType.DateTimeType
                    ChangeToDate(arr, col.DataIndex, EmptyValues, col.DateFormat, col.DataType)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Fills columns with one InputColumn per array column, in column order, including columns
    ''' whose type stays undetected. The list is cleared first, so a reused list never mixes results
    ''' from two arrays.
    ''' </summary>
    Friend Shared Sub GetColumns(arr As Object(,), inputDateFormat As String,
                                 stringColumns As ISet(Of String), numberColumns As ISet(Of String),
                                 columns As IList(Of InputColumn))
        columns.Clear()

        If arr Is Nothing Then Return
        If arr.GetLength(0) = 0 Then Return

        Dim numberFormats As IList(Of CultureInfo) = GetNumberFormats()
        Dim dateFormats As IList(Of Tuple(Of CultureInfo, String)) = GetDateFormats()

        ' This is the last row index to sample. Row 0 is the header, so TestType reads rows 1
        ' through this value. For example, 250 rows gives 100, so rows 1 to 100 are sampled, and
        ' 50 rows gives 49, so every data row is sampled. When the array has only a header row the
        ' value is 0, and TestType then reads row 0 itself.
        Dim valueCount As Integer = If(arr.GetLength(1) > 100, 100, arr.GetLength(1) - 1)

        ' Holds the culture from the last successfully detected column. After the loop it is given
        ' to number columns that ended up without a culture.
        Dim defaultCulture As CultureInfo = Nothing

        For m As Integer = 0 To arr.GetLength(0) - 1
            Dim ic As New InputColumn With {
                .ColumnName = CStr(arr(m, 0)),
                .DataIndex = m
            }
            ' The column is added before its type is known, so its position in columns always
            ' matches its DataIndex.
            columns.Add(ic)

            ' A name in stringColumns skips detection entirely.
            If Not String.IsNullOrEmpty(ic.ColumnName) AndAlso
                    stringColumns IsNot Nothing AndAlso
                    stringColumns.Contains(ic.ColumnName) Then
                ic.DataType = DataType.StringType
            Else
                ' Copies are needed because TestType removes formats that fail, and each column
                ' must start from the full candidate lists.
                Dim numberFormatsX As New List(Of CultureInfo)(numberFormats)
                Dim dateFormatsX As New List(Of Tuple(Of CultureInfo, String))(dateFormats)
                ' TestType reports its findings back into ic through ByRef arguments, and it
                ' returns False when the sampled values fit no single type.
                If TestType(arr, m, valueCount, EmptyValues, numberFormatsX,
                        dateFormatsX, ic.DataType, ic.Culture, ic.DateFormat,
                        inputDateFormat) Then
                    If ic.Culture IsNot Nothing Then
                        defaultCulture = ic.Culture
                    End If
                    ' A name in numberColumns overrides a detected boolean or date type with
                    ' NumberType, but the culture found by detection is kept.
                    If Not String.IsNullOrEmpty(ic.ColumnName) AndAlso
                        numberColumns IsNot Nothing AndAlso
                        numberColumns.Contains(ic.ColumnName) Then
                        ic.DataType = DataType.NumberType
                    End If
                Else
                    ' When detection fails, a forced number column gets NumberType with no
                    ' culture, which the default-culture pass below may fill in.
                    If Not String.IsNullOrEmpty(ic.ColumnName) AndAlso
                    numberColumns IsNot Nothing AndAlso
                    numberColumns.Contains(ic.ColumnName) Then
                        ic.DataType = DataType.NumberType
                    Else
                        Continue For
                    End If
                End If
            End If
        Next

        ' For example, if one column detected comma decimals and another column contained only
        ' values such as "1234", which left both decimal separators possible and so no culture,
        ' the second column receives the comma-decimal culture.
        If defaultCulture IsNot Nothing Then
            For Each ic As InputColumn In columns
                If ic.DataType = DataType.NumberType AndAlso
                        ic.Culture Is Nothing Then
                    ic.Culture = defaultCulture
                End If
            Next
        End If
    End Sub

#End Region
#Region "Convert an array item"
    ''' <summary>
    ''' Converts one value to Double or Decimal and returns False only when a non-empty string fails
    ''' to parse; in that case the value is left unchanged. Null and non-string values return True
    ''' untouched, although Double and Decimal values can still set hasDecimals. hasDecimals is only
    ''' ever set and never cleared, so a caller can carry it across a whole column.
    ''' </summary>
    Private Shared Function ChangeToDouble(ByRef value As Object,
                                           emptyValues As ISet(Of String),
                                           culture As CultureInfo,
                                           ByRef hasDecimals As Boolean) As Boolean
        If value Is Nothing Then
            Return True
        End If

        Dim valueString As String = TryCast(value, String)
        If valueString Is Nothing Then
            If TypeOf value Is Double Then
                Dim dtempDouble As Double = CDbl(value)
                If Math.Floor(dtempDouble) <> Math.Ceiling(dtempDouble) Then
                    hasDecimals = True
                End If
            ElseIf TypeOf value Is Decimal Then
                Dim dtempDecimal As Decimal = CDec(value)
                If Math.Floor(dtempDecimal) <> Math.Ceiling(dtempDecimal) Then
                    hasDecimals = True
                End If
            End If
            Return True
        ElseIf String.IsNullOrEmpty(valueString) Then
            value = Nothing
            Return True
        ElseIf emptyValues.Contains(valueString) Then
            value = Nothing
            Return True
        ElseIf String.Equals(valueString, "nan", StringComparison.Ordinal) Then
            value = Nothing
            Return True
        End If

        Dim hasPercentSign As Boolean = False
        ' A trailing percent sign is removed before parsing and applied afterwards. For example,
        ' "12.5%" becomes 12.5 × 0.01 = 0.125. A lone "%" is kept and then fails to parse.
        If valueString.Length > 1 AndAlso valueString.EndsWith("%", StringComparison.Ordinal) Then
            hasPercentSign = True
            valueString = valueString.Substring(0, valueString.Length - 1)
        End If

        ' Strings of up to 15 characters are parsed as Double. Longer strings are parsed as
        ' Decimal, which keeps more significant digits than Double can hold.
        If valueString.Length < 16 Then
            Dim dtempDouble As Double
            ' The column culture is tried first with NumberStyles.Any, and the invariant culture
            ' is tried as a fallback. If culture is Nothing, the first attempt uses the current
            ' culture, as .NET does for a null format provider.
            If Double.TryParse(valueString, NumberStyles.Any, culture, dtempDouble) OrElse
                    Double.TryParse(valueString, NumberStyles.Number,
                                    CultureInfo.InvariantCulture, dtempDouble) Then
                If hasPercentSign Then
                    dtempDouble *= 0.01
                End If

                value = dtempDouble

                If Not hasDecimals Then
                    If Math.Floor(dtempDouble) <> Math.Ceiling(dtempDouble) Then
                        hasDecimals = True
                    End If
                End If
                Return True
            End If
        Else
            Dim dtempDecimal As Decimal
            If Decimal.TryParse(valueString, NumberStyles.Any, culture, dtempDecimal) OrElse
                    Decimal.TryParse(valueString, NumberStyles.Number,
                                    CultureInfo.InvariantCulture, dtempDecimal) Then
                If hasPercentSign Then
                    dtempDecimal *= 0.01D
                End If

                value = dtempDecimal

                If Not hasDecimals Then
                    If Math.Floor(dtempDecimal) <> Math.Ceiling(dtempDecimal) Then
                        hasDecimals = True
                    End If
                End If
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parses one string with a single exact pattern and its culture. Null stays Nothing, and
    ''' EmptyValues markers or "nan" become Nothing; in all three cases the function returns True.
    ''' An empty string is not among the markers, so it reaches TryParseExact, fails, and returns
    ''' False with the value unchanged.
    ''' </summary>
    Private Shared Function ChangeToDate(ByRef value As Object,
                                         emptyValues As ISet(Of String),
                                         dateFormat As Tuple(Of CultureInfo, String)) As Boolean
        If value Is Nothing Then
            Return True
        Else
            Dim valueString As String = CStr(value)
            If emptyValues.Contains(valueString) Then
                value = Nothing
            ElseIf String.Equals(valueString, "nan", StringComparison.Ordinal) Then
                value = Nothing
            Else
                Dim dateValue As Date
                ' NoCurrentDateDefault gives a time-only value such as "14:30" the date 0001-01-01
                ' instead of today's date.
                If Date.TryParseExact(valueString, dateFormat.Item2,
                                      dateFormat.Item1, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
                    value = dateValue
                Else
                    Return False
                End If
            End If
            Return True
        End If
    End Function

#End Region
#Region "Guess the type of a set of values"
    ''' <summary>
    ''' Samples rows of one column and decides whether it is boolean, number or date-time. It
    ''' narrows numberFormats and dateFormats in place and writes the type, culture and date format
    ''' through ByRef arguments. It returns False when the column already has a type, or when the
    ''' non-empty sampled values do not all fit one type; culture and dateFormat may still have been
    ''' set in that case.
    ''' </summary>
    Private Shared Function TestType(arr As Object(,),
                                     columnIndex As Integer,
                                     testValueCount As Integer,
                                     emptyValues As ISet(Of String),
                                     numberFormats As IList(Of CultureInfo),
                                     dateFormats As IList(Of Tuple(Of CultureInfo, String)),
                                     ByRef columnDatatype As DataType,
                                     ByRef culture As CultureInfo,
                                     ByRef dateFormat As Tuple(Of CultureInfo, String),
                                     preferredDateFormat As String) As Boolean

        If columnDatatype <> DataType.Unknown Then
            Return False
        End If

        ' These flags start True and are cleared by TestCanDouble once a value shows that comma or
        ' dot cannot be a group separator.
        Dim canNumberGroupComma As Boolean = True
        Dim canNumberGroupDot As Boolean = True

        Dim minDate As Date = Date.MaxValue
        Dim maxDate As Date = Date.MinValue

        ' This counts non-empty sampled values, and each can-counter below is compared with it to
        ' decide whether every value fits a type.
        Dim hasValues As Integer = 0

        Dim canDouble As Integer = 0
        Dim canDate2 As Integer = 0
        Dim canBoolean As Integer = 0

        ' Each flag stays True until the first value that fails its test, after which that test is
        ' skipped. The matching counter above counts the values that passed while the flag was
        ' still True.
        Dim canDouble2 As Boolean = True
        Dim canDate3 As Boolean = True
        Dim canBoolean2 As Boolean = True

        For m As Integer = If(testValueCount = 0, 0, 1) To testValueCount
            Dim value As Object = arr(columnIndex, m)

            If value Is Nothing Then
                Continue For
            ElseIf TypeOf value Is String Then
                Dim s As String = CStr(value)
                If String.IsNullOrEmpty(s) OrElse emptyValues.Contains(s) OrElse
                    String.Equals(s, "nan", StringComparison.Ordinal) Then
                    Continue For
                Else
                    hasValues += 1

                    If canDouble2 Then
                        TestCanDouble(s, numberFormats, canNumberGroupComma, canNumberGroupDot, canDouble2)
                        If canDouble2 Then
                            canDouble += 1
                        End If
                    End If
                    If canDate3 Then
                        TestCanDate(s, dateFormats, minDate, maxDate, canDate3)
                        If canDate3 Then
                            canDate2 += 1
                        End If
                    End If
                    If canBoolean2 Then
                        If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then
                            canBoolean += 1
                        Else
                            canBoolean2 = False
                        End If
                    End If
                    ' Stops sampling early once no number or date formats remain and boolean is
                    ' ruled out.
                    If numberFormats.Count = 0 AndAlso dateFormats.Count = 0 AndAlso
                            canBoolean2 = False Then
                        Exit For
                    End If
                End If
            Else
                hasValues += 1

                ' Typed cells that are not strings count toward one type directly, without any
                ' format narrowing. A Boolean cell rules out number and date but is not counted as
                ' a boolean.
                If IsNumeric(value) Then
                    canDate3 = False
                    canBoolean2 = False
                    canDouble += 1
                ElseIf IsDate(value) Then
                    canDouble2 = False
                    canBoolean2 = False
                    canDate2 += 1
                ElseIf TypeOf value Is Boolean Then
                    canDouble2 = False
                    canDate3 = False
                End If

                If Not canDouble2 AndAlso Not canDate3 Then
                    Exit For
                End If
            End If
        Next

        ' Boolean requires every string sampled to be "true" or "false" in any letter case, and no
        ' value that passed as a number or a date.
        If canBoolean > 0 AndAlso canBoolean2 AndAlso
                canDouble = 0 AndAlso canDate2 = 0 Then
            columnDatatype = DataType.BooleanType
            Return True
        End If

        ' Drops the cultures whose group separator was ruled out. For example, if "1,5" was
        ' sampled, comma cannot be a group separator, so the dot-decimal, comma-group culture is
        ' removed.
        If canDouble > 0 Then
            For j As Integer = numberFormats.Count - 1 To 0 Step -1
                If numberFormats(j).NumberFormat.NumberGroupSeparator = "," AndAlso
                    Not canNumberGroupComma Then
                    numberFormats.RemoveAt(j)

                ElseIf numberFormats(j).NumberFormat.NumberGroupSeparator = "." AndAlso
                    Not canNumberGroupDot Then
                    numberFormats.RemoveAt(j)
                End If
            Next
        End If

        ' A column that parses both as numbers and as dates is treated as dates only if more than
        ' five rows were sampled and every parsed date lies between 1970-01-01 and five years from
        ' now. For example, a column of values like "20230115" qualifies, while plain counts such
        ' as "100" fail every date pattern and stay numbers.
        If canDate2 > 0 AndAlso dateFormats.Count > 0 AndAlso
                canDouble > 0 AndAlso numberFormats.Count > 0 AndAlso
                testValueCount > 5 AndAlso
                minDate >= New Date(1970, 1, 1) AndAlso maxDate < Now.AddYears(5) Then
            columnDatatype = DataType.DateTimeType
            dateFormat = dateFormats(0)
            Return True
        End If

        ' A culture is chosen only if every surviving format agrees on the decimal separator. For
        ' example, "1234" passes all four formats, which leaves both "." and "," possible, so
        ' culture becomes Nothing and GetColumns may later fill it in.
        If canDouble > 0 AndAlso numberFormats.Count > 0 Then
            culture = numberFormats(0)
            Dim decimalSeparator As String = numberFormats(0).NumberFormat.NumberDecimalSeparator
            For k As Integer = 1 To numberFormats.Count - 1
                If Not String.Equals(decimalSeparator,
                                    numberFormats(k).NumberFormat.NumberDecimalSeparator,
                                    StringComparison.Ordinal) Then
                    culture = Nothing
                    Exit For
                End If
            Next
        End If

        If canDate2 > 0 AndAlso dateFormats.Count > 0 Then
            ' The first character of the preferred format, in any letter case, selects the first
            ' surviving pattern that starts with the same character. For example, a preferred
            ' "M/d/yyyy" selects the first survivor beginning with "m" or "M"; if none matches,
            ' the first survivor is used.
            If dateFormats.Count = 1 OrElse String.IsNullOrEmpty(preferredDateFormat) Then
                dateFormat = dateFormats(0)
            Else
                Dim month1 As String = preferredDateFormat.Substring(0, 1)
                dateFormat = dateFormats(0)
                For Each format1 As Tuple(Of CultureInfo, String) In dateFormats
                    If String.Equals(format1.Item2.Substring(0, 1), month1,
                                     StringComparison.OrdinalIgnoreCase) Then
                        dateFormat = format1
                        Exit For
                    End If
                Next
            End If
        End If

        ' The type is Number or DateTime only if every non-empty sampled value passed that test; a
        ' single exception makes the method return False.
        If canDouble > 0 AndAlso canDouble = hasValues Then
            'all values can be number
            columnDatatype = DataType.NumberType

        ElseIf canDate2 > 0 AndAlso canDate2 = hasValues Then
            columnDatatype = DataType.DateTimeType
        Else
            Return False
        End If

        Return True
    End Function
#End Region
#Region "Lower level methods"
    ''' <summary>
    ''' Checks one string against the remaining number cultures, removes the cultures that fail, and
    ''' updates the group-separator flags. canDouble is set to False for long values when
    ''' KeepLongAsString is on, for leading-zero codes, and when no culture parses the value. In
    ''' that last case the culture list is left unchanged.
    ''' </summary>
    Private Shared Sub TestCanDouble(s As String,
                                     numberFormats As IList(Of CultureInfo),
                                     ByRef canNumberGroupComma As Boolean,
                                     ByRef canNumberGroupDot As Boolean,
                                     ByRef canDouble As Boolean)
        If s.Length > 15 AndAlso KeepLongAsString Then
            canDouble = False
            Return
        End If
        ' Values such as "007" or "0123" are rejected so that codes with leading zeros are not
        ' read as numbers. "0", "0.5" and "0,5" still pass.
        If s.StartsWith("0", StringComparison.Ordinal) AndAlso
            Not s.StartsWith("0.", StringComparison.Ordinal) AndAlso
            Not s.StartsWith("0,", StringComparison.Ordinal) AndAlso
            Not String.Equals(s, "0", StringComparison.Ordinal) Then
            canDouble = False
            Return
        End If
        If s.Length > 1 AndAlso s.StartsWith("+", StringComparison.Ordinal) Then
            s = s.Substring(1)
        End If
        If s.Length > 1 AndAlso s.EndsWith("%", StringComparison.Ordinal) Then
            s = s.Substring(0, s.Length - 1)
        End If

        '' Testing with all possible number formats
        If numberFormats.Count > 0 Then
            Dim deleteFormats As New List(Of Integer)
            Dim valueD As Double
            ' Indexes are collected from the highest to the lowest, so removing them in that order
            ' never shifts an index that is still waiting to be removed.
            For j As Integer = numberFormats.Count - 1 To 0 Step -1
                If Not Double.TryParse(s, NumberStyles.Any, numberFormats(j), valueD) Then
                    deleteFormats.Add(j)
                End If
            Next

            If deleteFormats.Count = numberFormats.Count Then
                canDouble = False
                Return
            Else
                For Each j As Integer In deleteFormats
                    numberFormats.RemoveAt(j)
                Next
                If numberFormats.Count = 1 AndAlso numberFormats(0).NumberFormat.NumberGroupSeparator = "." Then
                    Dim split1 As String() = s.Split("."c)
                    If split1.Length = 4 Then
                        numberFormats.RemoveAt(0)
                    End If
                End If

                canDouble = canDouble AndAlso numberFormats.Count > 0
            End If
        End If

        ' Separator inference is useful only while more than one culture remains and at least one
        ' grouping flag is still open.
        If Not canDouble OrElse numberFormats.Count <= 1 OrElse
            (Not canNumberGroupComma AndAlso Not canNumberGroupDot) Then
            Return
        End If

        Dim p1 As Integer = s.IndexOf(","c)
        Dim p2 As Integer = s.IndexOf("."c)

        ' A value with commas but no dot tests whether its last comma could be a group separator,
        ' which needs exactly three digits after it. "1,5" gives position 1, which is greater than
        ' 3 − 4 = −1, so comma grouping is ruled out. "1,2345" has a digit at position 5, so it is
        ' ruled out too. "1,234" keeps comma grouping possible.
        If p1 > 0 AndAlso p2 < 0 Then
            p1 = s.LastIndexOf(","c)

            If p1 > s.Length - 4 Then
                canNumberGroupComma = False
            ElseIf p1 < s.Length - 4 AndAlso
                    "0123456789".IndexOf(s(p1 + 4)) >= 0 Then
                canNumberGroupComma = False
            End If

        ElseIf p2 > 0 AndAlso p1 < 0 Then
            p2 = s.LastIndexOf("."c)
            If p2 > s.Length - 4 Then
                canNumberGroupDot = False
            ElseIf p2 < s.Length - 4 AndAlso
                    "0123456789".IndexOf(s(p2 + 4)) >= 0 Then
                canNumberGroupDot = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Keeps only the date patterns that parse this string, and widens minDate and maxDate to
    ''' include every successful parse under any pattern. An empty pattern list returns without
    ''' changing canDate.
    ''' </summary>
    Private Shared Sub TestCanDate(s As String,
                                   dateFormats As IList(Of Tuple(Of CultureInfo, String)),
                                   ByRef minDate As Date,
                                   ByRef maxDate As Date,
                                   ByRef canDate As Boolean)
        If dateFormats.Count <= 0 Then
            Return
        End If

        ' Short strings without a colon, such as "2020" or "12", are rejected, so that years and
        ' small numbers are not taken for dates, while "9:30" is still tried.
        If s.Length <= 4 AndAlso s.IndexOfAny({":"c}) < 0 Then
            canDate = False
            Return
        End If
        Dim deleteFormats As New List(Of Integer)
        Dim valueD As Date
        For j As Integer = dateFormats.Count - 1 To 0 Step -1
            If Not Date.TryParseExact(s, dateFormats(j).Item2,
                                  dateFormats(j).Item1, DateTimeStyles.NoCurrentDateDefault, valueD) Then
                deleteFormats.Add(j)
            Else
                If (minDate > valueD) Then
                    minDate = valueD
                End If

                If (maxDate < valueD) Then
                    maxDate = valueD
                End If
            End If
        Next

        ' If no pattern parses the string, the list is left as it was and only canDate is cleared.
        If deleteFormats.Count = dateFormats.Count Then
            canDate = False
            Return
        Else
            For Each j As Integer In deleteFormats
                dateFormats.RemoveAt(j)
            Next
            canDate = True
        End If
    End Sub
#End Region

End Class
End Namespace
#Region "FmtField type"
Namespace Data.Converters.Parsers
''' <summary>
''' Holds one parsed field definition as string fields. GetUnquotedValue removes exactly one pair of
''' surrounding double quotes, so "\"abc\"" becomes "abc". A value of two characters or fewer, such
''' as "\"\"", is returned unchanged, and so is a null or empty value.
''' </summary>
Friend Class FmtField
    Public Number As String
    Public DataType As String
    Public F As String
    Public Size As String
    Public Separator As String
    Public Order As String
    Public Name As String
    Public Collation As String

    Public Shared Function GetUnquotedValue(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        ElseIf value.Length > 2 AndAlso value.StartsWith("""", StringComparison.Ordinal) AndAlso
            value.EndsWith("""", StringComparison.Ordinal) Then
            Return value.Substring(1, value.Length - 2)
        Else
            Return value
        End If
    End Function

End Class
End Namespace
#End Region
