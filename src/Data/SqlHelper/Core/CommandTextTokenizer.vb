Imports System.Text

Namespace Data.SqlHelper.Core
    Class CommandTextTokenizer

        Private ReadOnly Tokens As List(Of CommandTextToken)

        Friend Shared ReadOnly StopCharacters As String = vbCr & vbLf & vbTab & " '""`,.[](){}<>+-*/\=;!?|"
        ''' <summary>
        ''' A character added to StopCharacters becomes a split point and, without its own case, a
        ''' one-character token through Case Else.
        ''' </summary>
        Private Shared ReadOnly SearchChars() As Char = StopCharacters.ToCharArray
        Private Shared ReadOnly WhiteSpaceChars() As Char = {ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c}
        Private Shared ReadOnly LineEndChars() As Char = {ControlChars.Cr, ControlChars.Lf}

        Private CommandText As String
        ' Required to store delimiter
#Disable Warning IDE0044 ' Add readonly modifier
        ''' <summary>
        ''' Set by the first bracket or quote section and never reset, even when GetTokens parses a
        ''' different text.
        ''' </summary>
        Private _DelimiterChar As Char
#Enable Warning IDE0044 ' Add readonly modifier
        Friend ReadOnly Property DelimitedChar As Char
            Get
                If _DelimiterChar = ChrW(0) Then
                    Return """"c
                Else
                    Return _DelimiterChar
                End If
            End Get
        End Property

        Public Sub New()
            Tokens = New List(Of CommandTextToken)
        End Sub
        Friend Function GetTokens(ByVal commandText As String) As IList(Of CommandTextToken)
            ' The same list instance is cleared and refilled for a new text, so a list returned
            ' earlier changes with it. The same text returns the cached list without parsing
            ' again.
            If Not String.Equals(Me.CommandText, commandText, StringComparison.Ordinal) Then
                Tokens.Clear()
                Me.CommandText = commandText
                Parse()
            End If
            Return Tokens
        End Function

        ' Start & Last
        ' Start is the start index of a token.
        ' Last is the index of the delimiting character found by the search.
        ' Every token starts in a parse loop with Start and Last variables.
        ' When a token is added there is a check for an empty string with length 0.

        ''' <summary>
        ''' This adds a completed token to the token list.
        ''' </summary>
        Private Sub AddFinishedToken()
            ' AddFinishedToken includes the character at Last, while AddToken stops before it.
            ' Start = 3, Last = 5 gives a 3-character token.
            If Start > Last Then
                ' Nothing to add.
            Else
                Tokens.Add(New CommandTextToken(CommandText.Substring(Start, Last - Start + 1)))
            End If
            ' And start a new token at the next character
            Start = Last + 1
        End Sub
        ' Used to get a token during the parse loop
        Private Sub AddToken()
            ' Start stays on the delimiter, so a following AddFinishedToken emits it as a
            ' one-character token.
            If Start < Last Then
                Tokens.Add(New CommandTextToken(CommandText.Substring(Start, Last - Start)))
            End If
            ' And start a new token at the last found character
            Start = Last
        End Sub
        ''' <summary>
        ''' Parse state lives in fields, so one instance must not run GetTokens for two texts at
        ''' once.
        ''' </summary>
        Private Start As Integer
        Private Last As Integer

        ' Parses the command text. 
        ' The string is searched for the characters in "StopCharacters" using IndexOfAny.
        '   Once the character is processed, the search continues after the current character.
        '   The while loop is exited when there are no more delimiting characters.
        ' In the case of quote and square delimiters, the search jumps directly to the closing
        '   character, which is processed in the next loop.
        Private Sub Parse()

            If String.IsNullOrEmpty(CommandText) Then
                Exit Sub
            End If

            Dim Text As String = CommandText
            ' This is the last valid index, not the length. Every "Last < textLength" check guards
            ' the read of Text(Last + 1).
            Dim textLength As Integer = Text.Length - 1

            Start = 0

            ' Skip leading whitespace. Prevents first token (which may also become
            '   last token) from being empty.
            While Text.IndexOfAny(WhiteSpaceChars, Start) = Start
                Start += 1
            End While

            ' State flags for specific delimiters.
            Dim insideSingleQuote As Boolean = False
            Dim insideDoubleQuote As Boolean = False

            ' Find the first of the search characters,
            ' starting at the first character.
            Last = Text.IndexOfAny(SearchChars, Start)
            While Last >= 0
                ' The search sets "Last" to the location of a delimiter. 
                '   It then decides what to do based on the delimiter: 
                '   It adds to the Tokens list if it finishes a token. 
                '   It resets the start of the next token (sets "Start").
                '   It moves onto the next delimiter by searching again.
                '   The search continues until no delimiters are found (-1 returned),
                '       at which point the loop is exited.

                Dim ThisChar As Char = Text(Last)
                Select Case ThisChar
                    Case ControlChars.Lf, " "c, ControlChars.Tab
                        ' Add the token before this char, then mark it as followed by white space.
                        AddToken()
                        ' Set delimited status.
                        Tokens(Tokens.Count - 1).WhiteSpaced = True
                        ' Start new token beyond the current delim (white space) char.
                        Start = Last + 1
                    Case ControlChars.Cr
                        ' Add a token if it has not just been added.
                        AddToken()
                        ' Set delimited status.
                        Tokens(Tokens.Count - 1).WhiteSpaced = True
                        ' Jump line ends and skip from there
                        If Last < textLength AndAlso (Text(Last + 1) = ControlChars.Lf) Then
                            Start = Last + 2
                        Else
                            Start = Last + 1
                        End If

                    Case "'"c
                        If insideSingleQuote Then
                            If Last < textLength AndAlso Text(Last + 1) = "'"c Then
                                ' Two single ticks in a row, escape sequence.
                                Last = Text.IndexOf("'"c, Last + 2)
                                Continue While
                            Else
                                ' End of quote
                                insideSingleQuote = False
                                ' End-Quote delimiter added.
                                AddFinishedToken()
                            End If
                        Else
                            ' Don't bother tokenizing N prefix to quoted string
                            ' This avoids mislabeling it as a table alias
                            If Start <> Last - 1 OrElse (Text(Start) <> "N" AndAlso Text(Start) <> "n") Then
                                ' Start-Quote delimiter added.
                                AddToken()
                            End If
                            insideSingleQuote = True
                            ' An unclosed string gives -1, which ends the loop. The text from
                            ' Start to the end then becomes one token.
                            Last = Text.IndexOf("'"c, Last + 1)
                            Continue While
                        End If
                    Case "["c
                        ' Standard start-quote delimiter added.
                        AddToken()
                        ' Brackets share this flag with double quotes and backticks, so "]" is
                        ' closed by the case below.
                        insideDoubleQuote = True
                        Last = Text.IndexOf("]"c, Last + 1)
                        ' Set delimiter char if not yet set.
                        If _DelimiterChar = ChrW(0) Then _DelimiterChar = "]"c
                        Continue While
                    Case """"c, "`"c, "]"c
                        If insideDoubleQuote Then
                            ' A doubled closing character, e.g. [a]]b] or "a""b", is an escape and
                            ' does not end the section.
                            If Last < textLength AndAlso Text(Last + 1) = ThisChar Then
                                ' Two end quote chars, in a row. Escape sequences.
                                Last = Text.IndexOf(ThisChar, Last + 2)
                                Continue While
                            Else
                                ' End of quote char (non-escape char), closing quotes.
                                insideDoubleQuote = False
                                ' End-Quote delimiter added.
                                AddFinishedToken()
                            End If
                        Else
                            ' It's a start of delimited section char ("`), or a 
                            '   closing bracket with no opening bracket ("]" with out "[").
                            If ThisChar = "]"c Then
                                ' Add a token if it is just before the shut square bracket, e.g. abc].
                                AddToken()
                                AddFinishedToken()
                            Else
                                ' Create the last token and jump to the end delimiter
                                AddToken()
                                insideDoubleQuote = True
                                Last = Text.IndexOf(ThisChar, Last + 1)
                                ' Set delimiter char if not yet set.
                                If _DelimiterChar = ChrW(0) Then _DelimiterChar = ThisChar
                                Continue While
                            End If
                        End If

                    Case "-"c
                        ' First create the last token.
                        AddToken()
                        ' Check if this is double dash (-- comment)
                        If Last < textLength AndAlso "-" = Text(Last + 1) Then
                            ' If it is, make sure we can find a line end
                            Last = Text.IndexOfAny(LineEndChars, Last + 1)
                            If Last >= 0 Then
                                ' Add the comment token that ends before the line end
                                AddToken()
                                ' Jump line ends and skip from there
                                If Last < textLength AndAlso Text(Last + 1) = ControlChars.Lf Then Last += 1
                                Start = Last + 1
                            Else
                                Exit While
                            End If
                        Else
                            ' Just a regular symbol, so make a delimiter for it.
                            AddFinishedToken()
                        End If

                    Case ">"c
                        ' Create last token before the end delimiter.
                        AddToken()
                        If Tokens.Count > 0 Then
                            Select Case Tokens(Tokens.Count - 1).Value
                                ' Handle two-character symbols
                                Case "<", "="
                                    Tokens(Tokens.Count - 1).Value &= ThisChar
                                    ' Setting Start past Last makes the following AddFinishedToken
                                    ' add nothing, so the merged operator is not emitted a second
                                    ' time. For example, "<" then ">" becomes one "<>" token.
                                    Start = Last + 1
                            End Select
                        End If
                        ' End delimiter added.
                        AddFinishedToken()
                    Case "="c
                        ' Create last token before the end delimiter.
                        AddToken()
                        If Tokens.Count > 0 Then
                            Select Case Tokens(Tokens.Count - 1).Value
                                ' Handle two-character symbols
                                Case "<", ">", "!"
                                    Tokens(Tokens.Count - 1).Value &= ThisChar
                                    ' Start moves past Last so AddFinishedToken adds nothing,
                                    ' leaving "<=", ">=" or "!=" as a single token.
                                    Start = Last + 1
                            End Select
                        End If
                        ' End delimiter added.
                        AddFinishedToken()

                    Case "."c
                        ' Pending digits keep the period, so "12.5" stays one token. "1.2.3"
                        ' splits at the second period because "1.2" is not all digits, and ".5"
                        ' gives "." and "5".
                        If Me.CurrentTokenIsNumber Then
                            ' Don't split number tokens on decimal point.
                        Else
                            ' End the current token and add the period
                            AddToken()
                            AddFinishedToken()
                        End If
                    Case Else
                        ' Create last token before the end delimiter.
                        AddToken()
                        ' End delimiter added.
                        AddFinishedToken()
                End Select

                ' Find next delimiter.
                ' If no delimiters are found, Last = -1.
                Last = Text.IndexOfAny(SearchChars, Last + 1)
            End While

            ' Add the rest of the text as the last token.
            Last = textLength
            AddFinishedToken()

        End Sub

        Private Function CurrentTokenIsNumber() As Boolean
            If Start < Last Then
                ' All previous chars
                For i As Integer = Start To Last - 1
                    If Not Char.IsDigit(CommandText.Chars(i)) Then Return False
                Next
                Return True
            Else
                Return False
            End If
        End Function

        Friend Shared Function GetColumn(tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
            Dim NewIndex As Integer = 0
            Return GetColumn(tokens, index, NewIndex)
        End Function
        Friend Shared Function GetColumn(tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer) As String
            If index >= tokens.Count Then Return Nothing
            newIndex = index + 1
            ' Skip to the end of the column
            While (newIndex < tokens.Count - 1) AndAlso (tokens(newIndex).Value = ".")
                newIndex += 2
            End While
            If newIndex < tokens.Count AndAlso tokens(newIndex).Value = "(" Then
                ' Handle functions
                If newIndex = index + 1 Then
                    ' Function at the beginning 
                    Return tokens(index).Value
                Else
                    ' Qualified name followed by a bracket
                    Dim ColumnName As String = tokens(newIndex - 3).Value

                    ' Skip to the token after the matching closing bracket
                    newIndex += 1
                    Dim ltBracketCount As Integer = 1
                    ' Ends one past the matching ")", or at tokens.Count if the brackets are
                    ' unbalanced.
                    While newIndex < tokens.Count AndAlso ltBracketCount > 0
                        Select Case tokens(newIndex).Value
                            Case "("
                                ltBracketCount += 1
                            Case ")"
                                ltBracketCount -= 1
                        End Select
                        newIndex += 1
                    End While

                    Return ColumnName
                End If
            Else ' End of list, or tokens(newIndex).Value <> "("
                If newIndex = index + 1 Then
                    ' Original column name is not an expression
                    Return tokens(index).Value
                Else
                    ' Return the last column name
                    Return tokens(newIndex - 1).Value
                End If
            End If
        End Function
        Friend Shared Function GetObject(tokens As IList(Of CommandTextToken), ByVal index As Integer) As String
            Dim newIndex As Integer = 0
            Return GetObject(tokens, index, newIndex, "\")
        End Function
        Friend Shared Function GetObject(tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer) As String
            Return GetObject(tokens, index, newIndex, "\")
        End Function
        Private Shared Function GetObject(tokens As IList(Of CommandTextToken), ByVal index As Integer, ByRef newIndex As Integer, ByVal secondSeparator As String) As String
            newIndex = GetNextTermIndex(tokens, index, secondSeparator)
            If newIndex = -1 Then Return Nothing ' Reached last token, nothing found
            If newIndex = index + 1 Then Return tokens(index).Value ' Reached next token, return value

            Dim sb As New StringBuilder
            ' Whitespace is not tokenized, so parts are joined without spaces, e.g. "dbo . tbl"
            ' gives "dbo.tbl".
            For i As Integer = index To newIndex - 1
                sb.Append(tokens(i).Value)
            Next
            Return sb.ToString
        End Function

        Friend Shared Function GetNextTermIndex(tokens As IList(Of CommandTextToken), ByVal index As Integer) As Integer
            Return GetNextTermIndex(tokens, index, ".")
        End Function
        Private Shared Function GetNextTermIndex(tokens As IList(Of CommandTextToken), ByVal index As Integer, ByVal secondSeparator As String) As Integer
            If index >= tokens.Count Then Return -1
            ' Skip to the end of the term
            index += 1
            ' Steps over separator and name pairs, so the result can equal tokens.Count when the
            ' name ends the list. -1 is returned only when index is past the end.
            While index < tokens.Count - 1
                Dim CurrentToken As String = tokens(index).Value
                If CurrentToken = "." OrElse CurrentToken = secondSeparator Then
                    index += 2
                Else
                    Exit While
                End If
            End While
            Return index
        End Function

        ' The index parameter should be an opening bracket "("
        Friend Shared Function GetClosingBracketIndex(tokens As IList(Of CommandTextToken), ByVal index As Integer) As Integer
            ' Any other token returns index unchanged.
            If tokens(index).Value <> "(" Then Return index
            Dim BracketCount As Integer = 1
            index += 1
            ' The last token is not examined, so without an earlier match the result is
            ' tokens.Count - 1.
            While index < tokens.Count - 1
                Select Case tokens(index).Value
                    Case ")"
                        BracketCount -= 1
                        If BracketCount = 0 Then Exit While
                    Case "("
                        BracketCount += 1
                End Select
                index += 1
            End While
            Return index
        End Function
    End Class
End Namespace
