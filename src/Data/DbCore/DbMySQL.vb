' Turns the text of a MySQL routine declaration into SQL that yields one row per parameter.
' GetParameterSectionFromDeclaration cuts out the text between the first opening bracket and its
' matching closing bracket. ParamListParser takes such a list, splits it on commas outside type
' brackets, and parses each declaration into mode, name, type and size fields. It then emits a
' bracketed SELECT ... UNION SELECT expression. Ordinals start at 1, and only the row with ordinal
' 1 opens the bracket, so the parser's numbering and the SQL builder depend on each other.
Namespace Data.DbCore
    Friend Module DbMySQL

        ''' <summary>
        ''' Holds one parsed parameter; the size fields are kept as text and copied unchanged into
        ''' the generated SQL, with empty values written as NULL.
        ''' </summary>
        Private Structure ParameterData
            Friend PARAMETER_NAME As String
            Friend ORDINAL_POSITION As Integer
            Friend PARAMETER_MODE As String
            Friend DATA_TYPE As String
            Friend CHARACTER_MAXIMUM_LENGTH As String
            Friend NUMERIC_PRECISION As String
            Friend NUMERIC_SCALE As String
        End Structure

        ''' <summary>
        ''' Tracks nesting depth by stepping through the next '(' and the next ')' positions
        ''' together. Example: for "p(IN a DECIMAL(10,2), OUT b INT) BEGIN" the inner '(' raises the
        ''' depth to 2, the ')' after 2 lowers it to 1, and the ')' after INT lowers it to 0, giving
        ''' "IN a DECIMAL(10,2), OUT b INT". Returns False when there is no bracket pair or the
        ''' first ')' comes before the first '('.
        ''' </summary>
        Friend Function GetParameterSectionFromDeclaration(ByVal s As String, ByRef parameterSection As String) As Boolean
            parameterSection = Nothing
            Dim firstBracket As Integer = s.IndexOf("("c)
            Dim lastBracket As Integer = s.IndexOf(")"c)
            If firstBracket < 0 OrElse lastBracket < 0 OrElse lastBracket < firstBracket Then
                Return False
            End If

            Dim parameterSectionStartIndex As Integer = firstBracket
            Dim parameterSectionEndIndex As Integer = -1
            Dim openBrackets As Integer = 1
            'find index of next opened bracket
            firstBracket = s.IndexOf("("c, firstBracket + 1)
            While openBrackets > 0 AndAlso lastBracket >= 0
                If firstBracket < 0 AndAlso lastBracket < 0 Then
                    'error in command text
                    Exit While
                End If
                If firstBracket < 0 Then
                    'no opened brackets more
                    openBrackets -= 1
                    parameterSectionEndIndex = lastBracket
                    lastBracket = s.IndexOf(")"c, lastBracket + 1)
                Else
                    If lastBracket < 0 Then
                        'error in command text
                        Exit While
                    Else
                        If lastBracket < firstBracket Then
                            'first closed bracket is less that next opened
                            openBrackets -= 1
                            parameterSectionEndIndex = lastBracket
                            lastBracket = s.IndexOf(")"c, lastBracket + 1)
                        Else
                            'first opened bracket is less that next closed
                            openBrackets += 1
                            firstBracket = s.IndexOf("("c, firstBracket + 1)
                        End If
                    End If
                End If
            End While

            If parameterSectionEndIndex < 0 Then
                Return False
            End If
            ' The section is assigned before the balance check, so with unbalanced brackets the
            ' out value holds text up to the last closing bracket seen while the function returns
            ' False.
            parameterSection = s.Substring(parameterSectionStartIndex + 1, parameterSectionEndIndex - parameterSectionStartIndex - 1)

            If openBrackets > 0 Then
                'error in parsing brackets / no closed bracket
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Parses one declaration such as "OUT `total` DECIMAL(10,2)": the bracket text gives
        ''' precision "10" and scale "2" (without a comma it is the maximum length, e.g. "50" for
        ''' VARCHAR(50)), the last word is the type DECIMAL, and the rest splits at the first space
        ''' into mode OUT and name total with backticks removed. A declaration without a mode, such
        ''' as "a INT", gets mode IN.
        ''' </summary>
        Private Function ParseDeclaration(ByVal s As String, ByVal ordinalPosition As Integer) As ParameterData
            Dim parameterData As New ParameterData
            parameterData.ORDINAL_POSITION = ordinalPosition

            'CHARACTER_MAXIMUM_LENGTH or NUMERIC_PRECISION + NUMERIC_SCALE
            Dim index As Integer = s.IndexOf("("c)
            If index > 0 Then
                parameterData.CHARACTER_MAXIMUM_LENGTH = s.Substring(index + 1, s.IndexOf(")"c) - index - 1)
                s = s.Substring(0, index).Trim
                If parameterData.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) > 0 Then
                    parameterData.NUMERIC_SCALE = parameterData.CHARACTER_MAXIMUM_LENGTH.Substring(parameterData.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) + 1)
                    parameterData.NUMERIC_PRECISION = parameterData.CHARACTER_MAXIMUM_LENGTH.Substring(0, parameterData.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c))
                    parameterData.CHARACTER_MAXIMUM_LENGTH = Nothing
                End If
            End If
            'DATA_TYPE
            index = s.LastIndexOf(" "c)
            parameterData.DATA_TYPE = s.Substring(index + 1)
            s = s.Substring(0, index).Trim

            'PARAMETER_MODE
            'PARAMETER_NAME
            index = s.IndexOf(" "c)
            If index >= 0 Then
                parameterData.PARAMETER_NAME = s.Substring(index + 1).Trim
                parameterData.PARAMETER_MODE = s.Substring(0, index)
            Else
                parameterData.PARAMETER_NAME = s
                parameterData.PARAMETER_MODE = "IN"
            End If

            'remove `
            parameterData.PARAMETER_NAME = parameterData.PARAMETER_NAME.Replace("`", "")

            Return parameterData
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value can sit inside a quoted SQL literal; AppendFormat
        ''' writes a Nothing value as an empty literal ''.
        ''' </summary>
        Private Function EscapeSqlText(ByVal value As String) As String
            If value Is Nothing Then
                Return Nothing
            End If
            Return value.Replace("'", "''")
        End Function

        Private Sub AppendParameter(ByVal sb As Text.StringBuilder, ByVal schema As String, ByVal name As String, ByVal parameter As ParameterData)
            ' Only the row with ordinal 1 opens the bracket, so rows must be appended in order
            ' starting at 1, and every later row is joined with UNION SELECT. Sizes are written
            ' without quotes, so they must already be numeric text.
            sb.Append(If(parameter.ORDINAL_POSITION = 1, "(SELECT" & vbCrLf, "UNION SELECT"))
            sb.AppendFormat(" '{0}' AS SPECIFIC_SCHEMA", EscapeSqlText(schema))
            sb.AppendFormat(", '{0}' AS SPECIFIC_NAME", EscapeSqlText(name))
            sb.AppendFormat(", {0} AS ORDINAL_POSITION", parameter.ORDINAL_POSITION)
            sb.AppendFormat(", '{0}' AS PARAMETER_MODE", EscapeSqlText(parameter.PARAMETER_MODE))
            sb.AppendFormat(", '{0}' AS PARAMETER_NAME", EscapeSqlText(parameter.PARAMETER_NAME))
            sb.AppendFormat(", '{0}' AS DATA_TYPE", EscapeSqlText(parameter.DATA_TYPE))
            sb.AppendFormat(", {0} AS CHARACTER_MAXIMUM_LENGTH", If(String.IsNullOrEmpty(parameter.CHARACTER_MAXIMUM_LENGTH), "NULL", parameter.CHARACTER_MAXIMUM_LENGTH))
            sb.AppendFormat(", {0} AS NUMERIC_PRECISION", If(String.IsNullOrEmpty(parameter.NUMERIC_PRECISION), "NULL", parameter.NUMERIC_PRECISION))
            sb.AppendFormat(", {0} AS NUMERIC_SCALE", If(String.IsNullOrEmpty(parameter.NUMERIC_SCALE), "NULL", parameter.NUMERIC_SCALE))
            sb.AppendLine()
        End Sub

        ''' <summary>
        ''' Returns an empty string for an empty or blank list; otherwise it returns the row set,
        ''' closed by the ')' appended here.
        ''' </summary>
        Friend Function ParamListParser(ByVal schema As String, ByVal name As String, ByVal paramList As String) As String
            'MODE NAME DATA-TYPE DEFAULT COMMENT
            Dim parameters As IList(Of ParameterData) = ParseParamList(paramList)

            Dim sb As New System.Text.StringBuilder
            For Each parameter As ParameterData In parameters
                AppendParameter(sb, schema, name, parameter)
            Next
            If sb.Length > 0 Then
                sb.Append(")"c)
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Splits on commas outside type brackets and numbers the declarations from 1 in order.
        ''' Example: for "IN a INT, OUT b DECIMAL(10,2)" the first comma lies before '(' and splits
        ''' off "IN a INT", the comma inside DECIMAL(10,2) is skipped, and the remaining text
        ''' becomes declaration 2.
        ''' </summary>
        Private Function ParseParamList(ByVal paramList As String) As IList(Of ParameterData)
            Dim result As New List(Of ParameterData)

            ' Line breaks and tabs become spaces so ParseDeclaration can split on single spaces.
            Dim current As String = paramList.Trim.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
            Dim found As Integer = 0
            Dim idxOpen As Integer = current.IndexOf("("c)
            Dim idxClosed As Integer = current.IndexOf(")"c)
            Dim atIndex As Integer = current.IndexOf(","c)
            ' The loop ends when no comma is left, and also when a comma sits at index 0.
            While atIndex > 0
                If atIndex > idxOpen AndAlso atIndex > idxClosed Then 'KE
                    'process current part
                    result.Add(ParseDeclaration(current.Substring(found, atIndex - found).Trim, result.Count + 1))
                    found = atIndex + 1

                    atIndex = current.IndexOf(","c, atIndex + 1)
                    ' The bracket positions are looked up again only in this branch, and they are
                    ' searched from just after the next comma, not from the split point.
                    idxOpen = current.IndexOf("("c, atIndex + 1)
                    idxClosed = current.IndexOf(")"c, atIndex + 1)

                ElseIf atIndex > idxOpen AndAlso atIndex < idxClosed Then 'K,E
                    'skip comma inside brackets of the parameter type (sample: DECIMAL(10,2))
                    atIndex = current.IndexOf(","c, idxClosed + 1)
                Else 'EK
                    result.Add(ParseDeclaration(current.Substring(found, atIndex - found).Trim, result.Count + 1))
                    found = atIndex + 1
                    atIndex = current.IndexOf(","c, atIndex + 1)
                End If
            End While
            ' Text after the last split comma is the final declaration; a list without commas
            ' yields a single declaration here.
            If found < current.Length Then
                result.Add(ParseDeclaration(current.Substring(found).Trim, result.Count + 1))
            End If
            Return result
        End Function

    End Module
End Namespace
