' Turns a procedure or function and a set of named values into one SQL execute statement. The
' constructor resolves the object name, wraps each field in a parameter object and decides how
' parameter names are written. Query renders each parameter as a name plus a SQL literal and
' places the joined list into the execute format. FormatExcelSqlCommandEnd separately trims a
' trailing GO separator and semicolon from command text.
Imports Galtario.Data.DbCore
Imports System.Globalization
Imports System.Text

Namespace Data.QueryBuilders
    ''' <summary>
    ''' Represents a command generator based in a procedure or function
    ''' </summary>
    Friend Class DbQueryBuilderCommandProcedure

        Implements IDbQueryBuilderCommand

        Private ReadOnly Server As DbServer
        Private ReadOnly ObjectName As String
        Private ReadOnly Parameters As New List(Of DbQueryBuilderParameter)
        Private ReadOnly ExecuteFormat As String
        Private ReadOnly IsOdbcFormat As Boolean

        Public Sub New(server As DbServer, executeFormat As String, schema As String, name As String, procedureType As String, parameters As IEnumerable(Of IDbQueryBuilderField))
            MyBase.New()
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If executeFormat Is Nothing Then Throw New ArgumentNullException(NameOf(executeFormat))
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            If procedureType Is Nothing Then Throw New ArgumentNullException(NameOf(procedureType))
            If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
            Me.Server = server

            Me.ObjectName = server.GetCanonicObject(schema, name)
            Me.ExecuteFormat = executeFormat

            Dim paramFormat As String = server.ParameterNameFormat
            ' ODBC call syntax, and SQL Server formats starting with SELECT, pass an empty name
            ' format to every parameter instead of the server's usual one.
            Me.IsOdbcFormat = executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0
            If Me.IsOdbcFormat Then
                paramFormat = ""
            End If
            If server.ServerType = DbServerType.SqlServer AndAlso executeFormat.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                'is tabled valued function
                paramFormat = ""
            End If

            Dim prm As DbQueryBuilderParameter
            For Each fld As IDbQueryBuilderField In parameters
                prm = New DbQueryBuilderParameter(server, paramFormat, fld)
                Me.Parameters.Add(prm)
            Next

        End Sub

        ''' <summary>
        ''' The execute format receives the object name as {0} and the comma-joined parameter list
        ''' as {1}; parameters keep the order in which they were given to the constructor.
        ''' </summary>
        Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))

            Dim vals As New StringBuilder
            Dim value As Object = Nothing
            For i As Integer = 0 To Me.Parameters.Count - 1
                Dim p As DbQueryBuilderParameter = Me.Parameters(i)

                ' With ODBC call syntax, every output parameter is left out of the list.
                If p.IsOutputParameter AndAlso Me.IsOdbcFormat Then
                    Continue For
                End If

                ' Output parameters appear only when they are ref cursors, written as a
                ' colon-prefixed name; all other output parameters are skipped.
                If p.IsOutputParameter Then
                    Select Case p.DataTypeProperties.DbType
                        Case DbTypeEx.RefCursor
                            'Firebird, Oracle
                            value = ":" & p.Name
                        Case Else
                            Continue For
                    End Select
                Else
                    ' Looks up Name, then SourceName unless both names match; a failed lookup
                    ' leaves value Nothing, so a missing or null value becomes NULL, and on
                    ' Snowflake a typed CAST(NULL AS type).
                    If Not (values.TryGetValue(p.Name, value) OrElse
                        p.SourceName = p.Name OrElse
                        values.TryGetValue(p.SourceName, value)) OrElse value Is Nothing Then

                        Select Case Me.Server.ServerType
                            Case DbServerType.Snowflake
                                value = "CAST(NULL AS " & p.DataType & ")"
                            Case Else
                                value = "NULL"
                        End Select

                    ElseIf (String.Equals(p.Name, "cellvalue", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(p.Name, "cell_value", StringComparison.OrdinalIgnoreCase)) AndAlso TypeOf value Is Date Then

                        'XL_DATETIME
                        value = DbSqlValueHelper.FormatSqlValue(value, Me.Server.DataTypes.GetDataTypeProperties(DbExcelType.DateTime), True)
                    Else
                        ' Values are formatted with the parameter's own type, except that dates
                        ' for a parameter named cellvalue or cell_value use the Excel DateTime
                        ' type.
                        value = DbSqlValueHelper.FormatSqlValue(value, p.DataTypeProperties, True)
                    End If

                End If

                If vals.Length > 0 Then vals.Append(", ")
                vals.Append(p.SqlName)

                ' A ValueFormat places the value into a pattern as {0}, formatted with the
                ' invariant culture.
                If p.ValueFormat Is Nothing Then
                    vals.Append(value)
                Else
                    vals.AppendFormat(CultureInfo.InvariantCulture,
                    p.ValueFormat, value)
                End If

            Next

            Return String.Format(CultureInfo.InvariantCulture,
                Me.ExecuteFormat,
                Me.ObjectName, vals.ToString)
        End Function

        ''' <summary>
        ''' Strips trailing whitespace, then a final standalone GO, then one final semicolon. Text
        ''' whose last character is not an uppercase O, semicolon, line feed, carriage return or
        ''' space is returned unchanged.
        ''' </summary>
        Public Shared Function FormatExcelSqlCommandEnd(command As String) As String
            If String.IsNullOrEmpty(command) Then Return command
            Select Case command.Chars(command.Length - 1)
                Case "O"c, ";"c, ControlChars.Lf, ControlChars.Cr, " "c
                Case Else
                    Return command
            End Select

            command = command.TrimEnd
            ' GO is removed only as a separate word, so ALGO is kept. SELECT 1; followed by a line
            ' break and GO becomes SELECT 1, while SELECT 1 GO; becomes SELECT 1 GO, because the
            ' semicolon check runs after the GO check.
            If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso
                (command.Length = 2 OrElse Char.IsWhiteSpace(command.Chars(command.Length - 3))) Then
                command = command.Substring(0, command.Length - 2).TrimEnd
            End If
            If command.EndsWith(";", StringComparison.Ordinal) Then
                command = command.Substring(0, command.Length - 1).TrimEnd
            End If

            Return command
        End Function

    End Class

End Namespace
