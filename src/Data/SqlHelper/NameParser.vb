Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Galtario.Data.SqlHelper.Core

Namespace Data.SqlHelper
    ''' <summary>
    ''' Stateless helpers for splitting, delimiting and escaping database object names; every member
    ''' is Shared.
    ''' </summary>
    Friend NotInheritable Class NameParser
        ''' <summary>
        ''' Matches "_x", exactly four hex digits in either case, and "_". Group 1 holds the digits.
        ''' </summary>
        Private Shared ReadOnly SourceNameRegex As New Regex("_x([A-Fa-f0-9][A-Fa-f0-9][A-Fa-f0-9][A-Fa-f0-9])_")

        ' Characters that require an object name inside the query to be delimited.
        Private Shared ReadOnly QuotedChars As Char() = {" "c, "!"c, Chr(34), "#"c, "$"c, "%"c, "&"c, "'"c, "("c, ")"c,
            "*"c, "+"c, ","c, "-"c, "."c, "/"c, ":"c, ";"c, "<"c, "="c, ">"c, "?"c, "@"c, "["c, "\"c, "]"c, "^"c, "`"c,
            "{"c, "|"c, "}"c, "~"c}

        ' Dictionary of strings used as replacement for special characters.
        Private Shared ReadOnly QuoteStrings As New Dictionary(Of Char, String) From {{" "c, "_x0020_"},
            {"!"c, "_x0021_"}, {Chr(34), "_x0022_"}, {"#"c, "_x0023_"}, {"$"c, "_x0024_"}, {"%"c, "_x0025_"},
            {"&"c, "_x0026_"}, {"'"c, "_x0027_"}, {"("c, "_x0028_"}, {")"c, "_x0029_"}, {"*"c, "_x002A_"},
            {"+"c, "_x002B_"}, {","c, "_x002C_"}, {"-"c, "_x002D_"}, {"."c, "_x002E_"}, {"/"c, "_x002F_"},
            {":"c, "_x003A_"}, {";"c, "_x003B_"}, {"<"c, "_x003C_"}, {"="c, "_x003D_"}, {">"c, "_x003E_"},
            {"?"c, "_x003F_"}, {"@"c, "_x0040_"}, {"["c, "_x005B_"}, {"\"c, "_x005C_"}, {"]"c, "_x005D_"},
            {"^"c, "_x005E_"}, {"`"c, "_x0060_"}, {"{"c, "_x007B_"}, {"|"c, "_x007C_"}, {"}"c, "_x007D_"},
            {"~"c, "_x007E_"}}

#Region "CONSTRUCTORS"
        ''' <summary>
        ''' Private constructor forbids creation of objects of this class
        ''' </summary>
        Private Sub New()
            ' Private constructor forbids creation of objects of this class
        End Sub
#End Region

#Region "Schema and Name helper methods"
        ''' <summary>
        ''' Splits the string into schema and name. The string can have three formats:
        ''' 1. Table - no schema.
        ''' 2. Schema.Table - simple format with one dot separating schema from the name.
        ''' 3. [Schema.][Table] - in this format and name are delimited by square brackets. Schema can be delimited or
        ''' not. Most probably name is not delimited as it's too many brackets.
        ''' The format of the parameter <paramref name="queryObject" /> is identical to SQL query object, except it
        ''' could end with "..OBJECT_NAME..." string if the object is defined by the query view. Two dots separates
        ''' first parameter as schema and starts name. All elements of SQL query object have to be delimited by square
        ''' brackets together with [dbo] schema.
        ''' Actual replacement parameter is a dotted set of elements inside brackets.
        ''' For example the format of the parameter <paramref name="queryObject" /> can be "#Customer..[dbo].[Viewer]".
        ''' </summary>
        ''' <param name="queryObject">SQL Query object. In addition to the SQL query object, the string could contain
        ''' "...OBJECT_NAME..." replacement parameter as part of schema name.</param>
        ''' <param name="schema">Schema name.</param>
        ''' <param name="name">Object name.</param>
        Private Shared Sub SplitQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
            ' Both outputs are reset first, so callers see Nothing for any part that is absent.
            schema = Nothing
            name = Nothing
            If String.IsNullOrEmpty(queryObject) Then Return
            ' A quoted literal such as 'x.y' or N'x.y' is returned whole as the name, even if it
            ' contains dots.
            If queryObject.EndsWith("'", StringComparison.Ordinal) AndAlso (queryObject.StartsWith(
                    "'", StringComparison.Ordinal) OrElse
                    queryObject.StartsWith("N'", StringComparison.OrdinalIgnoreCase)) Then
                ' It's an unnamed view.
                name = queryObject
                Return
            End If

            'Else we have a name or string of names
            Dim partEndQuote As String
            ' The opening character picks the closing delimiter, so a dot inside "[a.b]" is not
            ' taken as a separator.
            If queryObject.StartsWith("[", StringComparison.Ordinal) Then
                partEndQuote = "]" & "."
            ElseIf queryObject.StartsWith(Chr(34), StringComparison.Ordinal) Then
                ' Quotation mark.
                partEndQuote = Chr(34) & "."
            ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
                partEndQuote = "`" & "."
            Else
                ' A lone "." yields Nothing for both parts.
                If queryObject = "." Then Return
                partEndQuote = "."
            End If

            ' The search starts at 0 for "." and at 1 for "].", so a bracketed part cannot match
            ' before its opening bracket. Only the first separator splits: "a.b.c" gives schema
            ' "a" and name "b.c".
            Dim dot As Int32 = queryObject.IndexOf(partEndQuote, partEndQuote.Length - 1, StringComparison.Ordinal)
            If dot < 0 Then
                ' No end quote, everything is a name.
                name = queryObject
            ElseIf dot = 0 Then
                ' The name cannot start with the dot.
                name = queryObject.Substring(partEndQuote.Length)
            ElseIf dot + partEndQuote.Length = queryObject.Length Then
                ' The dot is the last character
                schema = queryObject.Substring(0, dot + partEndQuote.Length - 1)
            Else
                ' Delimiters are kept. For example, "[dbo].[T]" gives schema "[dbo]" and name
                ' "[T]".
                schema = queryObject.Substring(0, dot + partEndQuote.Length - 1)
                name = queryObject.Substring(dot + partEndQuote.Length)
            End If

            If Not String.IsNullOrEmpty(name) AndAlso "0123456789".IndexOf(name.Chars(0)) >= 0 Then
                ' Testing if name is a number and query object is an array index (composite 'schema.name' is unlikely to
                ' be a number).
                Dim value As Int32
                ' When the whole text parses as an Int32 under invariant Float rules, the split is
                ' undone and the text is used as the name.
                If Int32.TryParse(queryObject, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                    schema = Nothing
                    name = queryObject
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removes first and last brackets from the name.
        ''' </summary>
        ''' <param name="name">Sql name.</param>
        ''' <returns>Name without first and last square bracket.</returns>
        Friend Shared Function RemoveNameBrackets(name As String) As String
            If String.IsNullOrEmpty(name) Then
                Return name
            ElseIf name.Length = 1 Then
                Return name
            ElseIf name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith(
                    "]", StringComparison.Ordinal) Then
                ' The doubled closing delimiter is collapsed, reversing GetDelimitedName. For
                ' example, "[a]]b]" gives "a]b".
                Return name.Substring(1, name.Length - 2).Replace("]]", "]")
            ElseIf name.StartsWith("`", StringComparison.Ordinal) AndAlso name.EndsWith(
                    "`", StringComparison.Ordinal) Then
                Return name.Substring(1, name.Length - 2).Replace("``", "`")
            ElseIf name.StartsWith(Chr(34), StringComparison.Ordinal) AndAlso name.EndsWith(
                    Chr(34), StringComparison.Ordinal) Then
                ' Removing first and last brackets and replacing all subsequent double brackets with single one.
                Return name.Substring(1, name.Length - 2).Replace(Chr(34) & Chr(34), Chr(34))
            End If

            Return name
        End Function

        ''' <summary>
        ''' Parses the full query object name and returns schema name and object name in <see
        ''' cref="CoreParser.QueryObject"/>.
        ''' </summary>
        ''' <param name="queryObject">Full query object.</param>
        ''' <param name="schema">Success result of the method: It equals to the delimited/non-delimited schema name from
        ''' the query object name.</param>
        ''' <param name="name">Success result of the method: It equals to the delimited/non-delimited object name from
        ''' the query object name.</param>
        Friend Shared Sub ParseQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
            Dim database As String = Nothing
            ParseQueryObject(queryObject, database, schema, name)
        End Sub

        ''' <summary>
        ''' Parses the full query object name and returns database, schema and object names in <see
        ''' cref="CoreParser.QueryObject"/>.
        ''' </summary>
        ''' <param name="queryObject">Full query object.</param>
        ''' <param name="database">Success result of the method: It equals to the delimited/non-delimited database name
        ''' from the query object name.</param>
        ''' <param name="schema">Success result of the method: It equals to the delimited/non-delimited schema name from
        ''' the query object name.</param>
        ''' <param name="name">Success result of the method: It equals to the delimited/non-delimited object name from
        ''' the query object name.</param>
        Friend Shared Sub ParseQueryObject(queryObject As String, ByRef database As String, ByRef schema As String,
                ByRef name As String)
            database = Nothing
            schema = Nothing
            name = Nothing
            '[schema].[name]
            '[database].[schema].[name]
            If String.IsNullOrEmpty(queryObject) Then Return

            Dim db1 As String = Nothing
            Dim schema1 As String = Nothing
            Dim schemaName As String = Nothing
            Dim database2 As String = Nothing
            ' The first part goes to db1 and the rest to schema1. One-part and two-part names stop
            ' here with schema = db1 and name = schema1.
            SplitQueryObject(queryObject, db1, schema1) ' With database it results in schema and name, otherwise -
                                                        ' schema and name concatenation.
            If db1 Is Nothing OrElse schema1 Is Nothing Then
                ' Two part string - schema and name. If db1 is Nothing the the string is schema.
                schema = RemoveNameBrackets(db1)
                name = RemoveNameBrackets(schema1)
            Else
                ' Three parts: the rest is split again. For example, "[db].[dbo].[T]" gives
                ' database "db", schema "dbo" and name "T". Extra parts stay in the name, so
                ' "a.b.c.d" gives name "c.d".
                SplitQueryObject(schema1, database2, schemaName) ' The second result should be name of the schema, if
                                                                 ' string contains database too, then database name is
                                                                 ' not database but schema and database
                                                                 ' concatenation.
                If String.IsNullOrEmpty(database2) Then
                    ' The string has only two nodes - database name and schema name concatenation. Adjusting name and
                    ' schemaName variables.
                    schema = RemoveNameBrackets(db1)
                Else
                    ' Database name does not contain delimiters, otherwise the splitting would result string
                    ' delimited by dot, not one delimited element. So, no need for RemoveNameBrackets.
                    '
                    ' Yet, schema name can have delimiters, but these delimiters are not needed.
                    database = RemoveNameBrackets(db1)
                    schema = RemoveNameBrackets(database2)
                End If

                name = RemoveNameBrackets(schemaName)
            End If
        End Sub

        ''' <summary>
        ''' Using string that can be a result of GetQueryObject method, extracts schema name.
        ''' </summary>
        ''' <param name="queryObject">String containing schema name and, possibly, name.</param>
        ''' <returns>The schema only string as returned by GetQueryObject method, or Nothing if the string is null or
        ''' empty.</returns>
        Friend Shared Function GetObjectSchema(queryObject As String) As String
            If String.IsNullOrEmpty(queryObject) Then Return Nothing
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)
            Return schema
        End Function

        ''' <summary>
        ''' Using string that can be a result of GetQueryObject method, extracts object name.
        ''' </summary>
        ''' <param name="queryObject">String containing schema name and, possibly, object name.</param>
        ''' <returns>The object name only string as returned by GetQueryObject method, or Nothing if the string is null 
        ''' or empty.</returns>
        Friend Shared Function GetObjectName(queryObject As String) As String
            If String.IsNullOrEmpty(queryObject) Then Return Nothing
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)
            ' A schema part of exactly "1" returns the input unchanged. For example, "1.T" gives
            ' "1.T", not "T".
            If schema = "1" Then Return queryObject
            Return name
        End Function

        ''' <summary>
        ''' Gets the query object from the queryObject parameter and returns a user friendly text representing the query
        ''' object.
        ''' </summary>
        ''' <param name="queryObject">Full query object.</param>
        ''' <returns>If query object is in the format "[schema].[name]" then the format will be "schema.name". If the
        ''' query object is in the format "[database].[name]" then the format will be "database.name".</returns>
        Friend Shared Function GetFriendlyName(queryObject As String) As String
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)
            Return GetFriendlyName(schema, name)
        End Function

        ''' <summary>
        ''' Gets the query object from the schema and name parameters and returns a user-friendly text representing the
        ''' query object.
        ''' </summary>
        ''' <param name="schema">Schema name.</param>
        ''' <param name="name">Object name.</param>
        ''' <returns>If schema is Nothing the the function returns name.</returns>
        Friend Shared Function GetFriendlyName(schema As String, name As String) As String
            If String.IsNullOrEmpty(schema) Then Return name
            ' No delimiters are added, so a name containing '.' cannot be told apart from a
            ' schema-qualified one.
            Return schema & "." & name
        End Function

        ''' <summary>
        ''' Delimits the name using square brackets or backquotes or quotes <paramref name="delimitedChar" />, depending
        ''' on the value of this parameter.
        ''' </summary>
        ''' <param name="name">Name to be delimited using the bracket.</param>
        ''' <param name="delimitedChar">Character used for delimiting the name.</param>
        ''' <returns>Name delimited with quote or bracket.</returns>
        Friend Shared Function GetDelimitedName(name As String, delimitedChar As Char) As String
            Select Case delimitedChar
                ' The delimiter inside the name is doubled; for example, "a]b" gives "[a]]b]". A
                ' Nothing name formats as an empty pair of delimiters. Any other delimiterChar
                ' returns the name unchanged.
                Case "]"c
                    Return String.Format(CultureInfo.InvariantCulture, "[{0}]", name?.Replace("]", "]]"))
                Case "`"c
                    Return String.Format(CultureInfo.InvariantCulture, "`{0}`", name?.Replace("`", "``"))
                Case Chr(34)
                    Return String.Format(CultureInfo.InvariantCulture, Chr(34) & "{0}" & Chr(34), name?.Replace(Chr(34),
                        Chr(34) & Chr(34)))
            End Select

            Return name
        End Function

        ''' <summary>
        ''' Delimits the schema name together with object name by the square bracket.
        ''' </summary>
        ''' <param name="schema">Schema name.</param>
        ''' <param name="name">Object name.</param>
        ''' <param name="delimitedChar">Character used for delimiting the name.</param>
        ''' <returns>Schema delimited if necessary with square bracket, or an empty string if the schema is empty or
        ''' Nothing.</returns>
        Friend Shared Function GetDelimitedName(schema As String, name As String, delimitedChar As Char) As String
            If String.IsNullOrEmpty(schema) Then Return GetDelimitedName(name, delimitedChar)
            ' Each part is delimited on its own, giving "[dbo].[T]" rather than "[dbo.T]".
            Return GetDelimitedName(schema, delimitedChar) & "." & GetDelimitedName(name, delimitedChar)
        End Function

        ''' <summary>
        ''' Gets the query object from the queryObject parameter and returns the object name optionally delimited by the
        ''' square bracket or quote depending on <paramref name="delimitedChar" /> parameter value.
        ''' </summary>
        ''' <param name="queryObject">Full query object.</param>
        ''' <param name="delimitedChar">Character used for delimiting the name.</param>
        ''' <returns>If query object is in the format "[schema].[name]" then the format will be "[Schema].[name]". If
        ''' the query object is in the format "[database].[name]" or "[name]" then the function returns just schema
        ''' name.</returns>
        Friend Shared Function GetQueryObject(queryObject As String, delimitedChar As Char) As String
            Dim schema As String = Nothing
            Dim name As String = Nothing
            ParseQueryObject(queryObject, schema, name)
            Return GetQueryObject(schema, name, delimitedChar)
        End Function

        ''' <summary>
        ''' Gets the query object from the queryObject parameter and returns the object name optionally delimited by the
        ''' square bracket depending on <paramref name="delimitedChar" /> parameter value.
        ''' </summary>
        ''' <param name="schema">Schema name.</param>
        ''' <param name="name">Object name.</param>
        ''' <param name="delimitedChar">Character used for delimiting the name.</param>
        ''' <returns>If the schema or name contained characters from the list <see cref="QuotedChars" /> then the name
        ''' returned delimited with the square brackets otherwise the value of <see cref="CoreParser.QueryObject" /> is
        ''' returned.</returns>
        Friend Shared Function GetQueryObject(schema As String, name As String, delimitedChar As Char) As String
            ' AndAlso binds tighter than OrElse. Both parts are delimited if either contains a
            ' character from QuotedChars; for example, "dbo" and "My Table" give "[dbo].[My
            ' Table]".
            If Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(QuotedChars) >= 0 OrElse Not _
                String.IsNullOrEmpty(schema) AndAlso schema.IndexOfAny(QuotedChars) >= 0 _
                Then Return GetDelimitedName(schema, name, delimitedChar)
            Return GetFriendlyName(schema, name)
        End Function

        ''' <summary>
        ''' Modifies the name replacing the sequence "_x0000_" with the unicode character with code 0000.
        ''' </summary>
        ''' <param name="name">Name to replace characters.</param>
        ''' <returns>Name with standard unicode characters.</returns>
        ''' <remarks>
        ''' For names containing special character, SQL Server includes
        ''' in the column name a special sequence of 4 hexadecimal digits
        ''' prepended with the combination "_x". To get the correct source
        ''' name, the sequence and "_x" have to be replaced with the unicode
        ''' character corresponding to the code in this sequence.
        ''' </remarks>
        Friend Shared Function GetSourceName(name As String) As String
            ' Text without "_x" is returned as the same instance.
            If String.IsNullOrEmpty(name) OrElse name.IndexOf("_x", StringComparison.Ordinal) < 0 Then Return name
            Dim regexp As Regex = SourceNameRegex
            Dim m As Match = regexp.Match(name)
            If Not m.Success Then Return name
            Dim b As New StringBuilder(name)
            Do While m.Success
                ' For example, "My_x0020_Table" gives "My Table". Matches are taken from the
                ' original name, so decoded characters are never decoded again.
                Dim ch As Char = Convert.ToChar(CInt("&H" & m.Groups(1).Value))
                ' This replaces every occurrence of the same sequence at once, so a later
                ' identical match changes nothing.
                b.Replace(m.Value, ch)
                m = m.NextMatch()
            Loop

            Return b.ToString
        End Function

        ''' <summary>
        ''' Converts forbidden characters to string sequences startig from "_x" and ending with "_".
        ''' </summary>
        ''' <param name="name">Name to process.</param>
        ''' <returns>Name that should be used in the connection string, or Nothing (Null) if name contained no forbidden
        ''' characters.</returns>
        ''' <remarks>
        ''' Forbidden characters are defined by the list <see cref="QuotedChars" />. A character in a name is replaced
        ''' with the sequence "_x0000_" where 0000 is character code.
        ''' </remarks>
        Friend Shared Function EscapeParameterName(name As String) As String
            ' Returns the input itself when it holds no character from QuotedChars. Underscores
            ' are not escaped, so text that already reads like "_x0020_" passes through and
            ' GetSourceName later decodes it.
            If String.IsNullOrEmpty(name) Then Return name
            Dim index As Int32 = name.LastIndexOfAny(QuotedChars)
            If index < 0 Then Return name
            Dim b As New StringBuilder(name, name.Length + 12)
            ' Characters are processed from right to left. Each insertion only shifts text to the
            ' right of the index, so the indexes still to be found in the original name stay valid
            ' in the builder.
            Do
                Dim c As Char = b.Chars(index)
                ' Every character in QuotedChars must have an entry in QuoteStrings, or the lookup
                ' throws. Each entry is the UTF-16 code in four hex digits, so GetSourceName
                ' reverses it; for example, "a b" gives "a_x0020_b".
                b = b.Remove(index, 1).Insert(index, QuoteStrings(c))
                ' LastIndexOfAny throws for a start index of -1, so the loop must stop after
                ' processing position 0.
                If index = 0 Then Exit Do
                index = name.LastIndexOfAny(QuotedChars, index - 1)
            Loop While index >= 0

            Return b.ToString
        End Function
#End Region

    End Class
End Namespace
