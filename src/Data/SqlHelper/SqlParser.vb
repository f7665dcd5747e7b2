' Parses SQL command text, and text that starts like an HTTP request, into CommandTextTokenizer
' token lists. From these it names a statement's target object and its kind, pulls parameter
' values out of WHERE clauses and call argument lists, lists SELECT fields with their WHERE and
' ORDER BY text, maps placeholders to column or parameter names, decides whether text is SQL code,
' inserts line breaks into SELECT and UPDATE text, and substitutes parameter values into a
' command. Most entry points tokenize once, switch on the upper-cased first token and hand the
' token list to a private helper, which walks it with an integer index that sub-helpers advance
' through ByRef arguments. Results go back through ByRef strings or into dictionaries and
' collections the caller supplies, which are changed in place, and no state is kept between calls.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Galtario.Data.SqlHelper.Core

Namespace Data.SqlHelper
''' <summary>
''' Every member is Shared, so the class serves only as a set of parsing routines for the rest of
''' the assembly.
''' </summary>
Friend NotInheritable Class SqlParser
    ' This class cannot create instances
    Private Sub New()
    End Sub

    ' PARSE COMMAND TYPE AND OBJECT

    Friend Shared Function GetQueryObjectFromCommandText(commandText As String) As String
        ' Returns only the object name; the kind that the full overload reports is discarded.
        Dim objectType As String = Nothing

        Return GetQueryObjectFromCommandText(commandText, objectType)
    End Function

    Friend Shared Function GetQueryObjectFromCommandText(commandText As String, ByRef objectType As String) As String
        ' Discards the token list; tokens is ByRef in the full overload so that callers who need
        ' the tokens can reuse them without tokenizing again.
        Dim tokens As IList(Of CommandTextToken) = Nothing

        Return GetQueryObjectFromCommandText(commandText, objectType, tokens)
    End Function

    ''' <summary>
    ''' Returns the statement's target object, passed through NameParser.GetQueryObject in most
    ''' branches, and sets objectType to VIEW, FUNCTION, PROCEDURE, INSERT, UPDATE, DELETE, CODE or
    ''' HTTP. For null or empty text, objectType and tokens both keep the caller's values. Example:
    ''' "EXEC dbo.Load 1" reports PROCEDURE with the name read from token 1.
    ''' </summary>
    Friend Shared Function GetQueryObjectFromCommandText(commandText As String, ByRef objectType As String, ByRef tokens As IList(Of CommandTextToken)) As String
        If String.IsNullOrEmpty(commandText) Then
            Return Nothing
        End If

        ' Check if is an HTTP request
        If HttpParser.StartsAsUrl(commandText) Then
            ' tokens is not assigned on this path, so it keeps whatever the caller passed in.
            objectType = "HTTP"

            Return Nothing
        End If

        ' Tokenize the command text
        Dim tokenizer As New CommandTextTokenizer()
        ' tokens is published through the ByRef argument before any further check, so a caller
        ' gets the list even when no object is found.
        tokens = tokenizer.GetTokens(commandText)
        If tokens.Count = 0 Then
            Return Nothing
        End If

        Dim queryObject As String = Nothing

        ' If it is an object, search for the restrictions
        If tokens.Count = 1 Then
            ' A lone token is the whole statement and is read as a table or view name, such as
            ' orders. If it ends with the tokenizer's delimiter character it is returned as
            ' written; otherwise it goes through NameParser.GetQueryObject.
            objectType = "VIEW"
            queryObject = tokens(0).Value
            If queryObject(queryObject.Length - 1) <> tokenizer.DelimitedChar Then
                queryObject = NameParser.GetQueryObject(tokens(0).Value, tokenizer.DelimitedChar)
            End If
            Return queryObject
        End If

        ' Analyse the first token
        Select Case tokens(0).Value.ToUpperInvariant()
            ' Branches that Return directly skip the NameParser.GetQueryObject call at the end;
            ' the SELECT helper normalizes its own result.
            Case "SELECT"
                objectType = "VIEW"
                ' objectType is preset to VIEW; the helper changes it to FUNCTION for table
                ' functions and single-row function calls.
                queryObject = GetSelectObjectFromCommandText(tokens, tokenizer.DelimitedChar, objectType)

                Return queryObject

            ' EXEC, BEGIN and CALL all take the name at token 1, as in "CALL pkg.run(1)".
            Case "EXEC", "EXECUTE"
                queryObject = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"

            Case "BEGIN"
                queryObject = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"

            Case "CALL"
                queryObject = CommandTextTokenizer.GetObject(tokens, 1)
                objectType = "PROCEDURE"

            Case "{"    ' ODBC call
                ' Only "{ CALL name ... }" with more than three tokens yields a name; any other
                ' ODBC escape leaves queryObject as Nothing but still reports PROCEDURE.
                If tokens.Count > 3 AndAlso tokens(1).Value.ToUpperInvariant() = "CALL" Then
                    queryObject = CommandTextTokenizer.GetObject(tokens, 2)
                End If
                objectType = "PROCEDURE"

            Case "DECLARE"
                ' A DECLARE block has no single target, so only the kind is reported.
                objectType = "CODE"

                Return Nothing

            Case "INSERT"
                queryObject = CommandTextTokenizer.GetObject(tokens, 1)
                ' For "INSERT INTO orders ..." token 1 is INTO, so the name is read at token 2
                ' instead.
                If String.Equals(queryObject, "INTO", StringComparison.OrdinalIgnoreCase) Then
                    queryObject = CommandTextTokenizer.GetObject(tokens, 2)
                End If
                objectType = "INSERT"

            Case "UPDATE"
                Dim index As Integer = 1

                ' For "UPDATE TOP (10) orders SET ..." SkipTop moves index from 1 to 5, the
                ' position of orders.
                SkipTop(tokens, index)

                queryObject = CommandTextTokenizer.GetObject(tokens, index)

                objectType = "UPDATE"

            Case "DELETE"
                If StartsAsUrl(tokens, 1) Then
                    objectType = "HTTP"

                    Return Nothing
                End If

                Dim index As Integer = 1
                ' TOP is skipped before FROM is checked, so in "DELETE TOP (5) FROM orders" the
                ' name is read at index + 1.
                SkipTop(tokens, index)

                queryObject = CommandTextTokenizer.GetObject(tokens, index)
                If String.Equals(queryObject, "FROM", StringComparison.OrdinalIgnoreCase) Then
                    queryObject = CommandTextTokenizer.GetObject(tokens, index + 1)
                End If

                objectType = "DELETE"

            Case "MERGE"
                ' Outside the URL case a MERGE is reported as CODE with no object, like DECLARE.
                If StartsAsUrl(tokens, 1) Then
                    objectType = "HTTP"

                    Return Nothing
                End If

                objectType = "CODE"

                Return Nothing

            Case "GET", "POST", "PUT", "PATCH"
                ' These verbs are handled as HTTP requests whatever follows them.
                objectType = "HTTP"

                Return Nothing

            Case Else
                ' An unrecognized first word is read as an object name; when it accounts for the
                ' whole trimmed text the statement is a plain VIEW name.
                queryObject = CommandTextTokenizer.GetObject(tokens, 0)

                If Not String.Equals(commandText.Trim(), queryObject) Then
                    ' Valid table names with a space are supported between brackets or DBMS delimiters
                    If StartsAsUrl(tokens, 0) Then
                        ' The text is more than a name, so only two longer forms are accepted: a
                        ' URL, or a name followed by a comma-separated restriction list.
                        objectType = "HTTP"

                        Return Nothing
                    End If

                    ' It should be a table with restrictions
                    If IsObjectWithRestrictions(tokens, 0) Then
                        ' The returned text is the tokens glued together without whitespace, and
                        ' it does not go through NameParser.GetQueryObject.
                        objectType = "VIEW"

                        Return GetRestOfTokens(tokens, 0)
                    End If

                    ' Any other multi-token text yields Nothing and leaves objectType as the
                    ' caller passed it.
                    Return Nothing
                End If

                objectType = "VIEW"
        End Select

        ' Normalizes the name read by the PROCEDURE, INSERT, UPDATE, DELETE and plain-VIEW
        ' branches, using the tokenizer's delimiter character.
        queryObject = NameParser.GetQueryObject(queryObject, tokenizer.DelimitedChar)

        Return queryObject
    End Function

    ''' <summary>
    ''' Scans a SELECT up to and past its first top-level FROM with a small state machine and
    ''' returns the single source object. It returns Nothing whenever the statement involves JOIN,
    ''' GROUP, UNION, a bracket right after FROM, a second FROM, or a comma inside WHERE. objectType
    ''' becomes FUNCTION for a table function after FROM and for a lone function call with no real
    ''' table. Example: for "SELECT * FROM orders" the scan reaches FROM at token 2, finds orders as
    ''' the last token and returns it normalized.
    ''' </summary>
    Friend Shared Function GetSelectObjectFromCommandText(tokens As IList(Of CommandTextToken), delimitedChar As Char, ByRef objectType As String) As String
        ' state moves from sInitial (select list) to sFrom after the source name, to sWhere after
        ' WHERE and to sOrderBy after ORDER.
        Dim state As Integer = 0
        Const sInitial As Integer = 0
        Const sFrom As Integer = 1
        Const sWhere As Integer = 2
        Const sOrderBy As Integer = 3

        ' Counts the items in the select list: one, plus each top-level comma seen before FROM.
        Dim tokenCount As Integer = 1
        ' Set when a bracket appears in the select list, the sign of a function call such as
        ' "SELECT now()".
        Dim isSingleRowSelect As Boolean = False

        Dim queryObject As String = Nothing

        ' Loop for all terms up to the first FROM
        For i As Integer = 0 To tokens.Count - 1
            Dim token As String = tokens(i).Value

            ' Punctuation is compared exactly; words go through the upper-cased Select below.
            Select Case token
                ' A bracket group is jumped as a whole in any state through
                ' GetClosingBracketIndex, so commas, FROM or JOIN inside a call or subquery are
                ' never seen; the For increment then moves past the closing bracket.
                Case "("
                    ' Check if is a function callable directly from a SELECT without being a table or view
                    If state = sInitial Then
                        isSingleRowSelect = True
                    End If

                    ' Jump a balanced bracket
                    i = CommandTextTokenizer.GetClosingBracketIndex(tokens, i)

                Case ","
                    ' Commas after the source name but before WHERE are ignored; a comma in WHERE
                    ' ends the scan.
                    If state = sInitial Then
                        tokenCount += 1
                    ElseIf state = sWhere Then
                        ' Multiple select actions, ignore it
                        Return Nothing
                    End If

                Case Else
                    Select Case token.ToUpperInvariant()
                        Case "FROM"
                            Dim index As Integer = i + 1
                            If index = tokens.Count Then
                                ' Empty FROM! Sqlite allows its omission.
                                Return Nothing
                            End If
                            If tokens(index).Value = "(" Then
                                ' Dynamic Oracle join using (+),[+], or DB2 broken table care
                                Return Nothing
                            End If

                            ' A single token after FROM is the whole source. It is returned
                            ' untouched when it ends with the delimiter character; otherwise the
                            ' loop ends with state still sInitial, which lets the final check
                            ' treat "SELECT f(1) FROM DUAL" as a function call.
                            If index = tokens.Count - 1 Then
                                ' Last table, view or function
                                ' PostgreSQL: SELECT * FROM table
                                ' PostgreSQL: SELECT * FROM (function_name(...))
                                queryObject = tokens(index).Value

                                If queryObject(queryObject.Length - 1) = delimitedChar Then
                                    Return queryObject
                                End If

                                Exit For
                            End If

                            ' The URL is rebuilt from its tokens up to the first one flagged
                            ' WhiteSpaced and is returned without normalization.
                            If StartsAsUrl(tokens, index) Then
                                Return GetNonQuotedUrl(tokens, index)
                            End If

                            ' Text of the form "FROM name, a, b" is returned joined as it stands,
                            ' not as a table name.
                            If IsObjectWithRestrictions(tokens, index) Then
                                Return GetRestOfTokens(tokens, index)
                            End If

                            ' A FROM reached after WHERE or ORDER, outside brackets, means a
                            ' further query part, so no single object is reported.
                            If state <> sInitial Then
                                ' JOIN table1 x, JOIN table2 x ON ...
                                Return Nothing
                            End If

                            state = sFrom

                            ' GetObject reads the name that starts after FROM and is handed i as
                            ' its last argument; the lines below read tokens(i) as the token just
                            ' after that name.
                            queryObject = CommandTextTokenizer.GetObject(tokens, i + 1, i)

                            ' A bracket after the name means a table function such as "FROM
                            ' get_rows(1)". For "FROM TABLE(fn(1))" the first name read is TABLE,
                            ' so the name is read again from just inside that bracket, and the
                            ' jump from i then skips the whole TABLE(...) group.
                            If i < tokens.Count AndAlso tokens(i).Value = "(" Then
                                objectType = "FUNCTION"
                                If String.Equals(tokens(index).Value, "TABLE", StringComparison.OrdinalIgnoreCase) Then
                                    index = i + 1
                                    queryObject = CommandTextTokenizer.GetObject(tokens, index, index)
                                End If

                                ' Jump a balanced bracket
                                i = CommandTextTokenizer.GetClosingBracketIndex(tokens, i)
                            Else
                                ' Steps back one token so that the For increment lands on
                                ' tokens(i) again, letting a WHERE or ORDER right after the name
                                ' change the state.
                                i -= 1
                            End If

                        ' A JOIN, GROUP BY or UNION outside brackets means more than one source or
                        ' a grouped result, so no object is reported.
                        Case "JOIN"
                            Return Nothing

                        Case "WHERE"
                            state = sWhere

                        Case "GROUP"
                            Return Nothing

                        Case "ORDER"
                            state = sOrderBy

                        Case "UNION"
                            Return Nothing
                    End Select
            End Select
        Next

        ' A bracket in a one-item select list, with no FROM or with FROM over DUAL or
        ' SYSIBM.SYSDUMMY1, marks a direct function call, and the object becomes the name at token
        ' 1. Example: "SELECT next_id(5)" ends with state sInitial, tokenCount 1 and the flag set,
        ' so next_id is reported as a FUNCTION. "SELECT a, f(1)" does not qualify because
        ' tokenCount is 2.
        If ((state = sInitial OrElse (state = sFrom AndAlso (String.Equals(queryObject, "DUAL", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(queryObject, "SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase)))) AndAlso tokenCount = 1) AndAlso isSingleRowSelect Then
            queryObject = CommandTextTokenizer.GetObject(tokens, 1)
            objectType = "FUNCTION"
        End If

        queryObject = NameParser.GetQueryObject(queryObject, delimitedChar)

        Return queryObject
    End Function

    ''' <summary>
    ''' True when the three tokens from index are "http:" or "https:" followed by "/" and "/", none
    ''' of them flagged WhiteSpaced. At least three tokens must remain from index, otherwise the
    ''' result is False.
    ''' </summary>
    Private Shared Function StartsAsUrl(tokens As IList(Of CommandTextToken), index As Integer) As Boolean
        If index + 3 > tokens.Count Then
            Return False
        End If

        Dim token As CommandTextToken = tokens(index)

        If (token.Value = "https:" OrElse token.Value = "http:") AndAlso tokens(index + 1).Value = "/" AndAlso tokens(index + 2).Value = "/" AndAlso Not token.WhiteSpaced AndAlso Not tokens(index + 1).WhiteSpaced AndAlso Not tokens(index + 2).WhiteSpaced Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts "name, item, item ..." text: the token after index must be a comma, and from index +
    ''' 2 on every non-comma token must be separated from the previous one by a comma. Example:
    ''' tokens orders , a , b give True, while orders , a b give False because a and b are adjacent.
    ''' A token that follows one ending in "$'" is let through. index + 1 must lie within the list,
    ''' which both callers ensure.
    ''' </summary>
    Private Shared Function IsObjectWithRestrictions(tokens As IList(Of CommandTextToken), index As Integer) As Boolean
        If tokens(index + 1).Value = "," Then
            Dim hasRestrictions As Boolean = True
            Dim fieldCount As Integer = 1
            Dim valueCount As Integer = 1
            ' isValue is True once a non-comma token has been seen since the last comma.
            Dim isValue As Boolean = False

            For i As Integer = index + 2 To tokens.Count - 1
                If tokens(i).Value = "," Then
                    isValue = False
                ElseIf isValue AndAlso tokens(i).Value <> "," Then
                    If tokens(i - 1).Value.EndsWith("$'", StringComparison.Ordinal) Then
                        ' RedShift unloading jumped a string constant.
                    Else
                        hasRestrictions = False

                        Exit For
                    End If
                Else
                    isValue = True
                End If
            Next

            If hasRestrictions Then
                If valueCount = 2 AndAlso fieldCount = 1 Then
                    Return False
                End If

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Concatenates the token values from index to the end with nothing between them, so whitespace
    ''' from the original text is lost: tokens a , b become "a,b".
    ''' </summary>
    Private Shared Function GetRestOfTokens(tokens As IList(Of CommandTextToken), index As Integer) As String
        Dim sb As New StringBuilder()

        For i As Integer = index To tokens.Count - 1
            sb.Append(tokens(i).Value)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Joins tokens from index up to and including the first one flagged WhiteSpaced, so the URL
    ''' ends at the first token the tokenizer marks that way.
    ''' </summary>
    Private Shared Function GetNonQuotedUrl(tokens As IList(Of CommandTextToken), index As Integer) As String
        Dim sb As New StringBuilder()

        For i As Integer = index To tokens.Count - 1
            sb.Append(tokens(i).Value)
            If tokens(i).WhiteSpaced Then
                Exit For
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Moves index past a SQL Server TOP clause only when a token follows the clause; otherwise
    ''' index is unchanged. "TOP 5 t" needs index + 2 to exist and moves 2; "TOP ( 5 ) t" needs
    ''' index + 4 to exist and a ")" at index + 3, and moves 4.
    ''' </summary>
    Private Shared Sub SkipTop(tokens As IList(Of CommandTextToken), ByRef index As Integer)
        If index + 2 < tokens.Count AndAlso tokens(index).Value.ToUpperInvariant() = "TOP" Then
            If tokens(index + 1).Value <> "(" Then
                ' Sqlserver: TOP n ...
                index += 2
            ElseIf index + 4 < tokens.Count AndAlso tokens(index + 3).Value = ")" Then
                ' Sqlserver: TOP (x) ...
                index += 4
            End If
        End If
    End Sub

    ' This method handles common SQL and URL SQL syntaxes
    Friend Shared Sub ExtractActualParameterValues(commandText As String, values As IDictionary(Of String, String))
        ' Validate parameters
        If values Is Nothing Then
            Throw New ArgumentNullException(NameOf(values))
        End If
        If String.IsNullOrEmpty(commandText) Then
            Return
        End If

        ' Fills values with pairs read from a SELECT's WHERE clause or from a call's argument
        ' list; other statements add nothing. Existing entries are kept or overwritten rather than
        ' cleared first, except when a BETWEEN condition is malformed.
        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
        If tokens.Count = 0 Then
            Return
        End If

        ' EXEC, BEGIN, CALL and "{" share the argument parser, which tells these forms apart
        ' itself.
        Select Case tokens(0).Value.ToUpperInvariant()
            Case "SELECT"
                ParseWhereValues(tokens, values)

            Case "EXEC", "EXECUTE"
                ParseParameterValues(tokens, values)

            Case "BEGIN"
                ParseParameterValues(tokens, values)

            Case "CALL"
                ParseParameterValues(tokens, values)

            Case "{"    ' ODBC call
                ParseParameterValues(tokens, values)

            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Reads "field op value" conditions joined by AND or OR after the first WHERE into values,
    ''' keyed by field name. An "=" stores the bare value; other comparisons store operator and
    ''' value joined, so "WHERE id = 7 AND qty &gt;= 2" gives id → "7" and qty → "&gt;=2". It stops
    ''' quietly at the first construct it does not recognize and keeps what it has read so far.
    ''' Without a WHERE, a SELECT that contains a bracket is parsed as a function call instead.
    ''' </summary>
    Private Shared Sub ParseWhereValues(tokens As IList(Of CommandTextToken), values As IDictionary(Of String, String))
        Dim whereIndex As Integer = 0
        ' Position of the first "(" in the text; it is never 0 because token 0 is SELECT.
        Dim bracketIndex As Integer = 0

        For i As Integer = 0 To tokens.Count - 1
            If tokens(i).Value = "(" Then
                If bracketIndex = 0 Then
                    bracketIndex = i
                End If

                Continue For
            End If

            ' The length test filters tokens cheaply before upper-casing them.
            If tokens(i).Value.Length = 5 AndAlso tokens(i).Value.ToUpperInvariant() = "WHERE" Then
                whereIndex = i + 1

                Exit For
            End If
        Next

        If whereIndex = 0 Then
            ' It is not an SQL SELECT
            If bracketIndex > 0 Then
                ' PostgreSQL: SELECT * FROM funcion(params)
                ParseParameterValues(tokens, values)
                ' The argument values are then cleaned of "::type" casts and "name := value"
                ' forms.
                ParsePostgreSqlValues(values)
            End If

            Return
        End If

        Do While whereIndex > 0
            ' A field, an operator and a value must all remain.
            If whereIndex + 2 >= tokens.Count Then
                ' WHERE id =
                '  or WHERE
                ' not a valid WHERE clause
                Return
            End If

            ' GetColumn reads the field name, which may be qualified, and leaves whereIndex on the
            ' operator that follows, which the next line reads.
            Dim fieldName As String = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, whereIndex, whereIndex))
            Dim operatorValue As String = tokens(whereIndex).Value

            Select Case operatorValue
                Case "=", ">", "<", ">=", "<=", "<>", "!="
                    If operatorValue = "=" Then
                        whereIndex += 1

                        ' GetWhereValue may consume several tokens for an Access date and leaves
                        ' whereIndex on the last of them, hence the extra step after it. A field
                        ' repeated in the clause keeps its last value.
                        values(fieldName) = GetWhereValue(tokens, whereIndex)

                        whereIndex += 1
                    Else
                        ' Operator and value are joined without a space.
                        values(fieldName) = tokens(whereIndex).Value & tokens(whereIndex + 1).Value

                        whereIndex += 2
                    End If

                Case Else
                    Select Case tokens(whereIndex).Value.ToUpperInvariant()
                        Case "IS"
                            If whereIndex + 1 < tokens.Count AndAlso tokens(whereIndex + 1).Value.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                                ' IS NULL and IS NOT NULL are stored as literal text.
                                values(fieldName) = "IS NULL"
                                whereIndex += 2
                            ElseIf whereIndex + 2 < tokens.Count AndAlso tokens(whereIndex + 1).Value.Equals("NOT", StringComparison.OrdinalIgnoreCase) AndAlso tokens(whereIndex + 2).Value.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                                values(fieldName) = "IS NOT NULL"
                                whereIndex += 3
                            Else
                                ' Invalid syntax jumped
                                Return
                            End If

                        Case "IN"
                            If tokens(whereIndex + 1).Value <> "(" Then
                                ' Invalid syntax jumped
                                Return
                            End If

                            ' Collects the list through the first ")" with no separators, giving
                            ' for example "IN (1,2,3)".
                            Dim sb As New StringBuilder("IN (")

                            For j As Integer = whereIndex + 2 To tokens.Count - 1
                                sb.Append(tokens(j).Value)

                                If tokens(j).Value = ")" Then
                                    whereIndex = j + 1

                                    Exit For
                                End If
                            Next

                            values(fieldName) = sb.ToString()

                        Case "BETWEEN"
                            ' Needs the operator plus three more tokens, which are kept with
                            ' single spaces, such as "BETWEEN 1 AND 5"; the AND inside is consumed
                            ' here, so the connective check below sees the next AND or OR. When
                            ' the tokens are missing, every entry in values is removed, including
                            ' entries that were there before the call.
                            If whereIndex + 3 < tokens.Count Then
                                values(fieldName) = tokens(whereIndex).Value & " " & tokens(whereIndex + 1).Value & " " & tokens(whereIndex + 2).Value & " " & tokens(whereIndex + 3).Value
                                whereIndex += 4
                            Else
                                ' Invalid syntax jumped
                                values.Clear()
                                Return
                            End If

                        Case Else
                            ' Invalid syntax jumped
                            Return
                    End Select
            End Select

            ' whereIndex past the end means the clause ended right after a condition.
            If whereIndex >= tokens.Count Then
                ' The command text end
                Return
            End If

            ' AND or OR operator
            Select Case tokens(whereIndex).Value.ToUpperInvariant()
                ' Only AND or OR continue the loop, and both are treated alike, so "a = 1 OR a =
                ' 2" ends with a → "2".
                Case "AND", "OR"
                    whereIndex += 1

                Case Else
                    ' Invalid syntax jumped
                    Return
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Returns the token at index, joining an Access date literal that the tokenizer split. Tokens
    ''' #2024, -, 01, -, 15# become "#2024-01-15#" and index moves by 4. When the closing "#" sits
    ''' one token later, as in #2024 - 01 - 15 10:30#, that token is added after a space and index
    ''' moves by 5. Any other value is returned alone with index unchanged.
    ''' </summary>
    Private Shared Function GetWhereValue(tokens As IList(Of CommandTextToken), ByRef index As Integer) As String
        Dim value As String = tokens(index).Value

        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        If value(0) = "#"c AndAlso index + 4 < tokens.Count AndAlso tokens(index + 1).Value = "-" AndAlso tokens(index + 3).Value = "-" Then
            ' Access date values
            If tokens(index + 4).Value.EndsWith("#", StringComparison.Ordinal) Then
                value = tokens(index).Value & tokens(index + 1).Value & tokens(index + 2).Value & tokens(index + 3).Value & tokens(index + 4).Value
                index += 4
            ElseIf index + 5 < tokens.Count AndAlso tokens(index + 5).Value.EndsWith("#", StringComparison.Ordinal) Then
                value = tokens(index).Value & tokens(index + 1).Value & tokens(index + 2).Value & tokens(index + 3).Value & tokens(index + 4).Value & " " & tokens(index + 5).Value
                index += 5
            End If
        End If

        Return value
    End Function

    ''' <summary>
    ''' Reads a call's argument list into values: "name = value" and "name =&gt; value" go under the
    ''' parameter name, and anything else goes under its 1-based position as text. Named arguments
    ''' also advance the position count, so "CALL p(1, x =&gt; 2, 3)" gives "1" → "1", "x" → "2" and
    ''' "3" → "3". CAST(value AS type) stores only the value. Reading stops at the first token after
    ''' an argument that is not a comma.
    ''' </summary>
    Private Shared Sub ParseParameterValues(tokens As IList(Of CommandTextToken), values As IDictionary(Of String, String))
        ' Starts at 0 for the bracket search below.
        Dim index As Integer

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "EXEC", "EXECUTE"
                ' For EXEC the arguments start after the procedure name, at the index that
                ' GetNextTermIndex returns.
                index = CommandTextTokenizer.GetNextTermIndex(tokens, 1)

            Case "BEGIN", "CALL", "{", "SELECT"
                ' Searching the function or procedure name
                Do While index < tokens.Count AndAlso tokens(index).Value <> "("
                    index += 1
                Loop

                ' Searching the starting of the parameters
                If index + 1 >= tokens.Count OrElse tokens(index).Value <> "(" Then
                    Return
                End If

                ' "SELECT * FROM TABLE(fn(...))" has TABLE before the first bracket, so the search
                ' moves on to the bracket of the inner call.
                If String.Equals(tokens(index - 1).Value, "TABLE", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(tokens(0).Value, "SELECT", StringComparison.OrdinalIgnoreCase) Then
                    index += 1

                    Do While index < tokens.Count AndAlso tokens(index).Value <> "("
                        index += 1
                    Loop

                    If index + 1 >= tokens.Count OrElse tokens(index).Value <> "(" Then
                        Return
                    End If
                End If

                ' Jumping the start
                If tokens(index + 1).Value = ")" Then
                    ' Does not have parameters
                    Return
                Else
                    ' Moves from "(" to the first argument; "()" means there are no arguments.
                    index += 1
                End If

            Case Else
                Return
        End Select

        ' For an EXEC with no arguments the start position can lie past the end.
        If index >= tokens.Count Then
            ' Does not have parameters
            Return
        End If

        Dim parameterNumber As Integer

        Do While index > 0
            parameterNumber += 1
            ' A named argument needs its value token at index + 2.
            If index + 2 < tokens.Count AndAlso (tokens(index + 1).Value = "=" OrElse tokens(index + 1).Value = "=>") Then
                ' Name=Value or =>, obviating a comma that can follow in a positional function.
                values(GetParameterName(tokens(index).Value)) = tokens(index + 2).Value

                index += 3
            ElseIf index + 5 < tokens.Count AndAlso tokens(index + 1).Value = "(" AndAlso tokens(index + 5).Value = ")" AndAlso String.Equals(tokens(index).Value, "CAST", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(tokens(index + 3).Value, "AS", StringComparison.OrdinalIgnoreCase) Then
                ' CAST(Value AS xx)
                values(parameterNumber.ToString("G", CultureInfo.InvariantCulture)) = tokens(index + 2).Value

                ' CAST, "(", value, AS, type and ")" take six tokens.
                index += 6
            Else
                values(parameterNumber.ToString("G", CultureInfo.InvariantCulture)) = tokens(index).Value

                index += 1
            End If

            ' A comma that is the last token also ends the list.
            If index + 1 >= tokens.Count OrElse tokens(index).Value <> "," Then
                Return
            End If

            index += 1
        Loop
    End Sub

    ''' <summary>
    ''' Unquotes a double-quoted name and turns each doubled quote inside it into one, so "a""b"
    ''' with its outer quotes becomes a"b. A single leading "@" is stripped, and other names are
    ''' returned as they are.
    ''' </summary>
    Private Shared Function GetParameterName(name As String) As String
        If name.StartsWith("""", StringComparison.Ordinal) AndAlso name.EndsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2).Replace("""""", """")
        ElseIf name.StartsWith("@", StringComparison.Ordinal) Then
            Return name.Substring(1)
        Else
            Return name
        End If
    End Function

    ''' <summary>
    ''' Post-processes values read from a PostgreSQL function call. A "::" cast suffix is cut off,
    ''' and a value that holds ":=" is moved to the key written before ":=", with the text after it
    ''' as the value. Example: "p_id:=42::int" under key "1" becomes p_id → "42", while "42::int"
    ''' becomes "42" under its own key. The loop runs over a ToArray snapshot because entries are
    ''' removed and added inside it.
    ''' </summary>
    Private Shared Sub ParsePostgreSqlValues(values As IDictionary(Of String, String))
        For Each kvp As KeyValuePair(Of String, String) In values.ToArray()
            If kvp.Value Is Nothing Then
                Continue For
            End If

            Dim sqlDeclaration As Integer = kvp.Value.IndexOf(":=", StringComparison.Ordinal)
            Dim index As Integer = kvp.Value.IndexOf("::", StringComparison.Ordinal)
            If sqlDeclaration < 0 AndAlso index < 0 Then
                Continue For
            End If

            ' A ":=" that comes after the cast is left untouched.
            If index > 0 AndAlso sqlDeclaration > index + 1 Then
                Continue For
            End If

            ' A cast at position 0, or no cast at all, keeps the whole value.
            Dim value As String = If(index <= 0, kvp.Value, kvp.Value.Substring(0, index))

            If sqlDeclaration > 0 Then
                ' A ":=" at position 0 does not count as naming a key, so such a value only loses
                ' its cast.
                values.Remove(kvp.Key)

                values(kvp.Value.Substring(0, sqlDeclaration)) = value.Substring(sqlDeclaration + 2).TrimStart()
            Else
                values(kvp.Key) = value
            End If
        Next
    End Sub

    ' FORMAT COMMAND TEXT
    Friend Shared Function FormatCommandText(commandText As String) As String
        ' Inserts line breaks only into text that starts with upper-case SELECT or UPDATE, or
        ' starts with ALTER and contains UPDATE later. The tests are ordinal, so text with
        ' lower-case keywords is returned unchanged.
        If String.IsNullOrEmpty(commandText) Then
            Return commandText
        End If

        If commandText.StartsWith("SELECT", StringComparison.Ordinal) Then
            Return FormatSelectCommandText(commandText)
        ElseIf commandText.StartsWith("UPDATE", StringComparison.Ordinal) OrElse (commandText.StartsWith("ALTER", StringComparison.Ordinal) AndAlso commandText.IndexOf("UPDATE", StringComparison.Ordinal) > 0) Then
            Return FormatUpdateCommandText(commandText)
        End If

        Return commandText
    End Function

    Private Shared Function FormatSelectCommandText(commandText As String) As String
        ' Text that starts with "SELECT *", or already holds a line break after its first
        ' character, is returned as it is.
        If String.IsNullOrEmpty(commandText) OrElse commandText.StartsWith("SELECT *") OrElse commandText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}) > 0 Then
            Return commandText
        End If

        ' Each keyword with a space on each side moves to its own line, with the following text
        ' indented four spaces, and commas are broken before quoted names, "t." aliases and the
        ' listed functions. Example: "SELECT a, [b] FROM t WHERE x=1 AND y=2" becomes a leading
        ' line break and then SELECT, a, [b], FROM, t, WHERE, x=1 and AND y=2 on separate lines. A
        ' plain "a, b" is not split.
        commandText = commandText.
            Replace("SELECT ", vbCrLf + "SELECT" + vbCrLf + "    ").
            Replace(" FROM ", vbCrLf + "FROM" + vbCrLf + "    ").
            Replace(" WHERE ", vbCrLf + "WHERE" + vbCrLf + "    ").
            Replace(" ORDER BY ", vbCrLf + "ORDER BY" + vbCrLf + "    ").
            Replace(" AND ", vbCrLf + "    AND ").
            Replace(", t.", "," + vbCrLf + "    t.").
            Replace(", [", "," + vbCrLf + "    [").
            Replace(", """, "," + vbCrLf + "    """).
            Replace(", `", "," + vbCrLf + "    `").
            Replace(", CAST(", "," + vbCrLf + "    CAST(").
            Replace(", CONVERT(", "," + vbCrLf + "    CONVERT(").
            Replace(", VARCHAR(", "," + vbCrLf + "    VARCHAR(").
            Replace(", RAWTOHEX(", "," + vbCrLf + "    RAWTOHEX(").
            Replace(", VARCHAR_FORMAT(", "," + vbCrLf + "    VARCHAR_FORMAT(").
            Replace(", VARCHAR_FORMAT_BIT(", "," + vbCrLf + "    VARCHAR_FORMAT_BIT(").
            Replace(", 1.0*MIDNIGHT", "," + vbCrLf + "    1.0*MIDNIGHT").
            Replace(", BIN_TO_UUID(", "," + vbCrLf + "    BIN_TO_UUID(").
            Replace(", ST_AsText(", "," + vbCrLf + "    ST_AsText(").
            Replace(", TO_", "," + vbCrLf + "    TO_")

        Return commandText
    End Function

    Private Shared Function FormatUpdateCommandText(commandText As String) As String
        ' Text that contains INSERT or DELETE after its first character is left alone.
        If String.IsNullOrEmpty(commandText) OrElse commandText.IndexOf("INSERT ", 1, StringComparison.Ordinal) > 0 OrElse commandText.IndexOf("DELETE ", 1, StringComparison.Ordinal) > 0 Then
            Return commandText
        End If

        ' Creamos la declaración alter que preceda a update
        Dim Suffix As String = Nothing
        ' Starting the search at 1 lets an UPDATE at position 0 pass, while any later UPDATE stops
        ' formatting.
        Dim Index As Integer = 1

        If commandText.StartsWith("ALTER", StringComparison.Ordinal) Then
            ' For ALTER ... UPDATE text the ALTER part is cut off into Suffix, with each " NLS"
            ' setting on its own indented line, and the search then starts at 0.
            Index = commandText.IndexOf("UPDATE ", StringComparison.Ordinal)
            If Index < 0 Then
                Return commandText
            End If

            ' Alter session set NLS_DATE_FORMAT=
            Suffix = commandText.Substring(0, Index).Replace(" NLS", vbCrLf + "    NLS")
            commandText = commandText.Substring(Index)
            Index = 0
        End If

        ' Buscamos un subquery ya formateado
        Index = commandText.IndexOf("UPDATE ", Index, StringComparison.Ordinal)

        ' A second UPDATE after the start stops formatting.
        If Index > 0 Then
            Return commandText
        End If

        ' Suffix is concatenated only after the Replace chain has run on commandText, so only the
        ' UPDATE part gets these breaks. Example: "UPDATE t SET a=1, [b]=2 WHERE id=3" becomes
        ' UPDATE t, SET, a=1, [b]=2, WHERE and id=3 on separate lines, with the items indented
        ' under SET and WHERE.
        commandText = Suffix & commandText.
            Replace(" SET ", vbCrLf + "SET" + vbCrLf + "    ").
            Replace(" WHERE ", vbCrLf + "WHERE" + vbCrLf + "    ").
            Replace(" AND ", vbCrLf + "    AND ").
            Replace(", t.", "," + vbCrLf + "    t.").
            Replace(", [", "," + vbCrLf + "    [").
            Replace(", """, "," + vbCrLf + "    """).
            Replace(", `", "," + vbCrLf + "    `").
            Replace(", CAST(", "," + vbCrLf + "    CAST(").
            Replace(", CONVERT(", "," + vbCrLf + "    CONVERT(").
            Replace(", VARCHAR(", "," + vbCrLf + "    VARCHAR(").
            Replace(", RAWTOHEX(", "," + vbCrLf + "    RAWTOHEX(").
            Replace(", ST_AsText(", "," + vbCrLf + "    ST_AsText(").
            Replace(", TO_", "," + vbCrLf + "    TO_")

        Return commandText
    End Function

    Friend Shared Sub ParseSelectFields(commandText As String, fields As ICollection(Of String))
        ' Tokenizes and lists the SELECT fields without aliases; the FROM position is discarded.
        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
        Dim fromIndex As Integer = 0

        ParseSelectFields(tokens, fields, False, fromIndex)
    End Sub

    Friend Shared Function IsSelect(tokens As IList(Of CommandTextToken)) As Boolean
        ' Four tokens is the shortest list that can form, for example, "SELECT a FROM t".
        If tokens.Count < 4 Then
            Return False
        End If

        If tokens(0).Value.ToUpperInvariant() <> "SELECT" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds the name of each select-list item to fields in order, and sets fromIndex to the FROM
    ''' token when FROM directly follows a field without an alias or follows comments. With
    ''' keepSourceFields an aliased item is stored as source and alias joined by ChrW(0), so "a AS
    ''' x" gives "a" &amp; ChrW(0) &amp; "x". "*" adds nothing. An "=" item, unbalanced brackets, or
    ''' a read that leaves index outside the list clears fields entirely, including anything the
    ''' caller put there.
    ''' </summary>
    Friend Shared Sub ParseSelectFields(tokens As IList(Of CommandTextToken), fields As ICollection(Of String), keepSourceFields As Boolean, ByRef fromIndex As Integer)
        ' Validate parameters
        If tokens Is Nothing Then
            Throw New ArgumentNullException(NameOf(tokens))
        End If
        If fields Is Nothing Then
            Throw New ArgumentNullException(NameOf(fields))
        End If

        If tokens.Count < 4 Then
            Return
        End If

        If tokens(0).Value.ToUpperInvariant() <> "SELECT" Then
            Return
        End If

        ' A DISTINCT right after SELECT is skipped.
        Dim index As Integer = If(tokens(1).Value.ToUpperInvariant() = "DISTINCT", 2, 1)

        Do While index < tokens.Count
            Dim field As String
            Dim fieldAlias As String

            ' A run of "--" comment tokens is skipped; the token after it decides whether to go on
            ' to the next item, stop at FROM, or read a field.
            If tokens(index).Value.StartsWith("--", StringComparison.Ordinal) Then
                Do
                    index += 1
                Loop While index < tokens.Count AndAlso tokens(index).Value.StartsWith("--", StringComparison.Ordinal)

                If index = tokens.Count Then
                    Return
                ElseIf tokens(index).Value = "," Then
                    index += 1

                    Continue Do
                ElseIf String.Equals(tokens(index).Value, "FROM", StringComparison.OrdinalIgnoreCase) Then
                    fromIndex = index

                    Return
                End If
            End If

            ' GetColumn advances index past the field name, so tokens(index) below is whatever
            ' follows the name.
            field = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index, index))

            If index < 0 OrElse index >= tokens.Count Then
                fields.Clear()

                Exit Do
            End If

            Select Case tokens(index).Value
                Case ","
                    fields.Add(field)

                    index += 1

                ' An "=" after a name is not handled, and the whole list is cleared.
                Case "="
                    fields.Clear()

                    Exit Do

                Case "("
                    ' SQLGetFunctionName
                    Select Case field.ToUpperInvariant()
                        Case "CAST", "DATEADD", "CONVERT", "RAWTOHEX", "VARCHAR_FORMAT", "TIME_TO_SEC", "MIDNIGHT_SECONDS", "STASTEXT", "ST_ASTEXT", "BIN_TO_UUID", "VARCHAR_FORMAT_BIT"
                            ' Todo correcto
                        Case Else
                            ' Sintaxis no analizada, pero puede ser correcta
                    End Select

                    ' The function name itself is not stored. Its bracketed arguments are skipped
                    ' by counting depth, and an alias after them is read as the next item, so
                    ' "CAST(x AS int) AS y," adds y.
                    Dim bracketLevel As Integer = 1

                    ' Saltamos el contenido de un campo
                    index += 1
                    Do While bracketLevel > 0 AndAlso index < tokens.Count
                        Select Case tokens(index).Value
                            Case "("
                                bracketLevel += 1

                            Case ")"
                                bracketLevel -= 1
                        End Select

                        index += 1
                    Loop

                    ' Reaching the end with brackets still open means the list cannot be read.
                    If bracketLevel > 0 Then
                        fields.Clear()

                        Exit Do
                    End If

                    ' A trailing "/" and "86400" after the bracket are stepped over before the
                    ' alias.
                    If index + 1 < tokens.Count AndAlso String.Equals(tokens(index).Value, "/", StringComparison.Ordinal) AndAlso String.Equals(tokens(index + 1).Value, "86400", StringComparison.Ordinal) Then
                        index += 2
                    End If

                    If index < tokens.Count AndAlso String.Equals(tokens(index).Value, "AS", StringComparison.OrdinalIgnoreCase) Then
                        index += 1
                    End If

                ' "*" is not added to fields.
                Case "*"
                    index += 1

                    Continue Do

                Case Else
                    Select Case tokens(index).Value.ToUpperInvariant()
                        Case "AS"
                            ' The alias is read from index + 1; for the scan to go on, index + 2
                            ' must be a comma or a comment, otherwise it stops without setting
                            ' fromIndex.
                            If keepSourceFields AndAlso index + 1 < tokens.Count Then
                                ' Sustituimos el alias ya que lo consumimos
                                fieldAlias = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index + 1))

                                fields.Add(field + ChrW(0) + fieldAlias)
                            Else
                                fields.Add(field)
                            End If

                            If index + 2 < tokens.Count AndAlso (tokens(index + 2).Value = "," OrElse tokens(index + 2).Value.StartsWith("--")) Then
                                index += 3

                                Continue Do
                            End If

                            Exit Do

                        Case "FROM"
                            ' Se ha llegado al final
                            fields.Add(field)
                            ' fromIndex lets ParseWhereAndOrderBy start reading after the select
                            ' list.
                            fromIndex = index

                            Return

                        Case Else
                            ' Any other word after a name is taken as an alias written without AS.
                            If keepSourceFields Then
                                fieldAlias = NameParser.GetObjectName(CommandTextTokenizer.GetColumn(tokens, index))

                                fields.Add(field + ChrW(0) + fieldAlias)
                            Else
                                fields.Add(field)
                            End If

                            ' The same continuation rule applies: a comma or comment must follow
                            ' the alias.
                            If index + 1 < tokens.Count AndAlso (tokens(index + 1).Value = "," OrElse tokens(index + 1).Value.StartsWith("--")) Then
                                index += 2

                                Continue Do
                            End If

                            Exit Do
                    End Select
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Copies the tokens after WHERE into where and those after ORDER BY into orderBy, each joined
    ''' by single spaces, so "... FROM t WHERE x = 1 ORDER BY a" gives "x = 1" and "a". It needs a
    ''' fromIndex from ParseSelectFields with at least four tokens after it. HAVING, GROUP, or an
    ''' ORDER without BY returns early, before the assignments at the end, so both outputs then keep
    ''' the values passed in; an output is likewise unchanged when its clause is absent.
    ''' </summary>
    Friend Shared Sub ParseWhereAndOrderBy(tokens As IList(Of CommandTextToken), fromIndex As Integer, ByRef where As String, ByRef orderBy As String)
        If fromIndex < 0 OrElse fromIndex + 4 >= tokens.Count Then
            Return
        End If

        Dim inWhere As Boolean = False
        Dim inOrderBy As Boolean = False

        Dim sbWhere As StringBuilder = Nothing
        Dim sbOrderBy As StringBuilder = Nothing

        For i As Integer = fromIndex To tokens.Count - 1
            Select Case tokens(i).Value.ToUpperInvariant()
                ' A later WHERE, for example in a subquery, starts the where text again.
                Case "WHERE"
                    inWhere = True
                    sbWhere = New StringBuilder()

                    Continue For

                Case "ORDER"
                    i += 1
                    If i = tokens.Count OrElse tokens(i).Value.ToUpperInvariant() <> "BY" Then
                        ' ORDER -> ERROR, not jumped.
                        Return
                    End If

                    ' ORDER BY ends the where text.
                    inWhere = False
                    inOrderBy = True
                    sbOrderBy = New StringBuilder()

                    Continue For

                Case "HAVING"
                    Return

                Case "GROUP"
                    Return

                Case Else
                    If inWhere Then
                        sbWhere.Append(tokens(i).Value)
                        sbWhere.Append(" "c)
                    ElseIf inOrderBy Then
                        sbOrderBy.Append(tokens(i).Value)
                        sbOrderBy.Append(" "c)
                    End If
            End Select
        Next

        If sbWhere IsNot Nothing AndAlso sbWhere.Length > 0 Then
            ' Drops the space added after the last token.
            where = sbWhere.Remove(sbWhere.Length - 1, 1).ToString()
        End If

        If sbOrderBy IsNot Nothing AndAlso sbOrderBy.Length > 0 Then
            orderBy = sbOrderBy.Remove(sbOrderBy.Length - 1, 1).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Maps placeholders in a call or DML statement to parameter names, column names or positions
    ''' in mappings, and returns the procedure or table name through procedure. Returns False for
    ''' empty text or other statement types; otherwise it returns what the helper reports.
    ''' </summary>
    Friend Shared Function ExtractSqlCodeParameters(commandText As String, ByRef procedure As String, mappings As IDictionary(Of String, Object)) As Boolean
        ' Validate parameters
        If mappings Is Nothing Then
            Throw New ArgumentNullException(NameOf(mappings))
        End If
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If

        Dim tokenizer As New CommandTextTokenizer()
        Dim tokens As IList(Of CommandTextToken) = tokenizer.GetTokens(commandText)
        If tokens.Count = 0 Then
            Return False
        End If

        ' Buscamos supuestos parámetros que pueden ser ":x", "@x" o ""x"" en el texto de las sentencias insert, update, delete o select
        Select Case tokens(0).Value.ToUpperInvariant()
            Case "EXEC", "EXECUTE", "BEGIN", "CALL", "{"
                Return ExtractSqlCodeExecParameters(tokens, procedure, mappings)

            Case "INSERT", "UPDATE", "DELETE", "MERGE"
                Return ExtractSqlCodeTableParameters(tokens, procedure, mappings)

            Case Else
                Return False
        End Select
    End Function

    Private Shared Function ExtractSqlCodeExecParameters(tokens As IList(Of CommandTextToken), ByRef procedure As String, mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "EXEC", "EXECUTE"
                ' The name is read at token 1, and the arguments start after it.
                procedure = CommandTextTokenizer.GetObject(tokens, 1)
                index = CommandTextTokenizer.GetNextTermIndex(tokens, 1)

            Case "BEGIN", "CALL", "{"
                ' "{ CALL name(" starts at token 2; any other ODBC escape is rejected.
                index = 1
                If tokens(0).Value = "{" Then
                    ' ODBC call
                    If tokens(1).Value.ToUpperInvariant() = "CALL" Then
                        index = 2
                    Else
                        Return False
                    End If
                End If

                ' index, passed to GetObject, is then expected to point at the "(" after the name;
                ' if it does not, procedure is reset and False is returned.
                procedure = CommandTextTokenizer.GetObject(tokens, index, index)

                If index >= tokens.Count OrElse tokens(index).Value <> "(" Then
                    procedure = Nothing

                    Return False
                End If

                index += 1

            Case Else
                Return False

        End Select

        ' Buscamos los parámetros separados por comas
        If index >= tokens.Count Then
            ' A call with nothing after its opening bracket still succeeds.
            Return True
        End If

        Dim parameterNumber As Integer = 0

        ' Named arguments map their placeholder value to the parameter name. Positional
        ' placeholders starting with a double quote, ":" or "@" map to their 1-based position as
        ' an Integer. Example: "CALL p(:a, 5, x => @b)" gives ":a" → 1 and "@b" → "x"; 5 gets no
        ' entry but still uses position 2.
        Do While index > 0
            parameterNumber += 1
            If index + 2 < tokens.Count AndAlso (tokens(index + 1).Value = "=" OrElse tokens(index + 1).Value = "=>") Then
                ' Se suele usar con datos TVP
                Select Case tokens(index + 2).Value.Chars(0)
                    ' Only placeholder values are mapped; a literal after "=" or "=>" is skipped.
                    Case ":"c, "@"c
                        ' PostgreSQL: SELECT * FROM public.get_table_value_parameters(arg_data => :filaData, argv => :parametros)
                        ' PostgreSQL: SELECT * FROM public.get_table_value_parameters(arg_data => @filaData, argv => @parametros)
                        mappings(tokens(index + 2).Value) = GetParameterName(tokens(index).Value)
                End Select

                index += 3
            Else
                ' Dos sintaxis admitidas <<Nombre_parámetro>> ó :<<Nombre_parámetro>>
                Select Case tokens(index).Value.Chars(0)
                    Case """"c, ":"c, "@"c
                        mappings(tokens(index).Value) = parameterNumber
                End Select

                index += 1
            End If

            ' A comma must follow each argument for the loop to continue.
            If index + 1 >= tokens.Count OrElse tokens(index).Value <> "," Then
                Return True
            End If

            index += 1
        Loop

        Return True
    End Function

    Private Shared Function ExtractSqlCodeTableParameters(tokens As IList(Of CommandTextToken), ByRef table As String, mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer = 1

        Select Case tokens(0).Value.ToUpperInvariant()
            Case "INSERT", "MERGE"
                If tokens(index).Value.ToUpperInvariant() = "INTO" Then
                    ' INSERT INTO 
                    index += 1
                End If

            Case "UPDATE"
                ' UPDATE table

            Case "DELETE"
                If tokens(index).Value.ToUpperInvariant() = "FROM" Then
                    ' DELETE FROM table
                    index += 1
                End If

            Case Else
                ' Only in case of unnexpected errors.
                Return False
        End Select

        table = CommandTextTokenizer.GetObject(tokens, index)

        ' Scanning starts at the token after the table name.
        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)

        If tokens(0).Value.ToUpperInvariant() = "UPDATE" OrElse tokens(0).Value.ToUpperInvariant() = "DELETE" Then
            Do While index < tokens.Count
                Select Case tokens(index).Value.Chars(0)
                    Case ":"c, "@"c
                        ' When "=" follows a ")", the left side is an expression, so the
                        ' placeholder maps to its own name instead.
                        If tokens(index - 1).Value = "=" AndAlso tokens(index - 2).Value <> ")" Then
                            mappings(tokens(index).Value) = NameParser.RemoveNameBrackets(CommandTextTokenizer.GetColumn(tokens, index - 2))
                        Else
                            mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                        End If
                End Select

                index += 1
            Loop
        Else
            Do While index < tokens.Count
                Select Case tokens(index).Value.Chars(0)
                    Case ":"c, "@"c
                        mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                End Select

                index += 1
            Loop
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the table at token 1 and maps the placeholders after it through
    ''' ExtractSqlCodePairParameters, by the same rule ExtractSqlCodeTableParameters uses for
    ''' UPDATE.
    ''' </summary>
    Private Shared Function ExtractSqlCodeUpdateParameters(tokens As IList(Of CommandTextToken), ByRef table As String, mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer = 1

        table = CommandTextTokenizer.GetObject(tokens, index)

        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)

        ExtractSqlCodePairParameters(tokens, index, mappings)

        Return True
    End Function

    ''' <summary>
    ''' Works like the UPDATE variant but skips an optional FROM before the table name.
    ''' </summary>
    Private Shared Function ExtractSqlCodeDeleteParameters(tokens As IList(Of CommandTextToken), ByRef table As String, mappings As IDictionary(Of String, Object)) As Boolean
        Dim index As Integer = 1

        ' DELETE FROM
        If tokens(index).Value.ToUpperInvariant() = "FROM" Then
            index += 1
        End If

        table = CommandTextTokenizer.GetObject(tokens, index)

        index = CommandTextTokenizer.GetNextTermIndex(tokens, index)

        ExtractSqlCodePairParameters(tokens, index, mappings)

        Return True
    End Function

    ''' <summary>
    ''' Walks from index to the end. A ":" or "@" placeholder right after "=", with no ")" before
    ''' the "=", maps to the column left of "="; any other placeholder maps to its name without the
    ''' prefix. index is ByRef and ends at tokens.Count.
    ''' </summary>
    Private Shared Sub ExtractSqlCodePairParameters(tokens As IList(Of CommandTextToken), ByRef index As Integer, mappings As IDictionary(Of String, Object))
        Do While index < tokens.Count
            Select Case tokens(index).Value.Chars(0)
                Case ":"c, "@"c
                    If tokens(index - 1).Value = "=" AndAlso tokens(index - 2).Value <> ")" Then
                        mappings(tokens(index).Value) = NameParser.RemoveNameBrackets(CommandTextTokenizer.GetColumn(tokens, index - 2))
                    Else
                        mappings(tokens(index).Value) = tokens(index).Value.Substring(1)
                    End If
            End Select

            index += 1
        Loop
    End Sub

    Friend Shared Function IsSqlCode(commandText As String) As Boolean
        Dim firstWord As String = Nothing

        ' Reports only whether the text is SQL code; the first word is discarded.
        Return IsSqlCode(commandText, firstWord)
    End Function

    ''' <summary>
    ''' Decides from the first word and a few keyword searches whether the text is a SQL statement,
    ''' and returns the upper-cased first word through firstWord. EXEC, CALL, GRANT, SET, DECLARE
    ''' and similar words count at once, while the DML, DDL and WITH words need supporting keywords.
    ''' Example: "DELETE FROM t" gives False because it has no " WHERE ".
    ''' </summary>
    Friend Shared Function IsSqlCode(commandText As String, ByRef firstWord As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If

        firstWord = CoreParser.GetFirstWord(commandText, 0)
        If String.IsNullOrEmpty(firstWord) Then
            ' Not a valid sql statement.
            Return False
        End If

        firstWord = firstWord.ToUpperInvariant()

        Select Case firstWord
            Case "SELECT", "CREATE", "ALTER", "DROP", "WITH", "INSERT", "UPDATE", "DELETE", "MERGE"
                ' Checked below

            Case "EXEC", "EXECUTE", "CALL", "GRANT", "REVOKE", "DENY", "SET", "DECLARE", "BEGIN", "SHOW"
                Return True

            Case Else
                Return False

        End Select

        Dim sqlCommand As String = commandText

        ' Line breaks and tabs become spaces so that the searches below, which need a space on
        ' each side of a keyword, also match across lines; "UPDATE t\nSET a=1\nWHERE id=2" then
        ' finds " SET " and " WHERE ".
        If commandText.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) > 0 Then
            With New StringBuilder(sqlCommand)
                ' Remove end line characters
                .Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
                sqlCommand = .ToString()
            End With
        End If

        Select Case firstWord
            Case "CREATE", "ALTER", "DROP"
                ' CREATE, ALTER and DROP count only when they concern logins or users.
                Return sqlCommand.IndexOf(" LOGIN ", StringComparison.OrdinalIgnoreCase) > 0 OrElse sqlCommand.IndexOf(" USER ", StringComparison.OrdinalIgnoreCase) > 0

            Case "WITH"
                sqlCommand = sqlCommand.ToUpperInvariant()
                Return (sqlCommand.IndexOf(" SELECT ", StringComparison.Ordinal) > 0 OrElse sqlCommand.IndexOf(" INSERT ", StringComparison.Ordinal) > 0 OrElse sqlCommand.IndexOf(" UPDATE ", StringComparison.Ordinal) > 0 OrElse sqlCommand.IndexOf(" DELETE ", StringComparison.Ordinal) > 0) OrElse sqlCommand.IndexOf(" MERGE ", StringComparison.Ordinal) > 0

            Case "INSERT"
                sqlCommand = sqlCommand.ToUpperInvariant()
                Return (sqlCommand.IndexOf(" VALUES ", StringComparison.Ordinal) > 0 OrElse sqlCommand.IndexOf(" VALUES(", StringComparison.Ordinal) > 0) OrElse sqlCommand.IndexOf(" FROM ", StringComparison.Ordinal) > 0

            Case "UPDATE"
                ' An UPDATE needs both SET and WHERE.
                Return sqlCommand.IndexOf(" SET ", StringComparison.OrdinalIgnoreCase) > 0 AndAlso sqlCommand.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0

            Case "DELETE"
                Return sqlCommand.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0

            Case "MERGE"
                Return sqlCommand.IndexOf(" USING ", StringComparison.OrdinalIgnoreCase) > 0

            Case "SELECT"
                Dim index As Integer = sqlCommand.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                If index < 0 Then
                    Return False
                End If

                ' index + 6 is the first character after " FROM ".
                Dim sqlObject As String = CoreParser.GetFirstWord(sqlCommand, index + 6)
                If String.IsNullOrEmpty(sqlObject) Then
                    Return False
                End If

                ' A source that contains "/" or "\" after its first character is a file path.
                If sqlObject.IndexOfAny(New Char() {"/"c, "\"c}) > 0 Then
                    ' It is a file, not a restriction.
                    ' SELECT * FROM /path/to/file.ext
                    ' SELECT * FROM C:\path\to\file.ext
                    Return False
                End If

                Return True
        End Select

        Return False
    End Function

    ' EXTRACT PARAMETERS (generic or code syntax based)
    Friend Shared Sub ExtractParameterNames(commandFormat As String, parameterRegex As Regex, parameterNames As IList(Of String))
        ' Both variants delegate to CoreParser.ExtractParameters and differ only in the last
        ' argument, 2 here and 1 below.
        CoreParser.ExtractParameters(commandFormat, parameterRegex, parameterNames, Nothing, 2)
    End Sub

    Friend Shared Sub ExtractPrefixedParameterNames(commandFormat As String, parameterRegex As Regex, parameterNames As IList(Of String))
        CoreParser.ExtractParameters(commandFormat, parameterRegex, parameterNames, Nothing, 1)
    End Sub

    Friend Shared Sub ExtractActualParameterValues(commandFormat As String, parameterRegex As Regex, commandText As String, values As IDictionary(Of String, String))
        ' Passes CoreParser.GetValue as the routine that reads each value.
        CoreParser.ExtractActualParameterValues(commandFormat, commandText, values, AddressOf CoreParser.GetValue, parameterRegex)
    End Sub

    ''' <summary>
    ''' Replaces each parameter found by parameterRegex, whose group 1 holds the name with its
    ''' prefix, with its value from values, looked up without "@" and ":". Missing or Nothing values
    ''' become NULL. Other values go through valueConverter, or CoreParser.GetSqlValue by default,
    ''' except in GRANT, REVOKE, DENY and CREATE/ALTER/DROP ROLE or USER text, where ToString is
    ''' used. Names that CoreParser.EndsWithDeclare marks as declared are left in place, and the
    ''' result then goes through ReplaceSqlIsNull.
    ''' </summary>
    Friend Shared Function ExpandDbCodeQuery(commandText As String, values As IDictionary(Of String, Object), valueConverter As Func(Of Object, String), parameterRegex As Regex) As String
        If String.IsNullOrEmpty(commandText) Then
            Return commandText
        End If

        If parameterRegex Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameterRegex))
        End If
        If values Is Nothing Then
            Throw New ArgumentNullException(NameOf(values))
        End If

        Dim matches As MatchCollection = parameterRegex.Matches(commandText)
        If matches.Count = 0 Then
            Return commandText
        End If

        If valueConverter Is Nothing Then
            valueConverter = AddressOf CoreParser.GetSqlValue
        End If

        ' Extraemos los parámetros
        Dim declaredParameterNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim parameterNames As New List(Of String)()
        ' An ordinal set of the names already queued, so each name is replaced once; declared
        ' names are tracked in a case-insensitive set.
        Dim parameterNames2 As New HashSet(Of String)(StringComparer.Ordinal)

        For Each parameterMatch As Match In matches
            Dim name As String = parameterMatch.Groups(1).Value

            If declaredParameterNames.Contains(name) Then
                ' Lo descartamos por ser parámetros declarados
            ElseIf parameterNames2.Contains(name) Then
                ' Repetido
            Else
                ' A name that starts at position 7 or earlier is never treated as declared.
                If parameterMatch.Groups(1).Index > 7 AndAlso CoreParser.EndsWithDeclare(commandText, parameterMatch.Groups(1).Index - 1) Then
                    ' Later occurrences of a declared name are skipped, but occurrences queued
                    ' before it stay queued.
                    declaredParameterNames.Add(name)
                Else
                    parameterNames.Add(name)
                    parameterNames2.Add(name)
                End If
            End If
        Next

        If parameterNames.Count = 0 Then
            Return commandText
        End If

        ' Simple grant or revoke or deny command with push parameters
        Dim words As String() = commandText.Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, 3, StringSplitOptions.RemoveEmptyEntries)
        ' The split yields at most three parts, so only the first two words are inspected, and a
        ' third part must exist.
        Dim sqlGrants As Boolean = False
        If words.Length > 2 Then
            Select Case words(0).ToUpperInvariant()
                Case "GRANT", "REVOKE", "DENY"
                    sqlGrants = True

                Case "CREATE", "ALTER", "DROP"
                    Select Case words(1).ToUpperInvariant()
                        Case "ROLE", "USER"
                            sqlGrants = True
                    End Select
            End Select
        End If

        ' Replacing parameters
        Dim sb As New StringBuilder(commandText)
        Dim unescapedValue As Object = Nothing
        Dim parameterNameNoPrefix As String

        ' Sorting and then walking backwards replaces longer names that share a prefix first:
        ' "@id10" is replaced before "@id1", which would otherwise rewrite the start of "@id10".
        parameterNames.Sort()

        For parameterNumber As Integer = parameterNames.Count - 1 To 0 Step -1
            Dim parameterName As String = parameterNames(parameterNumber)
            parameterNameNoPrefix = parameterName.Replace("@", "").Replace(":", "")

            Dim parameterName1 As String = parameterName & "="
            ' "name=" is hidden as the name minus its last character plus "@=". In "EXEC p
            ' @id=@id" the "@id=" becomes "@i@=", only the second @id receives the value, and the
            ' swap back after the replacement restores "@id=".
            Dim parameterName2 As String = parameterName.Substring(0, parameterName.Length - 1) & "@="

            sb = sb.Replace(parameterName1, parameterName2)

            If Not values.TryGetValue(parameterNameNoPrefix, unescapedValue) OrElse unescapedValue Is Nothing Then
                ' StringBuilder.Replace replaces every occurrence of the name.
                sb = sb.Replace(parameterName, "NULL")
            ElseIf sqlGrants Then
                ' SQL no formatea los números: ALL ON LOGIN "' || usename || '" TO "user1";
                sb = sb.Replace(parameterName, unescapedValue.ToString())

            Else
                sb = sb.Replace(parameterName, valueConverter.Invoke(unescapedValue))
            End If

            sb = sb.Replace(parameterName2, parameterName1)
        Next

        Return ReplaceSqlIsNull(sb.ToString())
    End Function

    ''' <summary>
    ''' Leaves EXEC text alone. Otherwise it finds the earliest WHERE or FROM that is not inside a
    ''' single-quoted string and applies ReplaceSqlIsNull2 only from there on, so "UPDATE t SET a =
    ''' NULL WHERE b = NULL" keeps the SET assignment and ends in "WHERE b IS NULL". It then removes
    ''' PostgreSQL casts left after IS NULL.
    ''' </summary>
    Friend Shared Function ReplaceSqlIsNull(command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        If command.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) Then
            Return command
        End If

        ' Buscamos el punto más bajo para extraer las restricciones
        Dim index As Integer = command.Length

        ' The first search for each spelling is case-sensitive; later searches ignore case.
        For Each text As String In New String() {"WHERE", "where", "Where", "FROM", "from", "From"}
            Dim i As Integer = command.IndexOf(text, StringComparison.Ordinal)
            Do While i >= 0
                ' The number of quotes before i is the length lost by removing them; an odd count
                ' means i is inside a literal, as in "x = 'a WHERE b'", where one quote precedes
                ' WHERE.
                Dim stringQuotes As Integer = i - command.Substring(0, i).Replace("'", "").Length

                If stringQuotes Mod 2 = 1 Then
                    ' Not a SQL statement. It is a string value, ignore it.
                Else
                    If i < index Then
                        index = i
                    End If
                End If

                i = command.IndexOf(text, i + 1, StringComparison.OrdinalIgnoreCase)
            Loop
        Next

        ' With no WHERE or FROM outside literals, the whole text is processed.
        If index = command.Length Then
            command = ReplaceSqlIsNull2(command)
        Else
            command = command.Substring(0, index) & ReplaceSqlIsNull2(command.Substring(index))
        End If

        ' Limpiamos extensiones de PostgreSQL
        If command.IndexOf("::", StringComparison.Ordinal) > 0 Then
            ' "IS NULL::integer" is replaced before "IS NULL::int", because the other order would
            ' leave "IS NULLeger".
            command = command.Replace("IS NULL::bigint", "IS NULL").Replace("IS NULL::integer", "IS NULL").Replace("IS NULL::int", "IS NULL").Replace("IS NULL::smallint", "IS NULL")
        End If

        Return command
    End Function

    ' Valid in WHERE, FROM or SELECT
    ' Not valid in a UPDATE SET
    Friend Shared Function ReplaceSqlIsNull2(command As String) As String
        ' Turns each "= NULL" outside a single-quoted literal into "IS NULL"; the match is
        ' ordinal, upper case, with exactly one space. The exception is when the nearest SET
        ' before the match comes after the last WHERE, FROM and SELECT before it, which marks an
        ' UPDATE assignment. Example: "SET a = NULL WHERE c = NULL" keeps the first and changes
        ' the second.
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        Dim index As Integer = command.IndexOf("= NULL", StringComparison.Ordinal)
        If index < 0 Then
            ' No ISNULL for this condition.
            Return command
        End If

        ' End of the text already copied into sb.
        Dim readedLength As Integer = 0
        Dim sb As New StringBuilder()

        Do While index >= 0
            sb.Append(command.Substring(readedLength, index - readedLength))

            Dim stringQuotes As Integer = index - command.Substring(0, index).Replace("'", "").Length
            If stringQuotes Mod 2 = 1 Then
                ' Not a SQL statement. It is a string value, ignore it.
                sb.Append("= NULL")
            Else
                ' It is a SQL statement.
                Dim setIndex As Integer = command.LastIndexOf("SET", index, StringComparison.OrdinalIgnoreCase)
                ' The SET search runs backwards from the match.
                Dim aux As Boolean = setIndex >= 0
                If aux Then
                    ' I check the other clauses to avoid UPDATE SET TEXT=(SELECT TEXT FROM ... WHERE ... is NULL)
                    For Each name As String In {"WHERE", "FROM", "SELECT"}
                        Dim aux2 As Integer = command.LastIndexOf(name, index, StringComparison.OrdinalIgnoreCase)
                        If aux2 > setIndex Then
                            ' WHERE, SELECT or FROM are closer than UPDATE SET.
                            aux = False

                            Exit For
                        End If
                    Next
                End If

                If aux Then
                    ' Is a previous update command
                    sb.Append("= NULL")
                Else
                    ' It is a SELECT or WHERE
                    sb.Append("IS NULL")
                End If
            End If

            ' Skips the six characters of "= NULL" whether or not they were rewritten.
            readedLength = index + "= NULL".Length
            index = command.IndexOf("= NULL", readedLength, StringComparison.Ordinal)
        Loop

        ' Copies the tail after the last match.
        If readedLength < command.Length Then
            sb.Append(command.Substring(readedLength))
        End If

        Return sb.ToString()
    End Function
End Class
End Namespace
