Namespace Data.DbCore.ScriptParsers
    Friend Class DbSqlScriptBatchParser

#Region "Constructors"

        ''' <summary>
        ''' The scan stops only at quotes, dashes, slashes, CR, LF and the given name delimiters
        ''' (and at $ or \ when asked). A terminator counts only at the end of a line outside
        ''' quotes and comments, trailing spaces allowed. With dollarQuotes, $$...$$ and
        ''' $tag$...$tag$ bodies are skipped; with backslashEscapes, a backslash escapes the next
        ''' character inside quotes.
        ''' </summary>
        Public Sub New(script As String, terminator As String, nameDelimiters As Char(), Optional dollarQuotes As Boolean = False, Optional backslashEscapes As Boolean = False)
            Me.Script = script
            Me.Terminator = terminator
            Dim sb As New Text.StringBuilder("'-/" & ControlChars.CrLf)
            For Each d As Char In nameDelimiters
                sb.Append(d)
            Next
            If dollarQuotes Then sb.Append("$"c)
            If backslashEscapes Then sb.Append("\"c)
            ReDim Me.SearchChars(sb.Length - 1)
            sb.CopyTo(0, Me.SearchChars, 0, sb.Length)
            Me.IsSemicolonTerminator = (terminator = ";")
            ' Len returns 0 for Nothing, so a null script yields no commands.
            Me.LastCharIndex = Len(script) - 1
        End Sub

#End Region

#Region "Public members"

        ''' <summary>
        ''' Returns the next command without its terminator. Returns String.Empty for a blank line
        ''' when the terminator is ";", and Nothing once the script is used up.
        ''' </summary>
        Public Function GetNextCommand() As String
            If Current > LastCharIndex Then Return Nothing

            Dim offset As Integer = Current
            Dim i As Integer = Script.IndexOfAny(SearchChars, Current)
            Dim literal As Boolean = False
            Dim quotedIdentifier As Boolean = False
            Dim delim As Char = ChrW(0)

            While i >= 0
                'Single quoted literal/comment
                Select Case Script.Chars(i)
                    Case "'"c
                        If Not quotedIdentifier Then
                            ' A doubled '' toggles twice and leaves the state unchanged. Inside a
                            ' literal, dashes and line breaks are ignored, so a literal may span
                            ' lines.
                            literal = Not literal
                        End If
                    Case "\"c
                        'Escaped \' or \" (searched only with backslashEscapes)
                        If literal OrElse (quotedIdentifier AndAlso delim = """"c) Then i += 1
                    Case Else
                        If Not literal Then
                            Select Case Script.Chars(i)
                                Case delim
                                    If i < LastCharIndex AndAlso Script.Chars(i + 1) = delim Then
                                        'Escaped ]] or ""
                                        i += 1
                                    Else
                                        quotedIdentifier = False
                                        delim = ChrW(0)
                                    End If
                                Case Else
                                    If Not quotedIdentifier Then
                                        Select Case Script.Chars(i)
                                            Case "["c
                                                quotedIdentifier = True
                                                delim = "]"c
                                            Case """"c, "`"c
                                                quotedIdentifier = True
                                                delim = Script.Chars(i)
                                            Case "-"c
                                                If i < LastCharIndex AndAlso Script.Chars(i + 1) = "-"c Then
                                                    'Line comment
                                                    i = Script.IndexOfAny(LineEndChars, i + 1)
                                                    If i < 0 Then Exit While
                                                    If i < LastCharIndex AndAlso Script.Chars(i + 1) = ControlChars.Lf Then
                                                        'Move to LF in CRLF
                                                        i += 1
                                                    End If
                                                End If
                                            Case "/"c
                                                If i < LastCharIndex AndAlso Script.Chars(i + 1) = "*"c Then
                                                    'Block comment
                                                    i = Script.IndexOf("*/", i + 2, StringComparison.Ordinal)
                                                    If i < 0 Then Exit While
                                                    i += 1
                                                End If
                                            Case "$"c
                                                Dim tag As String = GetDollarTag(i)
                                                If tag IsNot Nothing Then
                                                    'Dollar-quoted body
                                                    i = Script.IndexOf(tag, i + tag.Length, StringComparison.Ordinal)
                                                    If i < 0 Then Exit While
                                                    i += tag.Length - 1
                                                End If
                                            Case ControlChars.Cr, ControlChars.Lf
                                                If i = offset Then
                                                    ' With other terminators, leading line breaks are
                                                    ' skipped rather than returned as empty commands.
                                                    If Not IsSemicolonTerminator Then
                                                        'Command starts with terminator
                                                        '***NO error checking
                                                        offset = i + 1
                                                    Else
                                                        If Script.Chars(i) = ControlChars.Cr AndAlso
                                                                    i < LastCharIndex AndAlso
                                                                    Script.Chars(i + 1) = ControlChars.Lf Then
                                                            'ODBC return special
                                                            Current = i + 2
                                                        Else
                                                            Current = i + 1
                                                        End If
                                                        Return String.Empty
                                                    End If
                                                Else
                                                    ' With ";" and "SELECT 1;\r\nSELECT 2", i is the CR
                                                    ' at 9, the character before it is ";", Current
                                                    ' becomes 11 and "SELECT 1" is returned.
                                                    Dim t As Integer = FindTerminator(i, offset)
                                                    If t >= 0 Then
                                                        If i < LastCharIndex AndAlso Script.Chars(i + 1) = ControlChars.Lf Then
                                                            'end cr in special case
                                                            Current = i + 2
                                                        Else
                                                            Current = i + 1
                                                        End If
                                                        Return Script.Substring(offset, t - offset)
                                                    End If
                                                End If
                                        End Select
                                    End If
                            End Select
                        End If
                End Select
                i = Script.IndexOfAny(SearchChars, i + 1)
            End While
            ' Text after the last line break becomes the final command, without its terminator.
            ' Current moves past the end, so later calls return Nothing.
            If Current <= LastCharIndex Then
                Current = LastCharIndex + 1
                Dim t As Integer = FindTerminator(LastCharIndex + 1, offset)
                Return Script.Substring(offset, If(t >= 0, t, LastCharIndex + 1) - offset)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Start index of the next command, for callers that join several commands into one.
        ''' </summary>
        Friend ReadOnly Property Position As Integer
            Get
                Return Current
            End Get
        End Property

#End Region

#Region "Private members"

        Private Script As String 'T-SQL script
        Private Terminator As String 'Batch terminator
        Private LastCharIndex As Integer
        Private SearchChars As Char()
        Private LineEndChars As Char() = {ControlChars.Cr, ControlChars.Lf}
        ''' <summary>
        ''' Start index of the next command. It is advanced only when something is returned or the
        ''' end is reached.
        ''' </summary>
        Private Current As Integer = 0
        Private IsSemicolonTerminator As Boolean

        ''' <summary>
        ''' Start index of the terminator that ends the text from offset up to lineEnd, or -1. Case
        ''' is ignored. With ";", a line holding only GO ends a command too, and is dropped.
        ''' </summary>
        Private Function FindTerminator(lineEnd As Integer, offset As Integer) As Integer
            Dim t As Integer = FindTerminator(lineEnd, offset, Terminator)
            If t < 0 AndAlso IsSemicolonTerminator Then t = FindTerminator(lineEnd, offset, "GO")
            Return t
        End Function

        Private Function FindTerminator(lineEnd As Integer, offset As Integer, term As String) As Integer
            Dim j As Integer = SkipSpacesBack(lineEnd, offset) - Len(term)
            If j < offset OrElse Not String.Equals(Script.Substring(j, Len(term)), term, StringComparison.OrdinalIgnoreCase) Then Return -1
            ' GO and Oracle's slash must stand alone on their line, so "FROM CARGO" ends no batch.
            If Char.IsLetter(term.Chars(0)) OrElse term = "/" Then
                Dim k As Integer = SkipSpacesBack(j, offset)
                If k > offset AndAlso Script.Chars(k - 1) <> ControlChars.Cr AndAlso Script.Chars(k - 1) <> ControlChars.Lf Then Return -1
            End If
            Return j
        End Function

        Private Function SkipSpacesBack(index As Integer, offset As Integer) As Integer
            While index > offset AndAlso (Script.Chars(index - 1) = " "c OrElse Script.Chars(index - 1) = ControlChars.Tab)
                index -= 1
            End While
            Return index
        End Function

        ''' <summary>
        ''' The opening $$ or $tag$ at index, or Nothing. A $ inside a name (a$b) or before a digit
        ''' ($1) opens nothing.
        ''' </summary>
        Private Function GetDollarTag(index As Integer) As String
            If index > 0 AndAlso (Char.IsLetterOrDigit(Script.Chars(index - 1)) OrElse Script.Chars(index - 1) = "_"c) Then Return Nothing
            Dim j As Integer = index + 1
            While j <= LastCharIndex AndAlso (Char.IsLetter(Script.Chars(j)) OrElse Script.Chars(j) = "_"c OrElse (j > index + 1 AndAlso Char.IsDigit(Script.Chars(j))))
                j += 1
            End While
            If j > LastCharIndex OrElse Script.Chars(j) <> "$"c Then Return Nothing
            Return Script.Substring(index, j - index + 1)
        End Function

#End Region

    End Class
End Namespace
