Namespace Data.DbCore.ScriptParsers
    Friend Class DbSqlScriptBatchParser

#Region "Constructors"

        ''' <summary>
        ''' The scan stops only at quotes, dashes, CR, LF and the given name delimiters. A
        ''' terminator counts only when one of these stop characters, normally a line break,
        ''' directly follows it outside quotes.
        ''' </summary>
        Public Sub New(script As String, terminator As String, nameDelimiters As Char())
            Me.Script = script
            Me.Terminator = terminator
            Dim sb As New Text.StringBuilder("'-" & ControlChars.CrLf)
            For Each d As Char In nameDelimiters
                sb.Append(d)
            Next
            ReDim Me.SearchChars(sb.Length - 1)
            sb.CopyTo(0, Me.SearchChars, 0, sb.Length)
            Me.IsSemicolonTerminator = (terminator = ";")
            ' A semicolon must match exactly. Other terminators, such as GO, ignore case.
            Me.ComparisonType = If(terminator = ";", StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            ' Len returns 0 for Nothing, so a null script yields no commands.
            Me.LastCharIndex = Len(script) - 1
            Me.TerminatorLength = Len(terminator)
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
                                            Case Else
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
                                                ElseIf i - TerminatorLength >= offset Then
                                                    ' With ";" and "SELECT 1;\r\nSELECT 2", i is the CR
                                                    ' at 9, the character before it is ";", Current
                                                    ' becomes 11 and "SELECT 1" is returned. A line
                                                    ' holding only GO, within five characters, is
                                                    ' dropped when the terminator does not match.
                                                    If String.Equals(Script.Substring(i - TerminatorLength, TerminatorLength), Terminator, ComparisonType) Then
                                                        If i < LastCharIndex AndAlso Script.Chars(i + 1) = ControlChars.Lf Then
                                                            'end cr in special case
                                                            Current = i + 2
                                                        Else
                                                            Current = i + 1
                                                        End If
                                                        Return Script.Substring(offset, i - TerminatorLength - offset)
                                                    ElseIf i - offset <= 5 AndAlso String.Equals(Script.Substring(offset, i - offset).Trim(), "GO", StringComparison.OrdinalIgnoreCase) Then
                                                        'Terminator is GO
                                                        offset = i + 1
                                                    End If
                                                End If
                                        End Select
                                    End If
                            End Select
                        End If
                End Select
                i = Script.IndexOfAny(SearchChars, i + 1)
            End While
            ' Text after the last line break becomes the final command unless it is only GO.
            ' Current moves past the end, so later calls return Nothing.
            If Current < LastCharIndex Then
                Current = LastCharIndex + 1
                If LastCharIndex - TerminatorLength >= offset AndAlso String.Equals(Script.Substring(LastCharIndex - TerminatorLength, TerminatorLength), Terminator, ComparisonType) AndAlso Script.Chars(LastCharIndex) <> "'"c Then
                    Return Script.Substring(offset, LastCharIndex - TerminatorLength - offset)
                ElseIf Not String.Equals(Script.Substring(offset).Trim, "GO", StringComparison.OrdinalIgnoreCase) Then
                    Return Script.Substring(offset)
                End If
            End If
            Return Nothing
        End Function

#End Region

#Region "Private members"

        Private Script As String 'T-SQL script
        Private Terminator As String 'Batch terminator
        Private ComparisonType As StringComparison
        Private LastCharIndex As Integer
        Private TerminatorLength As Integer
        Private SearchChars As Char()
        Private LineEndChars As Char() = {ControlChars.Cr, ControlChars.Lf}
        ''' <summary>
        ''' Start index of the next command. It is advanced only when something is returned or the
        ''' end is reached.
        ''' </summary>
        Private Current As Integer = 0
        Private IsSemicolonTerminator As Boolean

#End Region

    End Class
End Namespace
