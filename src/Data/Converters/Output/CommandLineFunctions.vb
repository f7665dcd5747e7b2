' Parses a parameter string of key=value pairs and expands each value: clock functions give local,
' UTC or NYSE-adjusted times, File...(...) functions read a name, page number, embedded timestamp,
' last-write time or text of a file, and anything else becomes a number, date or string.
' GetCommandValues and AddCommandValues collect into a dictionary what GetParameterValues yields,
' which splits the string and sends each value through GetExpandedParameterValue. That method
' routes File calls to GetFileParameterValue, which uses GetFunctionFileName for the argument and
' GetFileNameDateTime for timestamps in names. All members are Shared and keep no state between
' calls.
Imports Galtario.Data.DbCore
Imports Galtario.Data.Converters
Imports Galtario.Data.Csv
Imports System.IO
Imports System.Text

Namespace Data.Converters.Output

    ''' <summary>
    ''' Helper functions to extract the command arguments
    ''' </summary>
    Friend NotInheritable Class CommandLineFunctions

        Private Sub New()
            ' this class can not be instantiated
        End Sub

        ''' <summary>
        ''' Keys compare case-insensitively, so "Name" and "NAME" share one entry; because overwrite
        ''' is True, a key repeated in the string ends up with its last value.
        ''' </summary>
        Friend Shared Function GetCommandValues(parameters As String, inputFileName As String, inputEncoding As Encoding) As IDictionary(Of String, Object)
            Dim commandValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            AddCommandValues(commandValues, parameters, inputFileName, inputEncoding, True)
            Return commandValues
        End Function

        ''' <summary>
        ''' With ovewrite False, a key already in the dictionary is kept, and so is one added
        ''' earlier in this same loop, so the first occurrence wins; matching of keys follows the
        ''' comparer of the dictionary passed in.
        ''' </summary>
        Friend Shared Sub AddCommandValues(commandValues As IDictionary(Of String, Object), parameters As String, inputFileName As String, inputEncoding As Encoding, ovewrite As Boolean)
            For Each kv As KeyValuePair(Of String, Object) In GetParameterValues(parameters, inputFileName, inputEncoding)
                If ovewrite OrElse Not commandValues.ContainsKey(kv.Key) Then
                    commandValues(kv.Key) = kv.Value
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns pairs in string order with duplicates kept; null or empty input gives an empty
        ''' list, and keys and values are not trimmed.
        ''' </summary>
        Friend Shared Function GetParameterValues(parameters As String, inputFileName As String, inputEncoding As Encoding) As IList(Of KeyValuePair(Of String, Object))
            Dim commandValues As New List(Of KeyValuePair(Of String, Object))

            ' if string is empty, exit
            If String.IsNullOrEmpty(parameters) Then
                Return commandValues
            End If

            ' extract the parameter values
            Dim index As Integer

            ' Both separators are tried and the split with more pieces wins, ties going to
            ' semicolons: "a=1,b=2" gives 1 piece against 2, so commas; "a=1;b=2,3" gives 2
            ' against 2, so semicolons and b gets "2,3".
            Dim semicolonValues As String() = parameters.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim commaValues As String() = parameters.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim values As String() = If(semicolonValues.Length >= commaValues.Length, semicolonValues, commaValues)
            For i As Integer = 0 To values.Length - 1
                ' Only the first '=' splits key from value, so "f=a=b" gives key "f" and value
                ' "a=b"; a piece with no '=' or ending in '=' gets a Nothing value, not an empty
                ' string.
                index = values(i).IndexOf("="c)
                If index < 0 Then
                    commandValues.Add(New KeyValuePair(Of String, Object)(values(i), Nothing))
                ElseIf index = values(i).Length - 1 Then
                    commandValues.Add(New KeyValuePair(Of String, Object)(values(i).Substring(0, index), Nothing))
                Else
                    commandValues.Add(New KeyValuePair(Of String, Object)(values(i).Substring(0, index), GetExpandedParameterValue(values(i).Substring(index + 1), inputFileName, inputEncoding)))
                End If
            Next
            Return commandValues
        End Function

        ''' <summary>
        ''' Whole-value matching is case-insensitive, and extra spaces such as "NOW ()" miss every
        ''' case and fall through to GetTypedValue; null or empty input comes back unchanged.
        ''' </summary>
        Friend Shared Function GetExpandedParameterValue(value As String, inputFileName As String, inputEncoding As Encoding) As Object
            If String.IsNullOrEmpty(value) Then
                Return value
            End If

            ' resolve any function => isolated functions
            Select Case value.ToUpperInvariant()
                Case "UTCNOW()", "UTCDATETIME()"
                    Return DateTime.UtcNow
                Case "UTCDATE()"
                    Return DateTime.UtcNow.Date
                Case "UTCTIME()"
                    Return DateTime.UtcNow.TimeOfDay
                Case "NOW()", "DATETIME()"
                    Return DateTime.Now
                Case "DATE()"
                    Return DateTime.Now.Date
                Case "TIME()"
                    Return DateTime.Now.TimeOfDay
                ' The NYSE variants take the current local time and shift it with GetNyseDateTime.
                Case "NYSEDATETIME()"
                    Return GetNyseDateTime(DateTime.Now)
                Case "NYSEDATE()"
                    Return GetNyseDateTime(DateTime.Now).Date
                Case "NYSETIME()"
                    Return GetNyseDateTime(DateTime.Now).TimeOfDay
                Case Else
                    ' see if this is a File(...) function call
                    If value.StartsWith("File", StringComparison.OrdinalIgnoreCase) AndAlso value.EndsWith(")", StringComparison.Ordinal) Then
                        Return GetFileParameterValue(value, inputFileName, inputEncoding)
                    Else
                        ' default. try to determine the most appropriate value type
                        Return GetTypedValue(value)
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Converts a string into a more typed value.
        ''' </summary>
        Friend Shared Function GetTypedValue(s As String) As Object
            ' basic check
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If

            ' try double
            If IsNumeric(s) Then
                Dim nbr As Double
                If Double.TryParse(s, nbr) Then
                    Return nbr
                End If
            End If

            ' try date
            If IsDate(s) Then
                Dim dt As DateTime
                If DateTime.TryParse(s, dt) Then
                    Return dt
                End If
            End If

            ' just a string
            Return s
        End Function

        ''' <summary>
        ''' The two guards repeat the caller's test so the method also holds when called alone. Each
        ''' prefix below includes the opening parenthesis, so "FileName(" cannot match
        ''' "FileNameOnly(...)" and the order of the branches does not change the result.
        ''' </summary>
        Private Shared Function GetFileParameterValue(value As String, inputFileName As String, inputEncoding As Encoding) As Object
            ' ensure we have something to work with
            If Not value.EndsWith(")", StringComparison.Ordinal) Then
                Return value
            End If

            ' we expect this to be a File(...) call
            If Not value.StartsWith("File", StringComparison.OrdinalIgnoreCase) Then
                Return value
            End If

            Dim fileName As String = GetFunctionFileName(value, inputFileName)
            ' No name came from the argument or from inputFileName: FilePage still defaults to
            ' page 1, every other function gives Nothing.
            If String.IsNullOrEmpty(fileName) Then
                If value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then
                    Return 1
                End If

                Return Nothing
            End If

            ' at this point, only if the File(...) contained a value
            If value.StartsWith("FileName(", StringComparison.OrdinalIgnoreCase) Then
                Return Path.GetFileName(fileName)
            ElseIf value.StartsWith("FileNameWithoutExtension(", StringComparison.OrdinalIgnoreCase) _
                    OrElse value.StartsWith("FileNameOnly(", StringComparison.OrdinalIgnoreCase) Then
                Return Path.GetFileNameWithoutExtension(fileName)
            ElseIf value.StartsWith("FileNameWithoutPage(", StringComparison.OrdinalIgnoreCase) Then
                ' make sure we have a file with a page
                Dim fName As String = Path.GetFileNameWithoutExtension(fileName)
                If String.IsNullOrEmpty(fName) Then
                    Return fName
                End If
                Dim indexLast As Integer
                Dim nbr As Integer
                indexLast = fName.LastIndexOf("-"c)
                If indexLast > 0 AndAlso indexLast < fName.Length - 1 AndAlso Integer.TryParse(fName.Substring(indexLast + 1), nbr) Then
                    Return fName.Substring(0, indexLast)
                End If
                Return fName
            ElseIf value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then
                ' extract the page from the input file, instead od the output file
                Dim fName As String = Path.GetFileNameWithoutExtension(inputFileName)
                If String.IsNullOrEmpty(fName) Then
                    Return 1
                End If
                Dim indexLast As Integer
                Dim nbr As Integer
                indexLast = fName.LastIndexOf("-"c)
                If indexLast > 0 AndAlso indexLast < fName.Length - 1 AndAlso Integer.TryParse(fName.Substring(indexLast + 1), nbr) Then
                    Return nbr
                End If
                Return 1
            ElseIf value.StartsWith("FileNameDateTime(", StringComparison.OrdinalIgnoreCase) Then
                ' extract the datetime from the input file, instead of the output file
                Dim fName As String = Path.GetFileNameWithoutExtension(inputFileName)
                Dim dt As DateTime
                If GetFileNameDateTime(fName, dt) Then
                    Return dt
                Else
                    Return Nothing
                End If
            ElseIf value.StartsWith("FileNameDate(", StringComparison.OrdinalIgnoreCase) Then
                ' extract the date from the input file, instead of the output file
                Dim fName As String = Path.GetFileNameWithoutExtension(inputFileName)
                Dim dt As DateTime
                If GetFileNameDateTime(fName, dt) Then
                    Return dt.Date
                Else
                    Return Nothing
                End If
            ElseIf value.StartsWith("FileNameTime(", StringComparison.OrdinalIgnoreCase) Then
                ' extract the time from the input file, instead of the output file
                Dim fName As String = Path.GetFileNameWithoutExtension(inputFileName)
                Dim dt As DateTime
                If GetFileNameDateTime(fName, dt) Then
                    Return dt.TimeOfDay
                Else
                    Return Nothing
                End If
            Else
                ' now we know the parameter refers to a file. check that the file exists
                If Not File.Exists(fileName) Then
                    Return Nothing
                End If

                If value.StartsWith("FileDateTime(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTime(fileName)
                ElseIf value.StartsWith("FileDate(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTime(fileName).Date
                ElseIf value.StartsWith("FileTime(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTime(fileName).TimeOfDay
                ElseIf value.StartsWith("FileDateTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTimeUtc(fileName)
                ElseIf value.StartsWith("FileDateUtc(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTimeUtc(fileName).Date
                ElseIf value.StartsWith("FileTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
                    Return File.GetLastWriteTimeUtc(fileName).TimeOfDay
                ElseIf value.StartsWith("FileDateTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
                    Return GetNyseDateTime(File.GetLastWriteTime(fileName))
                ElseIf value.StartsWith("FileDateNyse(", StringComparison.OrdinalIgnoreCase) Then
                    Return GetNyseDateTime(File.GetLastWriteTime(fileName)).Date
                ElseIf value.StartsWith("FileTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
                    Return GetNyseDateTime(File.GetLastWriteTime(fileName)).TimeOfDay
                ElseIf value.StartsWith("FileText(", StringComparison.OrdinalIgnoreCase) Then
                    ' Without an encoding, File.ReadAllText uses its default detection, reading
                    ' UTF-8 unless a byte order mark says otherwise.
                    If inputEncoding Is Nothing Then
                        Return File.ReadAllText(fileName)
                    Else
                        Return File.ReadAllText(fileName, inputEncoding)
                    End If
                Else
                    ' An unrecognised File...(...) function naming an existing file returns its
                    ' own text unchanged; the same call on a missing file gave Nothing above.
                    Return value
                End If
            End If
        End Function

        ''' <summary>
        ''' Looks for a timestamp at the end of a name or just after its last dash. Candidates are
        ''' built longest pattern first and tried in that order, so a full date-time is preferred
        ''' over a date or time alone, and the first parse that succeeds is returned through dt.
        ''' </summary>
        Private Shared Function GetFileNameDateTime(s As String, ByRef dt As DateTime) As Boolean
            If String.IsNullOrEmpty(s) Then
                Return False
            End If

            Dim formats As String() = {
                "yyyyMMddHHmmss",
                "yyyyMMdd-HHmmss",
                "yyyyMMddTHHmmss",
                "yyyy-MM-dd",
                "yyyyMMdd",
                "HHmmss"}
            Dim lengths As Integer() = {14, 15, 10, 8, 6}
            Dim candidates As New List(Of String)
            Dim index As Integer = s.LastIndexOf("-"c)
            For Each len As Integer In lengths
                ' look for the last part
                If index > 0 AndAlso index < s.Length - len Then
                    candidates.Add(s.Substring(index + 1, len))
                End If
                ' The tail candidate is needed for the 15-character pattern, whose own dash makes
                ' LastIndexOf stop inside it, and for "yyyy-MM-dd", whose dashes do the same.
                If s.Length >= len Then
                    candidates.Add(s.Substring(s.Length - len, len))
                End If
            Next

            ' check the candidates
            For Each candidate As String In candidates
                ' Every format is tried on each candidate, but a match needs an exact length;
                ' NoCurrentDateDefault makes a time-only "HHmmss" match take the date of
                ' DateTime.MinValue instead of today.
                If DateTime.TryParseExact(candidate, formats, System.Globalization.CultureInfo.InvariantCulture,
                                          System.Globalization.DateTimeStyles.NoCurrentDateDefault, dt) Then
                    Return True
                End If
            Next

            ' no luck
            Return False
        End Function

        ''' <summary>
        ''' An empty or missing argument falls back to fileName, so "File()" refers to the input
        ''' file.
        ''' </summary>
        Private Shared Function GetFunctionFileName(s As String, fileName As String) As String
            s = GetFunctionFileName(s)
            If String.IsNullOrEmpty(s) Then
                Return fileName
            End If

            Return s
        End Function

        Private Shared Function GetFunctionFileName(s As String) As String
            ' if the parameter is empty or nothing, exit
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If

            ' find the ( and ) must be at the end
            Dim index As Integer = s.IndexOf("("c)
            ' Needs a '(' with at least one character before the final ')'; "File()" fails here
            ' and yields Nothing.
            If index < 0 OrElse index >= s.Length - 2 OrElse Not s.EndsWith(")", StringComparison.Ordinal) Then
                Return Nothing
            End If

            ' Takes the text between the first '(' and the last character: for "File(ab)", index 4
            ' and length 8 - 4 - 2 = 2 give "ab".
            s = s.Substring(index + 1, s.Length - index - 2)

            ' cover an edge case where the File function has at least a null reference
            If s = "''" Then
                Return Nothing
            End If

            ' we might have a name (not at the beginning)
            If s.StartsWith("'", StringComparison.Ordinal) AndAlso s.EndsWith("'", StringComparison.Ordinal) Then
                s = s.Substring(1, s.Length - 2)
            End If

            Return s
        End Function

        ''' <summary>
        ''' Converts a local time to Eastern time and moves any moment before the 9:30 open, or on a
        ''' weekend, to the last second of the previous trading day: Saturday and Sunday both map to
        ''' Friday 23:59:59, Monday before 9:30 goes back two days minus a second to Friday
        ''' 23:59:59, and Tuesday before 9:30 gives Monday 23:59:59.
        ''' </summary>
        Friend Shared Function GetNyseDateTime(value As DateTime) As DateTime
            Dim nyse As DateTime = value
            Try
                nyse = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(value, TimeZoneInfo.Local.Id, "Eastern Standard Time")
            Catch ex As Exception
                ' If the conversion throws, for example on an unknown zone id, the local value is
                ' returned as it is, with no weekend or opening-time adjustment.
                Return nyse
            End Try
            Select Case nyse.DayOfWeek
                Case DayOfWeek.Saturday
                    Return nyse.Date.AddSeconds(-1.0)
                Case DayOfWeek.Sunday
                    Return nyse.Date.AddDays(-1.0).AddSeconds(-1.0)
                Case DayOfWeek.Monday
                    If nyse.TimeOfDay < New TimeSpan(9, 30, 0) Then
                        Return nyse.Date.AddDays(-2.0).AddSeconds(-1.0)
                    End If
            End Select
            If nyse.TimeOfDay < New TimeSpan(9, 30, 0) Then
                Return nyse.Date.AddSeconds(-1.0)
            End If
            Return nyse
        End Function

    End Class

End Namespace
