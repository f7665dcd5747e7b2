' Wraps fixed SQL text as a command and normalizes how statements end. The constructor stores the
' text with a terminator added by FormatSqlLineEnd. Query substitutes values into that text
' through SqlParser.ExpandDbCodeQuery, formatting each value as an Object-typed SQL literal.
' FormatExcelSqlCommandEnd does the reverse, stripping a trailing GO and semicolon.
Imports Galtario.Data.SqlHelper
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders

    ' Command that returns explicit SQL code to query the Db
    Friend NotInheritable Class DbQueryBuilderCommandSqlCode
        Implements IDbQueryBuilderCommand

        Private ReadOnly CommandServer As DbServer
        Private ReadOnly SqlCommandText As String

        Public Sub New(ByVal server As DbServer, ByVal commandText As String)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If commandText Is Nothing Then Throw New ArgumentNullException(NameOf(commandText))
            CommandServer = server
            SqlCommandText = FormatSqlLineEnd(commandText)
        End Sub


        Public Shared Function FormatSqlLineEnd(ByVal command As String) As String
            If String.IsNullOrEmpty(command) Then Return command
            command = command.TrimEnd
            ' Example: "SELECT 1  " becomes "SELECT 1;" plus CRLF; text already ending in ";" or a
            ' standalone GO gets only CRLF.
            If command.EndsWith(";", StringComparison.Ordinal) Then Return command & vbCrLf
            If EndsWithGoKeyword(command) Then Return command & vbCrLf
            Return command & ";" & vbCrLf
        End Function


        ' True when the trimmed command ends with GO as a word of its own, not the end of an identifier.
        Private Shared Function EndsWithGoKeyword(ByVal command As String) As Boolean
            If Not command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) Then Return False
            If command.Length = 2 Then Return True
            ' Index Length - 3 is the character just before GO: "x;GO" and "x GO" pass, "CARGO"
            ' fails.
            Dim previous As Char = command(command.Length - 3)
            Return Char.IsWhiteSpace(previous) OrElse previous = ";"c
        End Function


        Public Shared Function FormatExcelSqlCommandEnd(ByVal command As String) As String
            If String.IsNullOrEmpty(command) Then Return command
            command = command.TrimEnd
            ' GO is removed before the semicolon, so "SELECT 1;" CRLF "GO" reduces to "SELECT 1".
            If EndsWithGoKeyword(command) Then command = command.Substring(0, command.Length - 2).TrimEnd
            If command.EndsWith(";", StringComparison.Ordinal) Then command = command.Substring(0, command.Length - 1).TrimEnd
            Return command
        End Function


        Public Function Query(ByVal values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            Return ExpandDbCodeQuery(CommandServer, SqlCommandText, values)
        End Function


        Public Shared Function ExpandDbCodeQuery(ByVal server As DbServer, ByVal commandText As String, ByVal values As IDictionary(Of String, Object)) As String
            ' Every value uses the Object data type properties and nullable formatting, whatever
            ' its column type.
            Dim dataTypeProps As DbDataTypeProperties = server.DataTypes.GetDataTypeProperties(DbExcelType.Object)
            Return SqlParser.ExpandDbCodeQuery(commandText, values,
                Function(value As Object) DbSqlValueHelper.FormatSqlValue(value, dataTypeProps, True),
                server.SqlParameterRegex)
        End Function

    End Class

End Namespace
