' Wraps one command's text and classifies it by its leading keyword: insert/update/delete,
' non-query, session change, or comment-only. Text enters through CommandText, whose setter
' normalizes it with FixCommandText before any classifier reads the backing field, so every check
' sees the adjusted text. IsCommentOnly also exists as a shared function for raw strings.
Namespace Data.DbCore.ScriptParsers
    Friend Class DbExecuteCommand

#Region "Public members"

        Public Sub New()
        End Sub

        Public Property [IsInternal] As Boolean

        ''' <summary>
        ''' The setter passes the backing field by reference, so the getter returns the adjusted
        ''' text; "SELECT" + CrLf + "1" comes back with a space after SELECT.
        ''' </summary>
        Public Property CommandText As String
            Get
                Return _CommandText
            End Get
            Set
                _CommandText = Value
                FixCommandText(_CommandText)
            End Set
        End Property

        ''' <summary>
        ''' Inserts a space at index 6 only when the text starts with SELECT in any case and a CR or
        ''' LF sits right after it; texts under 8 characters are left unchanged.
        ''' </summary>
        Friend Shared Sub FixCommandText(ByRef commandText As String)
            Dim ct As String = commandText
            If String.IsNullOrEmpty(ct) OrElse ct.Length < 8 Then Return
            If (ct.Chars(6) = ControlChars.Cr OrElse ct.Chars(6) = ControlChars.Lf) AndAlso
                    ct.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then _
                commandText = ct.Insert(6, " ")
        End Sub

        Public Property IsUse As Boolean

        ''' <summary>
        ''' Compares the first six characters upper-cased, so "ALTER " needs its trailing space and
        ''' gives True only when SESSION follows, ignoring case.
        ''' </summary>
        Public ReadOnly Property IsInsertUpdateDelete As Boolean
            Get
                If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
                Select Case _CommandText.Substring(0, 6).ToUpperInvariant
                    Case "INSERT", "UPDATE", "DELETE"
                        Return True
                    Case "ALTER "
                        If Me.CommandText.Substring(6).TrimStart.StartsWith("SESSION", StringComparison.OrdinalIgnoreCase) Then Return True
                End Select
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Takes the word before the first space, so "create table t" gives CREATE and True; text
        ''' with no space gives False.
        ''' </summary>
        Public ReadOnly Property IsNonQuery As Boolean
            Get
                If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
                Dim idx = _CommandText.IndexOf(" "c)
                If idx < 0 Then Return False
                Dim command As String = _CommandText.Substring(0, idx)
                Select Case command.ToUpperInvariant
                    Case "INSERT", "UPDATE", "DELETE", "DROP", "ALTER", "CREATE"
                        Return True
                End Select
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other checks this prefix match is case-sensitive, so "alter session" gives
        ''' False.
        ''' </summary>
        Public ReadOnly Property IsAlterSession As Boolean
            Get
                If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
                If _CommandText.StartsWith("ALTER SESSION", StringComparison.Ordinal) OrElse
                    _CommandText.StartsWith("SET SESSION", StringComparison.Ordinal) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Function IsCommentOnly() As Boolean
            'Returns true if command text consists only from line, block or multiline comments
            Return IsCommentOnly(CommandText)
        End Function

        Public Shared Function IsCommentOnly(commandText As String) As Boolean
            'Returns true if command text consists only from line, block or multiline comments
            Dim cmd As String = commandText
            If String.IsNullOrWhiteSpace(cmd) Then Return True
            ' len is the index where the scan stops; one or two non-blank characters return False
            ' here.
            Dim len As Integer = cmd.Length - 3
            If len < 0 Then Return False
            Dim idx As Integer = 0
            'skip whitespace
            While True
                Select Case cmd.Chars(idx)
                    Case ControlChars.Cr, ControlChars.Lf, " "c, ControlChars.Tab
                        'skip
                    Case "-"c
                        ' Only "-- " with a space opens a comment, so "--x" gives False; "-- x"
                        ' finds no line break and returns True.
                        If cmd.Chars(idx + 1) = "-"c AndAlso cmd.Chars(idx + 2) = " "c Then
                            'comment line found, skip it until the end of the line
                            idx = cmd.IndexOfAny(LineBreaks, idx + 1)
                            If idx >= 0 AndAlso idx < len Then
                                'continue ... 
                            Else
                                'not found
                                Return True
                            End If
                        Else
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
                'check next char
                idx += 1
                ' The last three characters are not scanned one by one; they must all be
                ' whitespace.
                If idx = len Then Return String.IsNullOrWhiteSpace(cmd.Substring(idx))
            End While
        End Function

#End Region

#Region "Private members"

        Private Shared ReadOnly LineBreaks As Char() = {ControlChars.Cr, ControlChars.Lf}

        Private _CommandText As String

#End Region

    End Class
End Namespace
