Imports System.Text.RegularExpressions

Namespace Data.DbCore.ScriptParsers

    ''' <summary>
    ''' Splits a script into the commands DbSqlConnect runs one by one. DbSqlScriptBatchParser
    ''' does the scan; each dialect adds what its scripts need. Print lines (the print command,
    ''' such as "-- print text", at the start of a line) before or after a statement become
    ''' internal commands holding the text after the command. Empty and comment-only commands
    ''' are dropped.
    ''' </summary>
    Friend NotInheritable Class DbSqlScriptParser

        Private Sub New()
        End Sub

#Region "Dialects"

        Friend Shared Function ParseSqlServerScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {"["c, "]"c, """"c}, printCommand)
        End Function

        Friend Shared Function ParseSqlServerCeScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {"["c, "]"c, """"c}, printCommand)
        End Function

        ''' <summary>
        ''' A "--#SET TERMINATOR x" line changes the terminator, so routine bodies keep their
        ''' semicolons.
        ''' </summary>
        Friend Shared Function ParseDb2ScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {""""c}, printCommand, directive:=Db2Terminator)
        End Function

        ''' <summary>
        ''' A "DELIMITER x" line changes the terminator; a backslash escapes inside quotes.
        ''' </summary>
        Friend Shared Function ParseMySqlScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {"`"c, """"c}, printCommand, directive:=MySqlDelimiter, backslashEscapes:=True)
        End Function

        ''' <summary>
        ''' Dollar-quoted bodies ($$...$$, $tag$...$tag$) are kept whole.
        ''' </summary>
        Friend Shared Function ParsePostgreSqlScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {""""c}, printCommand, dollarQuotes:=True)
        End Function

        ''' <summary>
        ''' A procedure, function or trigger runs whole up to its END_PROCEDURE, END_FUNCTION or
        ''' END_TRIGGER.
        ''' </summary>
        Friend Shared Function ParseNuoDbScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {""""c}, printCommand, blockStart:=NuoDbBlockStart, blockEnd:=NuoDbBlockEnd)
        End Function

        ''' <summary>
        ''' A trigger runs whole up to the END that follows a statement of its BEGIN...END body.
        ''' </summary>
        Friend Shared Function ParseSQLiteScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {""""c, "["c, "]"c, "`"c}, printCommand, blockStart:=SQLiteBlockStart, blockEnd:=SQLiteBlockEnd)
        End Function

        ''' <summary>
        ''' $$...$$ bodies are kept whole; a backslash escapes inside quotes.
        ''' </summary>
        Friend Shared Function ParseSnowflakeScriptToCommands(query As String, batchTerminator As String, printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, {""""c}, printCommand, dollarQuotes:=True, backslashEscapes:=True)
        End Function

        Friend Shared Function ParseStandardScriptToCommands(query As String, batchTerminator As String, nameDelimiters As Char(), printCommand As String) As IList(Of DbExecuteCommand)
            Return ParseScript(query, batchTerminator, nameDelimiters, printCommand)
        End Function

        ''' <summary>
        ''' As SQL*Plus: a SQL statement ends with ";" at the end of a line or with a "/" line, and
        ''' is sent without the ";". A PL/SQL unit (DECLARE, BEGIN, CREATE PROCEDURE, FUNCTION,
        ''' PACKAGE, TRIGGER, TYPE, LIBRARY) runs whole with its "END;" up to the "/" line.
        ''' </summary>
        Friend Shared Function ParseOracleScriptToCommands(query As String) As IList(Of DbExecuteCommand)
            Dim commands As New List(Of DbExecuteCommand)
            Dim blocks As New DbSqlScriptBatchParser(query, "/", {""""c})
            Dim block As String = blocks.GetNextCommand()
            While block IsNot Nothing
                Dim parser As New DbSqlScriptBatchParser(block, ";", {""""c})
                Dim start As Integer = parser.Position
                Dim text As String = parser.GetNextCommand()
                While text IsNot Nothing
                    If OraclePlSqlStart.IsMatch(text) Then
                        AddCommands(commands, block.Substring(start), Nothing)
                        Exit While
                    End If
                    AddCommands(commands, text, Nothing)
                    start = parser.Position
                    text = parser.GetNextCommand()
                End While
                block = blocks.GetNextCommand()
            End While
            Return commands
        End Function

#End Region

#Region "Private members"

        ' Whitespace and comments before the first word of a command.
        Private Const LeadingComments As String = "^(?:\s+|--[^\r\n]*|/\*.*?\*/)*"

        Private Shared ReadOnly Db2Terminator As New Regex("^[ \t]*--#SET[ \t]+TERMINATOR[ \t]+(\S+)[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Private Shared ReadOnly MySqlDelimiter As New Regex("^[ \t]*DELIMITER[ \t]+(\S+)[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Private Shared ReadOnly NuoDbBlockStart As New Regex(LeadingComments & "CREATE\s+(?:OR\s+REPLACE\s+)?(?:PROCEDURE|FUNCTION|TRIGGER)\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly NuoDbBlockEnd As New Regex("\bEND_(?:PROCEDURE|FUNCTION|TRIGGER)$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly SQLiteBlockStart As New Regex(LeadingComments & "CREATE\s+(?:TEMP(?:ORARY)?\s+)?TRIGGER\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly SQLiteBlockEnd As New Regex("(?:^|;)\s*END$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly OraclePlSqlStart As New Regex(LeadingComments & "(?:DECLARE|BEGIN|CREATE\s+(?:OR\s+REPLACE\s+)?(?:(?:NON)?EDITIONABLE\s+)?(?:PROCEDURE|FUNCTION|PACKAGE|TRIGGER|TYPE|LIBRARY))\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly UseCommand As New Regex("^USE[ \t]+[^\r\n]+$", RegexOptions.IgnoreCase)

        Private Shared ReadOnly LineBreaks As Char() = {ControlChars.Cr, ControlChars.Lf}

        ''' <summary>
        ''' A directive line splits the script into parts, each scanned with the terminator the
        ''' last directive named. A command starting with blockStart takes the following commands
        ''' up to the one matching blockEnd, and runs as one without its last terminator.
        ''' </summary>
        Private Shared Function ParseScript(query As String, terminator As String, nameDelimiters As Char(), printCommand As String,
                                            Optional directive As Regex = Nothing,
                                            Optional dollarQuotes As Boolean = False,
                                            Optional backslashEscapes As Boolean = False,
                                            Optional blockStart As Regex = Nothing,
                                            Optional blockEnd As Regex = Nothing) As IList(Of DbExecuteCommand)
            Dim parts As New List(Of (Script As String, Terminator As String))
            Dim offset As Integer = 0
            If directive IsNot Nothing Then
                For Each m As Match In directive.Matches(query)
                    parts.Add((query.Substring(offset, m.Index - offset), terminator))
                    terminator = m.Groups(1).Value
                    offset = m.Index + m.Length
                Next
            End If
            parts.Add((query.Substring(offset), terminator))

            Dim commands As New List(Of DbExecuteCommand)
            For Each part In parts
                Dim parser As New DbSqlScriptBatchParser(part.Script, part.Terminator, nameDelimiters, dollarQuotes, backslashEscapes)
                Dim start As Integer = parser.Position
                Dim text As String = parser.GetNextCommand()
                While text IsNot Nothing
                    If blockStart IsNot Nothing AndAlso blockStart.IsMatch(text) Then
                        While text IsNot Nothing AndAlso Not blockEnd.IsMatch(text.TrimEnd())
                            text = parser.GetNextCommand()
                        End While
                        text = part.Script.Substring(start, parser.Position - start).Trim()
                        If text.EndsWith(part.Terminator, StringComparison.OrdinalIgnoreCase) Then text = text.Substring(0, text.Length - part.Terminator.Length)
                    End If
                    AddCommands(commands, text, printCommand)
                    start = parser.Position
                    text = parser.GetNextCommand()
                End While
            Next
            Return commands
        End Function

        ''' <summary>
        ''' Print lines before the statement are added before it and those after it after it;
        ''' inside the statement they stay comments.
        ''' </summary>
        Private Shared Sub AddCommands(commands As IList(Of DbExecuteCommand), text As String, printCommand As String)
            Dim body As String = text.Trim()
            Do
                Dim lineEnd As Integer = body.IndexOfAny(LineBreaks)
                Dim message As String = GetPrintMessage(If(lineEnd < 0, body, body.Substring(0, lineEnd)), printCommand)
                If message Is Nothing Then Exit Do
                commands.Add(New DbExecuteCommand With {.IsInternal = True, .CommandText = message})
                body = If(lineEnd < 0, String.Empty, body.Substring(lineEnd).TrimStart())
            Loop
            Dim after As New List(Of String)
            Do
                Dim lineStart As Integer = body.LastIndexOfAny(LineBreaks) + 1
                Dim message As String = GetPrintMessage(body.Substring(lineStart).Trim(), printCommand)
                If message Is Nothing Then Exit Do
                after.Insert(0, message)
                body = body.Substring(0, lineStart).TrimEnd()
            Loop
            If Not DbExecuteCommand.IsCommentOnly(body) Then
                commands.Add(New DbExecuteCommand With {.CommandText = body, .IsUse = UseCommand.IsMatch(body)})
            End If
            For Each message As String In after
                commands.Add(New DbExecuteCommand With {.IsInternal = True, .CommandText = message})
            Next
        End Sub

        ''' <summary>
        ''' The text after the print command when the line starts with it (case ignored) followed
        ''' by a space or nothing, else Nothing.
        ''' </summary>
        Private Shared Function GetPrintMessage(line As String, printCommand As String) As String
            If String.IsNullOrEmpty(printCommand) OrElse Not line.StartsWith(printCommand, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If line.Length > printCommand.Length AndAlso Not Char.IsWhiteSpace(line.Chars(printCommand.Length)) Then Return Nothing
            Return line.Substring(printCommand.Length).Trim()
        End Function

#End Region

    End Class
End Namespace
