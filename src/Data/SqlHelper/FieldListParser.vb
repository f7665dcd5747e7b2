' Splits SQL-like text into comma- or semicolon-separated items and breaks one item into a field
' name and an optional alias. GetFields scans the text once and passes over quoted runs and
' parenthesised groups, so separators inside them don't split. GetWhereField takes the first item
' written as "@name" from that list and hands the rest of it to ParseField. ParseField works back
' from the item's last character to find the alias token. It then removes one layer of quoting and
' doubled quote characters from the alias and, when the remaining part is a single quoted token,
' from the name.
Namespace Data.SqlHelper
Friend NotInheritable Class FieldListParser
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing for null, empty or all-space input; only the space character counts as
    ''' padding. Items are trimmed of spaces, an empty item between two separators becomes a Nothing
    ''' entry, and a trailing separator adds no item, so "a,,b" gives {"a", Nothing, "b"} and "a,"
    ''' gives {"a"}.
    ''' </summary>
    Friend Shared Function GetFields(ByVal fields As String) As IList(Of String)
        If String.IsNullOrEmpty(fields) Then Return Nothing
        Dim c As String = fields
        Dim start As Integer = 0
        Do While start < c.Length AndAlso c(start) = " "c
            start += 1
        Loop
        If start = c.Length Then Return Nothing
        Dim [end] As Integer = c.Length
        Do While c([end] - 1) = " "c
            [end] -= 1
        Loop

        Dim result As New List(Of String)
        ' The first comma or semicolon met outside quotes and parentheses fixes the separator for
        ' the whole text, and the other character is kept as ordinary text, so "a, b; c" gives "a"
        ' and "b; c".
        Dim separator As Char = vbNullChar
        Dim i As Integer = start
        Do While i < [end]
            Select Case c(i)
                Case ","c, ";"c
                    If separator = vbNullChar Then separator = c(i)
                    If separator = c(i) Then
                        ' Skips spaces left after the previous separator; this cannot run past i
                        ' because c(i) is the separator itself.
                        Do While c(start) = " "c
                            start += 1
                        Loop
                        If start = i Then
                            result.Add(Nothing)
                        Else
                            Dim j As Integer = i - 1
                            Do While c(j) = " "c
                                j = j - 1
                            Loop
                            Dim item As String = c.Substring(start, j - start + 1)
                            result.Add(item)
                        End If
                        start = i + 1
                    End If
                    Exit Select
                Case """"c, "'"c, "["c, "`"c
                    ' Brackets close with "]" and the other quote characters close with
                    ' themselves. A doubled closing character, as in 'it''s', is read as escaped
                    ' and the scan goes on, and an unclosed quote consumes the rest of the text.
                    ' The loop leaves i on the closing character, and the i += 1 below steps past
                    ' it.
                    Dim endChar As Char = If(c(i) = "["c, "]"c, c(i))
                    Dim j As Integer = i + 1
                    Do While j < [end]
                        i += 1
                        If c(j) = endChar Then
                            j += 1
                            If j = [end] OrElse c(j) <> endChar Then Exit Do
                            i += 1
                        End If
                        j += 1
                    Loop
                    Exit Select
                Case "("c
                    ' Counts nesting so only the matching close bracket ends the group, keeping
                    ' the commas of "f(g(a,b),c)" in one item; an unbalanced group runs to [end].
                    Dim countBrackets As Integer = 1
                    Dim j As Integer = i + 1
                    Do While j < [end]
                        i += 1
                        If c(j) = ")"c Then
                            countBrackets -= 1
                            If countBrackets = 0 Then Exit Do
                        ElseIf c(j) = "("c Then
                            countBrackets += 1
                        End If
                        j += 1
                    Loop
                    Exit Select
            End Select
            i += 1
        Loop

        ' The last item has no separator after it and is added here; its trailing spaces were
        ' already cut off by [end].
        If start < [end] Then
            Do While c(start) = " "c
                start += 1
            Loop
            Dim item As String = c.Substring(start, [end] - start)
            result.Add(item)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the name part of the first item that starts with "@" and has more after it: for "x,
    ''' @[Order Id] AS k" that is "Order Id". Returns Nothing when no item qualifies.
    ''' </summary>
    Friend Shared Function GetWhereField(ByVal code As String) As String
        If String.IsNullOrEmpty(code) Then Return Nothing
        Dim fields As IList(Of String) = GetFields(code)
        If fields Is Nothing Then Return Nothing
        For Each item As String In fields
            If Not String.IsNullOrEmpty(item) AndAlso item.StartsWith("@", StringComparison.Ordinal) AndAlso item.Length > 1 Then
                Dim fieldName As String = Nothing
                Dim fieldAlias As String = Nothing
                ParseField(item.Substring(1), fieldName, fieldAlias)
                Return fieldName
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Both outputs are reset first, so empty input leaves both Nothing. Only a leading space
    ''' triggers trimming, and text with no space is a single name with no alias.
    ''' </summary>
    Friend Shared Sub ParseField(ByVal name As String, ByRef fieldName As String, ByRef fieldAlias As String)
        fieldName = Nothing
        fieldAlias = Nothing

        If String.IsNullOrEmpty(name) Then Exit Sub
        Dim start As Integer = name.IndexOf(" "c)
        If start = 0 Then
            name = name.Trim()
            start = name.IndexOf(" "c)
        End If

        If start < 0 Then
            'No space.
            fieldName = NameParser.RemoveNameBrackets(name)
        Else
            'Has space.
            Dim startSecond As Integer = -1
            ' The last character decides how far back the alias token reaches: startSecond becomes
            ' its first index, stays -1 when no separate token is found, and is 0 when the token
            ' spans the whole text.
            Dim lastChar As Char = name(name.Length - 1)
            Select Case lastChar
                ' Text ending in a single quote is taken as a string literal and kept whole, with
                ' no alias.
                Case "'"c
                    fieldName = name
                    Exit Sub

                Case """"c, "`"c
                    Dim i As Integer = name.Length - 2
                    Do While i >= 0
                        If name(i) = lastChar Then
                            If i > 0 AndAlso name(i - 1) = lastChar Then
                                i -= 1
                            Else
                                startSecond = i
                                Exit Do
                            End If
                        End If
                        i -= 1
                    Loop
                    Exit Select

                Case "]"c
                    ' Keeps moving left past "[" characters, so startSecond ends on the "[" that
                    ' opens the final bracketed token; "]]" pairs are stepped over and a lone "]"
                    ' stops the walk.
                    Dim i As Integer = name.Length - 2
                    Do While i >= 0
                        If name(i) = "["c Then
                            startSecond = i
                        ElseIf name(i) = "]"c Then
                            If i > 0 AndAlso name(i - 1) = "]"c Then
                                i -= 1
                            Else
                                Exit Do
                            End If
                        End If
                        i -= 1
                    Loop
                    Exit Select

                Case Else
                    Dim i As Integer = name.Length - 2
                    ' Spaces inside parentheses belong to the last token, as in "f(a, b)".
                    Dim depth As Integer = If(lastChar = ")"c, 1, 0)
                    Do While i >= 0
                        If name(i) = ")"c Then
                            depth += 1
                        ElseIf name(i) = "("c Then
                            If depth > 0 Then depth -= 1
                        ElseIf name(i) = " "c AndAlso depth = 0 Then
                            startSecond = i + 1
                            Exit Do
                        End If
                        i -= 1
                    Loop
                    Exit Select
            End Select

            ' A last token not preceded by a space is part of the name, such as "t.[my col]".
            If startSecond > 0 AndAlso name(startSecond - 1) <> " "c Then
                fieldName = name
                Exit Sub
            End If

            ' The text is one token here: a quoted one loses its outer characters and doubled
            ' quotes, so "[my col]" gives "my col", while an unquoted one such as "f(a, b)" is
            ' kept as written.
            If startSecond <= 0 Then
                'No second space.
                Select Case lastChar
                    Case """"c
                        fieldName = name.Substring(1, name.Length - 2).Replace("""""", """")
                    Case "`"c
                        fieldName = name.Substring(1, name.Length - 2).Replace("``", "`")
                    Case "]"c
                        fieldName = name.Substring(1, name.Length - 2).Replace("]]", "]")
                    Case Else
                        fieldName = name
                End Select
            Else
                'Has second space:
                start = startSecond - 1
                Do While name(start) = " "c
                    start -= 1
                Loop
                ' Recognises a preceding AS in any letter case: for "col AS x", start steps back
                ' over "AS" and its spaces, leaving name "col" and alias "x". When the part before
                ' the alias ends in an operator, as in "a + b", the whole text is an expression
                ' and becomes the name.
                If start > 2 AndAlso name(start - 2) = " "c AndAlso (name(start) = "s"c OrElse name(start) = "S"c) Then
                    Dim isAs As Boolean = name(start - 1) = "a"c OrElse name(start - 1) = "A"c
                    If isAs Then
                        start -= 3
                        Do While name(start) = " "c
                            start -= 1
                        Loop
                    End If
                ElseIf "+-*%&|^=><".IndexOf(name(start)) >= 0 Then
                    'Last char is an operator.
                    fieldName = name
                    Exit Sub
                End If

                fieldAlias = name.Substring(startSecond)

                Select Case lastChar
                    Case """"c
                        fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("""""", """")
                    Case "`"c
                        fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("``", "`")
                    Case "]"c
                        fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("]]", "]")
                    Case Else
                        'Do nothing
                End Select

                ' The name is unquoted only when it is exactly one quoted token: it must begin
                ' with the opener that matches its last character and hold no unpaired closer
                ' inside. Otherwise it is returned as written, as with "[a].[b]" or "t.col".
                fieldName = name.Substring(0, start + 1)
                Dim openChar As Char = fieldName(fieldName.Length - 1)
                Select Case openChar
                    Case """"c, "`"c
                        If fieldName(0) <> openChar Then Exit Sub
                        Dim i As Integer = fieldName.Length - 2
                        Do While i >= 0
                            If fieldName(i) = openChar Then
                                If i > 0 AndAlso fieldName(i - 1) = openChar Then
                                    i -= 1
                                ElseIf i > 0 Then
                                    Exit Sub
                                Else
                                    Exit Do
                                End If
                            End If
                            i -= 1
                        Loop
                        Exit Select

                    Case "]"c
                        If fieldName(0) <> "["c Then Exit Sub
                        Dim i As Integer = fieldName.Length - 2
                        Do While i >= 0
                            If fieldName(i) = "]"c Then
                                If i > 0 AndAlso fieldName(i - 1) = "]"c Then
                                    i -= 1
                                Else
                                    Exit Sub
                                End If
                            End If
                            i -= 1
                        Loop
                        Exit Select

                    Case Else
                        Exit Sub
                End Select

                Select Case openChar
                    Case """"c
                        fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("""""", """")
                    Case "`"c
                        fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("``", "`")
                    Case "]"c
                        fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("]]", "]")
                    Case Else
                        'Do nothing
                End Select
            End If
        End If
    End Sub
End Class
End Namespace
