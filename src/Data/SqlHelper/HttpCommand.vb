' Recognises and takes apart a text command that carries an HTTP request, either alone or as the
' object of a SELECT statement. A message reads "[METHOD] url[;parameters] [HTTP/x.1]", then
' optional header lines and, after a blank line, a body; with a method, the URL may be written
' "{$url}". The constructor runs ParseHttpCommand, which first tries the whole text as a message.
' Failing that, it asks SelectParser for the query object, parses it and records where the message
' lies in the text. Headers and parameters become case-insensitive dictionaries on first request
' and are cached.
Imports System.Globalization

Namespace Data.SqlHelper
Friend Class HttpCommand
    Friend Property Parsed As Boolean
    Friend Property IsSimpleUrl As Boolean
    Friend Property IsSelect As Boolean
    Friend Property HasMethod As Boolean
    Friend Property Method As String
    Friend Property UrlAndParameters As String
    Friend Property Url As String
    Friend Property Query As String
    Friend Property Parameters As String
    Friend Property Headers As String
    Friend Property Body As String
    Friend Property SelectParser As SelectParser
    Friend Property MessageStart As Integer
    Friend Property MessageEnd As Integer

    ''' <summary>
    ''' Filled lazily by GetParameters and GetHeaders and never rebuilt, so later changes to
    ''' Parameters or Headers are not seen by the getters.
    ''' </summary>
    Private _ParameterValues As IDictionary(Of String, Object)
    Private _HeaderValues As IDictionary(Of String, Object)

    Private Sub New()
    End Sub

    Friend Sub New(value As String)
        If Me.ParseHttpCommand(value, False) Then
            Me.Parsed = True
        End If
    End Sub

    Friend Shared Function IsHttpCommand(value As String) As Boolean
        Dim newCommand As New HttpCommand
        Return newCommand.ParseHttpCommand(value, True)
    End Function

    Friend Shared Function IsHttpMessage(value As String) As Boolean
        Dim newCommand As New HttpCommand
        Dim startIndex As Integer = 0
        Return newCommand.ParseHttpMessage(value, True, startIndex)
    End Function

    Private Function ParseHttpCommand(value As String, checkFormatOnly As Boolean) As Boolean
        Dim urlStart As Integer = 0
        If Me.ParseHttpMessage(value, checkFormatOnly, urlStart) Then
            Me.MessageStart = 0
            Me.MessageEnd = value.Length
            Return True
        End If

        ' IsSimpleUrl was set by the failed message parse only when the text began with SELECT
        ' before the first "http"; any other failure ends here.
        If Not Me.IsSelect Then Return False
        If checkFormatOnly Then
            Do While urlStart > 0
                If (value.Chars(urlStart - 1) = "["c OrElse value.Chars(urlStart - 1) = """"c) AndAlso value.Chars(urlStart - 2) = " "c AndAlso IsHttpProtocol(value, urlStart) Then
                    Return True
                End If
                If urlStart + 5 > value.Length Then Exit Do
                urlStart = value.IndexOf("http", urlStart + 5, StringComparison.Ordinal)
            Loop
        End If

        Me.SelectParser = New SelectParser(value, False)

        Dim command As String = Me.SelectParser.QueryObject
        If String.IsNullOrEmpty(command) OrElse command.Length < 3 Then Return False

        urlStart = 0
        Dim offset As Integer = If(command(0) = "["c OrElse command(0) = """"c, 1, 0)
        Me.MessageStart = value.IndexOf(command, StringComparison.Ordinal) + offset
        Me.MessageEnd = Me.MessageStart + command.Length - offset - offset
        If offset = 1 Then
            command = command.Substring(1, command.Length - 2)
        End If
        ' This second parse runs on the same instance with IsSelect still True, so a URL found
        ' inside a SELECT is never marked IsSimpleUrl.
        If Not Me.ParseHttpMessage(command, checkFormatOnly, urlStart) Then Return False

        Return True
    End Function

    Private Function ParseHttpMessage(value As String, checkFormatOnly As Boolean, ByRef urlStart As Integer) As Boolean
        If String.IsNullOrEmpty(value) Then Return False

        urlStart = value.IndexOf("http", StringComparison.Ordinal)
        If urlStart < 0 Then
            'Allows complex URLs using special syntax.
            urlStart = value.IndexOf("{$url}", StringComparison.Ordinal)
            If urlStart < 0 Then
                Return False
            End If
        End If

        Dim index As Integer = 0
        ' index skips leading whitespace. If the URL lies beyond it, the first word must be a
        ' method, which moves index onto the URL. SELECT leaves index where it is, so the next
        ' test fails.
        If urlStart > 0 Then
            MoveToChar(value, index)
        End If

        If urlStart > index Then
            If Not Me.FindMethodOrSelect(value, index) Then Return False
            If urlStart > index Then Return False
        Else
            Me.IsSimpleUrl = Not Me.IsSelect
        End If

        If value.Chars(urlStart) <> "h"c Then
            If Not Me.HasMethod Then
                Me.IsSelect = False
                Return False
            End If
        ElseIf Not IsHttpProtocol(value, urlStart) Then
            Return False
        ElseIf checkFormatOnly Then
            Return True
        ElseIf Not Me.HasMethod Then
            Me.Method = "GET"
        End If

        Me.ParseMessage(value, urlStart)
        Return True
    End Function

    Private Function FindMethodOrSelect(value As String, ByRef startIndex As Integer) As Boolean
        ' Reads the word at startIndex; a word that runs to the end of the text, or whose length
        ' is outside 3 to 6, is rejected. Case is ignored and Method is stored upper-case.
        Dim index As Integer = startIndex + 1
        MoveToSpace(value, index)
        If index = value.Length Then Return False

        Dim length As Integer = index - startIndex
        If length < 3 OrElse length > 6 Then Return False
        Dim text As String = value.Substring(startIndex, length).ToUpperInvariant()
        Select Case text
            Case "SELECT"
                Me.IsSelect = True
            Case "GET", "POST", "HEAD", "PUT", "PATCH", "MERGE", "DELETE"
                Me.HasMethod = True
                Me.Method = text
                startIndex = index + 1
                MoveToChar(value, startIndex)
            Case Else
                Return False
        End Select

        Return True

    End Function

    Private Sub ParseMessage(value As String, startIndex As Integer)
        Dim headersStart As Integer = value.IndexOf(ChrW(&HA), startIndex)
        Dim bodyStart As Integer
        Dim separator As String = Nothing
        If headersStart > 0 Then
            If value.Chars(headersStart - 1) = ChrW(&HD) Then
                headersStart -= 1
                separator = vbCrLf
                bodyStart = value.IndexOf(separator & separator, headersStart, StringComparison.Ordinal)
            Else
                separator = vbLf
                bodyStart = value.IndexOf(separator & separator, headersStart, StringComparison.Ordinal)
            End If
        Else
            headersStart = value.IndexOf(ChrW(&HD), startIndex)
            If headersStart > 0 Then
                separator = vbCr
                bodyStart = value.IndexOf(vbCr & vbCr, headersStart, StringComparison.Ordinal)
            End If
        End If

        ' bodyStart stays 0 when no break was found and is -1 when no blank line follows, so both
        ' skip the body. When the blank line comes right after the request line, bodyStart equals
        ' headersStart and Headers stays Nothing.
        If bodyStart > 0 Then
            Me.Body = value.Substring(bodyStart + separator.Length + separator.Length)
            If headersStart < bodyStart Then Me.Headers = value.Substring(headersStart + separator.Length, bodyStart - headersStart - separator.Length)
        ElseIf headersStart > 0 Then
            Me.Headers = value.Substring(headersStart + separator.Length)
        End If

        Dim endIndex As Integer = value.Length
        If headersStart > 0 Then
            endIndex = headersStart
            Me.IsSimpleUrl = False
        End If
        ' A trailing version such as " HTTP/1.1" is cut off with the whitespace before it, so the
        ' example's request line ends at "Timeout=30".
        If IsHttpVersion(value, endIndex) Then
            endIndex -= 9
            Do While Char.IsWhiteSpace(value.Chars(endIndex))
                endIndex -= 1
            Loop
            endIndex += 1
        End If

        Me.UrlAndParameters = value.Substring(startIndex, endIndex - startIndex)
        Dim pos As Integer = Me.UrlAndParameters.IndexOf(";"c)
        If pos >= 0 Then
            Me.Parameters = Me.UrlAndParameters.Substring(pos + 1)
            Me.Url = Me.UrlAndParameters.Substring(0, pos)
        Else
            Me.Url = Me.UrlAndParameters
        End If

        pos = Me.Url.IndexOf("?"c)
        If pos > 0 Then Me.Query = Me.Url.Substring(pos + 1)
    End Sub

    Private Shared Sub MoveToChar(value As String, ByRef index As Integer)
        Do While Char.IsWhiteSpace(value.Chars(index))
            index += 1
        Loop
    End Sub

    Private Shared Sub MoveToSpace(value As String, ByRef index As Integer)
        Do While index < value.Length AndAlso Not Char.IsWhiteSpace(value.Chars(index))
            index += 1
        Loop
    End Sub

    ''' <summary>
    ''' Needs at least 7 characters from index, then an optional "s" after four characters, then
    ''' "://". The four characters at index are not compared here; callers point it at an "http"
    ''' they found.
    ''' </summary>
    Friend Shared Function IsHttpProtocol(value As String, index As Integer) As Boolean
        If (index + 7) > value.Length Then Return False
        index += 4
        If value.Chars(index) = "s"c Then index += 1
        Return (value.Chars(index) = ":"c AndAlso value.Chars(index + 1) = "/"c AndAlso (index + 2) < value.Length AndAlso value.Chars(index + 2) = "/"c)
    End Function

    Friend Shared Function IsHttpVersion(value As String, endIndex As Integer) As Boolean
        If ((endIndex > 8) AndAlso (value.Chars(endIndex - 9) = " "c) AndAlso (value.Chars(endIndex - 8) = "H"c) AndAlso (value.Chars(endIndex - 1) = "1"c) AndAlso (value.Chars(endIndex - 2) = "."c) AndAlso (value.Chars(endIndex - 4) = "/"c)) Then
            Return True
        End If
        Return False
    End Function


    Public Function GetAccept() As String
        Return Me.GetHeader("Accept")
    End Function

    Public Function GetReferrer() As String
        Return Me.GetHeader("Referrer")
    End Function

    Public Function GetUserAgent() As String
        Return Me.GetHeader("UserAgent")
    End Function

    Public Function GetTimeout() As Integer
        Return HttpCommand.GetInteger(Me.GetParameters(), "Timeout", 0)
    End Function

    Public Function GetPages() As Integer
        Return HttpCommand.GetInteger(Me.GetParameters(), "Pages", 0)
    End Function

    Public Function GetParameter(name As String) As Object
        Return HttpCommand.GetValue(Me.GetParameters(), name)
    End Function

    Public Function GetParameters() As IDictionary(Of String, Object)
        If Me._ParameterValues IsNot Nothing Then Return Me._ParameterValues

        Me._ParameterValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(Me.Parameters) Then
            Return Me._ParameterValues
        End If

        HttpCommand.ParseValues(Me.Parameters, Me._ParameterValues, New Char() {";"c}, "="c)
        Return Me._ParameterValues
    End Function

    Public Function GetHeader(name As String) As String
        Return HttpCommand.GetString(Me.GetHeaders(), name)
    End Function

    Public Function GetHeaders() As IDictionary(Of String, Object)
        If Me._HeaderValues IsNot Nothing Then Return Me._HeaderValues

        Me._HeaderValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(Me.Headers) Then
            Return Me._HeaderValues
        End If

        HttpCommand.ParseValues(Me.Headers, Me._HeaderValues, New Char() {vbCr, vbLf}, ":"c)
        Return Me._HeaderValues
    End Function

    ''' <summary>
    ''' Empty pieces are dropped, pieces without the separator are ignored, and a separator at the
    ''' end stores Nothing; a repeated key keeps its last value. Values are trimmed but keys are
    ''' not, so "Accept : x" is stored under "Accept " and GetAccept misses it.
    ''' </summary>
    Private Shared Sub ParseValues(contents As String, values As IDictionary(Of String, Object), parameterSeparators() As Char, valueSeparator As Char)
        If String.IsNullOrEmpty(contents) Then Return

        Dim parameters() As String = contents.Split(parameterSeparators, StringSplitOptions.RemoveEmptyEntries)
        For Each item As String In parameters
            Dim pos As Integer = item.IndexOf(valueSeparator)
            If pos < 0 Then
                'Ignore
            ElseIf pos = item.Length - 1 Then
                values(item.Substring(0, pos)) = Nothing
            Else
                values(item.Substring(0, pos)) = item.Substring(pos + 1).Trim()
            End If
        Next
    End Sub

    Private Shared Function GetValue(values As IDictionary(Of String, Object), name As String) As Object
        If name Is Nothing Then Return Nothing
        Dim result As Object = Nothing
        If values.TryGetValue(name, result) Then Return result
        Return Nothing
    End Function

    Private Shared Function GetString(values As IDictionary(Of String, Object), name As String) As String
        If name Is Nothing Then Return Nothing
        Dim result As Object = Nothing
        If values.TryGetValue(name, result) AndAlso result IsNot Nothing Then Return result.ToString()
        Return Nothing
    End Function

    Private Shared Function GetNullableInteger(values As IDictionary(Of String, Object), name As String) As Integer?
        If name Is Nothing Then Return Nothing
        Dim result As Object = Nothing
        If values.TryGetValue(name, result) AndAlso result IsNot Nothing Then
            Dim intResult As Integer
            If Integer.TryParse(result.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, intResult) Then
                Return intResult
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing value, Nothing, or text that is not a whole number in invariant form gives
    ''' defaultValue, so GetTimeout and GetPages return 0 then. Surrounding whitespace and a sign
    ''' are allowed.
    ''' </summary>
    Private Shared Function GetInteger(values As IDictionary(Of String, Object), name As String, defaultValue As Integer) As Integer
        Dim result As Nullable(Of Integer) = GetNullableInteger(values, name)
        If Not result.HasValue Then Return defaultValue
        Return result.GetValueOrDefault()
    End Function
End Class
End Namespace
