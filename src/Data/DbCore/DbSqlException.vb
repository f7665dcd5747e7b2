' Turns exceptions raised by many database providers into a readable message and a DbExecuteStatus
' category, and separately detects duplicate-key failures. ProcessException is the entry point: it
' cleans the exception text with ReformatErrorMessage, pulls the provider's error code out of the
' exception by its runtime type name through late-bound property reads, then hands that code and
' the raw message to GetExecuteStatus, which maps them per DbProviderType. IsPrimaryKeyViolation
' runs its own checks keyed by DbServerType instead of provider type. The only shared state is
' ExecutablePath, which the Oracle mapping consults.
Imports System.Text

Namespace Data.DbCore

    ''' <summary>
    ''' Holds only shared members; the private constructor below keeps callers from creating
    ''' instances, so every entry point is called on the type itself.
    ''' </summary>
    Friend NotInheritable Class DbSqlException

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shared across all callers and never set in this class; GetExecuteStatus reads it only
        ''' for Oracle OLE DB providers, where a '(' in the path turns a server-not-found code into
        ''' BracketsNotSupported. Left as Nothing, that check is skipped.
        ''' </summary>
        Public Shared Property ExecutablePath As String

        ''' <summary>
        ''' Collapses runs of identical lines into one line tagged with its repeat count, puts each
        ''' kept line on its own line, and strips the SQL Server driver prefixes. Trace "A\nA\nB":
        ''' the second A only raises count to 2, then B writes " (2)", a line break and B, and the
        ''' end adds a final break, giving "A (2)", "B". Null or empty input comes back unchanged.
        ''' </summary>
        Private Shared Function ReformatErrorMessage(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text

            ' When using DSN, odbcad32.exe line numbers are also provided
            Dim lines As String() = text.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.None)

            ' previousLine and count describe the run currently being built; count 0 means nothing
            ' has been written yet, so the first line needs no leading break.
            Dim previousLine As String = Nothing
            Dim count As Integer = 0
            Dim sb As New StringBuilder()

            ' Splitting on CR and LF separately turns every CRLF into an empty entry; the empty
            ' check below drops those, and blank lines likewise.
            For Each line As String In lines

                ' Empty entries change neither previousLine nor count, so a line repeated across
                ' blank lines, such as "A", "", "A", still counts as one run of 2.
                If String.IsNullOrEmpty(line) Then
                    ' Skip
                ElseIf String.Equals(line, previousLine, StringComparison.Ordinal) Then
                    ' A repeat writes nothing yet; its count is written only when a different line
                    ' or the end of input closes the run.
                    count += 1
                ElseIf count > 1 Then
                    If Not String.IsNullOrEmpty(previousLine) Then
                        ' Closes a run of two or more with " (n)" formatted under the invariant
                        ' culture, so the count never picks up locale-specific digits or
                        ' separators.
                        sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " ({0})", count)
                    End If
                    sb.AppendLine()
                    ' Starting a new run: remember this line and reset count to 1 so its own
                    ' repeats are counted from here.
                    previousLine = line
                    count = 1
                    sb.Append(line)
                ElseIf count = 0 Then
                    previousLine = line
                    count = 1
                    sb.Append(line)
                Else
                    sb.AppendLine()
                    previousLine = line
                    count = 1
                    sb.Append(line)
                End If

            Next

            ' Same closing logic as inside the loop, for the last run. When count is 0, meaning
            ' every line was empty, the builder stays empty and an empty string is returned.
            If count > 1 Then
                If Not String.IsNullOrEmpty(previousLine) Then
                    sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " ({0})", count)
                End If
                sb.AppendLine()
            ElseIf count = 0 Then
            Else
                sb.AppendLine()
            End If

            ' Remove repetitive elements
            If text.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then
                ' The condition reads the original text but the removal edits the already
                ' deduplicated builder. Each prefix is deleted everywhere it occurs, leaving the
                ' server's own message after each prefix.
                Dim parts As String() = {
                "[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]",
                "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]",
                "[Microsoft][ODBC SQL Server Driver][SQL Server]",
                "[Microsoft][SQL Server Native Client 11.0][SQL Server]",
                "[Microsoft][SQL Server Native Client 10.0][SQL Server]"
            }
                For Each part As String In parts
                    sb.Replace(part, "")
                Next
            End If

            ' The result always ends with a line break when any line was kept; callers that append
            ' text, such as ProcessException, trim it first where it matters.
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Fills both ByRef outputs on every call: message always starts as the reformatted
        ''' exception text, and status starts as GeneralError and is replaced only when a branch
        ''' recognizes the exception. IsConnectionOpening lets the same code become
        ''' BadConnectionString while connecting but SqlError afterwards.
        ''' </summary>
        Friend Shared Sub ProcessException(ex As System.Exception,
                                           providerType As DbProviderType,
                                           IsConnectionOpening As Boolean,
                                           ByRef message As String, ByRef status As DbExecuteStatus)

            ' The cleaned text goes to the caller, while GetExecuteStatus below receives the raw
            ' ex.Message, so its prefix and substring checks see the driver's original wording.
            message = ReformatErrorMessage(ex.Message)

            ' Default for exceptions no branch recognizes, including several Case Else types that
            ' deliberately leave it in place.
            status = DbExecuteStatus.GeneralError

            ' Dispatch is on the simple type name rather than TypeOf. That way provider exception
            ' types need not be referenced at compile time, which is also why their properties are
            ' read with CallByName.
            Select Case ex.GetType().Name
                Case "SqlException"
                    ' Number is read late-bound; the value is passed as the provider-specific code
                    ' that GetExecuteStatus switches on for SQL Server providers.
                    Dim errorCode = CInt(CallByName(ex, "Number", CallType.Get))
                    Dim errorMessage = ex.Message
                    status = GetExecuteStatus(providerType, errorCode, errorMessage, IsConnectionOpening)

                Case "OdbcException"
                    Dim errorCode = 0
                    Dim errorMessage As String = Nothing
                    ' Errors is treated as a plain ICollection so no ODBC type is needed; a
                    ' Nothing collection simply skips to the ErrorCode fallback.
                    Dim errors = CType(CallByName(ex, "Errors", CallType.Get), ICollection)
                    If errors IsNot Nothing Then
                        ' The first error is the actual error
                        For Each odbcError In errors
                            ' Only the first entry's NativeError is taken; Exit For stops after
                            ' it.
                            errorCode = CInt(CallByName(odbcError, "NativeError", CallType.Get))
                            Exit For
                        Next
                    End If
                    ' A zero native code, or no errors at all, falls back to the exception-level
                    ' ErrorCode so GetExecuteStatus still has a number to switch on.
                    If errorCode = 0 Then
                        errorCode = CInt(CallByName(ex, "ErrorCode", CallType.Get))
                    End If
                    If String.IsNullOrEmpty(errorMessage) Then
                        errorMessage = ex.Message
                    End If

                    status = GetExecuteStatus(providerType, errorCode, errorMessage, IsConnectionOpening)

                    ' Two hints are appended to the cleaned message for specific driver texts: a
                    ' NoPermission update failure suggests ReadOnly=0, and an
                    ' EncryptionNotSupported format error names a password-protected workbook.
                    ' TrimEnd removes the break ReformatErrorMessage leaves at the end.
                    If status = DbExecuteStatus.NoPermission AndAlso message.IndexOf("Operation must use an updateable query.", StringComparison.Ordinal) > 0 Then
                        message = message.TrimEnd() + " Add ReadOnly=0 to the connection string."
                    ElseIf status = DbExecuteStatus.EncryptionNotSupported AndAlso message.IndexOf("External table is not in the expected format.", StringComparison.Ordinal) > 0 Then
                        message = message.TrimEnd() + " (The workbook is password protected.)"
                    End If

                Case "OleDbException"
                    Dim errorCode = 0
                    Dim errorMessage As String = Nothing
                    ' Same scheme as the ODBC branch, but the first error's own Message is also
                    ' kept and passed to GetExecuteStatus in place of ex.Message when it is not
                    ' empty.
                    Dim errors = CType(CallByName(ex, "Errors", CallType.Get), ICollection)
                    If errors IsNot Nothing Then
                        For Each oleDbError In errors
                            errorCode = CInt(CallByName(oleDbError, "NativeError", CallType.Get))
                            errorMessage = CStr(CallByName(oleDbError, "Message", CallType.Get))
                            Exit For
                        Next
                    End If
                    If errorCode = 0 Then
                        errorCode = CInt(CallByName(ex, "ErrorCode", CallType.Get))
                    End If
                    If String.IsNullOrEmpty(errorMessage) Then
                        errorMessage = ex.Message
                    End If

                    status = GetExecuteStatus(providerType, errorCode, errorMessage, IsConnectionOpening)

                Case "MySqlException"
                    ' When the outer exception reports 0 and wraps another MySqlException, the
                    ' inner one's Number is used instead; a wrapped exception of any other type is
                    ' ignored.
                    Dim errorCode = CInt(CallByName(ex, "Number", CallType.Get))

                    If errorCode = 0 AndAlso ex.InnerException IsNot Nothing Then
                        If ex.InnerException.GetType().Name = "MySqlException" Then
                            errorCode = CInt(CallByName(ex.InnerException, "Number", CallType.Get))
                        End If
                    End If

                    Dim errorMessage = ex.Message
                    status = GetExecuteStatus(providerType, errorCode, errorMessage, IsConnectionOpening)

                Case "NuoDbSqlException"
                    Dim code As Integer
                    ' Code returns an object whose own Code property holds the number; when it is
                    ' Nothing, code keeps its default 0, which GetExecuteStatus handles by
                    ' inspecting the message.
                    Dim tmp = CallByName(ex, "Code", CallType.Get)
                    If tmp IsNot Nothing Then
                        code = CInt(CallByName(tmp, "Code", CallType.Get))
                    End If
                    status = GetExecuteStatus(providerType, code, ex.Message, IsConnectionOpening)

                Case "DB2Exception"
                    ' DB2 and several other providers derive from DbException, so ErrorCode is
                    ' read directly with a cast rather than late-bound.
                    status = GetExecuteStatus(providerType, CType(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)
                Case "NpgsqlException"
                    Dim errorNumber As Object = Nothing
                    ' The property is looked up by reflection first so an exception type without
                    ' Code leaves errorNumber as Nothing instead of throwing; the value stays an
                    ' Object because PostgreSQL codes are strings.
                    Dim errorProperty = ex.GetType().GetProperty("Code")
                    If errorProperty IsNot Nothing Then
                        errorNumber = CallByName(ex, "Code", CallType.Get)
                    End If
                    status = GetExecuteStatus(providerType, errorNumber, ex.Message, IsConnectionOpening)
                Case "PostgresException"
                    Dim errorNumber As Object = Nothing
                    ' SqlState is read the same guarded way; the string state, such as "23505", is
                    ' what the PostgreSQL mapping compares against.
                    Dim errorProperty = ex.GetType().GetProperty("SqlState")
                    If errorProperty IsNot Nothing Then
                        errorNumber = errorProperty.GetValue(ex, New Object() {})
                    End If
                    status = GetExecuteStatus(providerType, errorNumber, ex.Message, IsConnectionOpening)

                Case "SQLiteException"
                    status = GetExecuteStatus(providerType, CType(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)
                    ' For SQLite the whole message is replaced, not extended, with a plain
                    ' instruction to remove the password.
                    If status = DbExecuteStatus.EncryptionNotSupported Then
                        message = "Encryption is not supported." + vbCrLf + vbCrLf + "Remove the password."
                    End If
                Case "SnowflakeDbException"
                    status = GetExecuteStatus(providerType, CType(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)

                Case "SqlCeException"
                    Dim errorCode = CInt(CallByName(ex, "NativeError", CallType.Get))
                    Dim errorMessage = ex.Message
                    status = GetExecuteStatus(providerType, errorCode, errorMessage, IsConnectionOpening)

                Case Else
                    ' Unknown database exceptions still get a mapping through the DbException
                    ' ErrorCode; socket failures mean the server was unreachable.
                    If TypeOf ex Is System.Data.Common.DbException Then
                        status = GetExecuteStatus(providerType, CType(ex, System.Data.Common.DbException).ErrorCode, ex.Message, IsConnectionOpening)
                    ElseIf TypeOf ex Is System.Net.Sockets.SocketException Then
                        status = DbExecuteStatus.ServerNotFound
                    ElseIf TypeOf ex Is System.ArgumentException Then
                        ' An ArgumentException counts as a bad connection string only while
                        ' opening; at other times status stays GeneralError.
                        If IsConnectionOpening Then
                            status = DbExecuteStatus.BadConnectionString
                        End If
                    ElseIf TypeOf ex Is System.Runtime.InteropServices.ExternalException Then
                        ' This branch and the ones that follow leave status at GeneralError; any
                        ' SystemException lands in one of them, so only exceptions outside that
                        ' hierarchy reach the provider switch below.
                        If ex.Message.StartsWith("Failed", StringComparison.OrdinalIgnoreCase) Then
                        End If
                    ElseIf TypeOf ex Is System.InvalidCastException Then
                    ElseIf TypeOf ex Is System.InvalidOperationException Then
                    ElseIf TypeOf ex Is System.NotImplementedException Then
                    ElseIf TypeOf ex Is System.SystemException Then
                    ElseIf TypeOf ex Is System.AccessViolationException Then
                    ElseIf TypeOf ex Is System.IO.FileNotFoundException Then
                    Else
                        ' For the .NET PostgreSQL provider every such exception is reported as
                        ' BadConnectionString, with an SSPI hint when the message names
                        ' System.Exception past its first character; other providers report
                        ' UnhandledException.
                        Select Case providerType
                            Case DbProviderType.PostgreSqlNet
                                If ex.Message.IndexOf("System.Exception", StringComparison.Ordinal) > 0 Then
                                    message &= Environment.NewLine & "Possible reason:" & Environment.NewLine & "SSPI authentication configured and required for all users"
                                End If
                                status = DbExecuteStatus.BadConnectionString
                            Case Else
                                status = DbExecuteStatus.UnhandledException
                        End Select
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Maps a provider code or message to a status. Each family switches on its own form of
        ''' code: integers through CInt, strings through CStr, or message prefixes. A recognized
        ''' case returns at once; an unrecognized one falls through to the final If, except the
        ''' Vfp/Dbf, Excel and CSV families, which return SqlError themselves without regard to
        ''' IsConnectionOpening.
        ''' </summary>
        Private Shared Function GetExecuteStatus(providerType As DbProviderType, errorCode As Object, message As String, IsConnectionOpening As Boolean) As DbExecuteStatus
            Select Case providerType

                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore, DbProviderType.SqlServerMsOleDbSql, DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11, DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13, DbProviderType.SqlServerOdbcDataDirect
                    ' CInt must be able to convert errorCode, so these families expect a numeric
                    ' code; a Nothing code converts to 0 and matches no case here.
                    Select Case CInt(errorCode)
                        Case 53, 2, 17
                            'ODBC
                            '1. ERROR [HY000][Microsoft][ODBC SQL Server Driver]Named Pipes Provider: Could not open a connection to SQL Server [53].
                            '2. ERROR [08001][Microsoft][ODBC SQL Server Driver][DBNETLIB]SQL Server does not exist or access denied.
                            '
                            '.NET and OLE DB
                            'System.Data.OleDb.OleDbException: [DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.
                            Return DbExecuteStatus.ServerNotFound

                        Case 18456, 184569
                            Return DbExecuteStatus.LoginNotFound
                            ' Login failed for user 'sa'.
                            ' SQL0ERROR (SQL18456)

                        Case -2146232009
                            Return DbExecuteStatus.LoginNotFound

                        Case -2146893019
                            Return DbExecuteStatus.EncryptionNotSupported

                        Case -2146762481
                            Return DbExecuteStatus.CertificateNotTrusted

                        Case 4060
                            Return DbExecuteStatus.DatabaseNotFound
                            ' Cannot open database "db" requested by the login. The login failed.
                            ' SQL0ERROR (SQL4060)

                        Case 18487, 18488
                            Return DbExecuteStatus.PasswordExpired
                            '[SQL Server ODBC Driver 13]Password must be changed.SQL0ERROR (SQL18487)

                        Case 2627
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case 229
                            Return DbExecuteStatus.NoPermission
                    End Select

                ' SQL Server Compact codes come from NativeError in ProcessException; two
                ' different codes map to each of DatabaseNotFound and LoginNotFound.
                Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                    Select Case CInt(errorCode)
                        Case -2147467259, 25046
                            Return DbExecuteStatus.DatabaseNotFound

                        Case -2147217843, 25028
                            Return DbExecuteStatus.LoginNotFound

                        Case 25016
                            Return DbExecuteStatus.PrimaryKeyViolation

                        Case 28609 ' This error appears if the database file is encrypted
                            Return DbExecuteStatus.BadConnectionString
                            ' Validation of the "Password" attribute in the connection string is failed.

                    End Select
                Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS, DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS, DbProviderType.OracleOdbcDataDirect
                    ' Oracle is matched by message text, not code. Messages shorter than 10
                    ' characters cannot carry a full "ORA-nnnnn" tag, so they are reported as
                    ' SqlError without the opening check.
                    If message.Length < 10 Then
                        Return DbExecuteStatus.SqlError
                    End If
                    Dim errorInfo As String = String.Empty
                    ' Takes the nine characters starting at the first "ORA-": "ORA-12154:
                    ' TNS:could not resolve..." yields "ORA-12154". With no "ORA-" the empty
                    ' string matches no case.
                    If message.IndexOf("ORA-", StringComparison.Ordinal) >= 0 Then errorInfo = message.Substring(message.IndexOf("ORA-", StringComparison.Ordinal), 9)
                    Select Case errorInfo
                        ' Two providers share this idea with different codes: OracleOleDb on
                        ' ORA-12154 and OracleOleDbMS on ORA-06413 report BracketsNotSupported
                        ' when ExecutablePath contains '('; otherwise both mean the server was not
                        ' found.
                        Case "ORA-12154"    ' .NET, OLE DB, ODBC
                            ' System.Data.Common.DbException: ORA-12154: TNS:could not resolve the connect identifier specified

                            If providerType = DbProviderType.OracleOleDb AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.IndexOf("("c) >= 0 Then
                                Return DbExecuteStatus.BracketsNotSupported
                            End If
                            Return DbExecuteStatus.ServerNotFound
                        Case "ORA-06413"
                            If providerType = DbProviderType.OracleOleDbMS AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.IndexOf("("c) >= 0 Then
                                Return DbExecuteStatus.BracketsNotSupported
                            End If
                            Return DbExecuteStatus.ServerNotFound
                        Case "ORA-12504", "ORA-12514"
                            Return DbExecuteStatus.DatabaseNotFound
                            ' ERROR [S1000][Oracle][ODBC][Ora]ORA-12504 TNS listener was not given the SERVICE_NAME in CONNECT_DATA
                        Case "ORA-01017", "ORA-01005"
                            Return DbExecuteStatus.LoginNotFound
                        Case "ORA-28009"
                            Return DbExecuteStatus.SysNotSupported
                        Case "ORA-00001"
                            Return DbExecuteStatus.PrimaryKeyViolation
                    End Select

                Case DbProviderType.DB2OleDb
                    Select Case CInt(errorCode)
                        Case -30082
                            Return DbExecuteStatus.LoginNotFound
                        Case -30061
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -119
                            Return DbExecuteStatus.SqlError
                        Case -1336
                            Return DbExecuteStatus.ServerNotFound
                    End Select
                Case DbProviderType.DB2Net, DbProviderType.DB2Odbc, DbProviderType.Db2OdbcDataDirect
                    ' The DB2 .NET and ODBC providers are checked by SQLnnnnN message tokens in
                    ' this order; the first token found decides the status.
                    If message.Contains("SQL1336N") Then
                        Return DbExecuteStatus.ServerNotFound
                    End If
                    If message.Contains("SQL30061N") Then
                        Return DbExecuteStatus.DatabaseNotFound
                    End If
                    If message.Contains("SQL30082N") Then
                        Return DbExecuteStatus.LoginNotFound
                    End If
                    If message.Contains("SQL0119N") Then ' Column name 'name' is not valid
                        Return DbExecuteStatus.SqlError
                    End If
                    If message.Contains("SQL0803N") Then ' Duplicate values cannot be inserted into a unique index
                        Return DbExecuteStatus.PrimaryKeyViolation
                    End If

                Case DbProviderType.DB2OleDbMS
                    Select Case CInt(errorCode)
                        Case -1000
                            Return DbExecuteStatus.LoginNotFound
                        Case -360
                            Return DbExecuteStatus.DatabaseNotFound
                        Case 10057
                            Return DbExecuteStatus.ServerNotFound
                    End Select

                Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc, DbProviderType.MySqlOdbcDataDirect
                    Select Case CInt(errorCode)
                        Case 2017, 2005
                            Return DbExecuteStatus.ServerNotFound

                        Case 1042
                            Return DbExecuteStatus.ServerNotFound

                        Case 1044, 1049
                            Return DbExecuteStatus.DatabaseNotFound

                        Case 1045
                            Return DbExecuteStatus.LoginNotFound

                        Case 1062
                            Return DbExecuteStatus.PrimaryKeyViolation
                    End Select

                ' For NuoDB, -13 is split by message: text starting "requested access to" and
                ' ending "is denied" is a permission problem, any other -13 is a login failure.
                ' Code 0, the value ProcessException leaves when no Code object exists, is
                ' resolved only by message prefix.
                Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                    Select Case CInt(errorCode)
                        Case -50, -49, -41, -4, -2, -1
                            Return DbExecuteStatus.SqlError
                        Case -13
                            If message.StartsWith("requested access to", StringComparison.Ordinal) AndAlso
                               message.EndsWith("is denied", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.NoPermission
                            End If
                            Return DbExecuteStatus.LoginNotFound
                        Case -27
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case 0
                            If message.StartsWith("Authentication failed for database", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.LoginNotFound
                            End If
                            If message.StartsWith("No such database:", StringComparison.Ordinal) Then
                                Return DbExecuteStatus.DatabaseNotFound
                            End If
                    End Select

                Case DbProviderType.PostgreSqlNet, DbProviderType.PostgreSqlOdbc, DbProviderType.PostgreSqlOdbcDataDirect
                    ' PostgreSQL codes are SQLSTATE strings, so CStr is used; a Nothing code
                    ' matches no case and falls to the message check.
                    Select Case CStr(errorCode)
                        Case "42P13", "42601"
                            Return DbExecuteStatus.SqlError
                            ' ERROR [42601] ERROR: syntax error at or near "$"
                            ' ERROR [42P13] ERROR: default for parameter @day requires compile-time constant

                        Case "28P01"
                            Return DbExecuteStatus.LoginNotFound
                            ' ERROR [28P01] FATAL: authentication failed for user "1"

                        Case "3D000"
                            Return DbExecuteStatus.DatabaseNotFound
                            ' ERROR [3D000] FATAL: database "Access" does not exist
                        Case "23505"
                            Return DbExecuteStatus.PrimaryKeyViolation
                            ' ERROR [23505] ERROR: duplicate key value violates unique constraint "t104_pkey"
                        Case "01007"
                            Return DbExecuteStatus.NoPermission
                            ' [01007] ERROR: permission denied to create database
                    End Select
                    ' Connection failures may arrive without a SQLSTATE, so the message prefix is
                    ' the remaining way to detect an unreachable server.
                    If message.StartsWith("Failed to establish a connection to", StringComparison.Ordinal) Then ' System.Net.Sockets.SocketException
                        Return DbExecuteStatus.ServerNotFound
                    End If

                Case DbProviderType.SQLiteNet, DbProviderType.SQLiteOleDb, DbProviderType.SQLiteOdbc
                    ' https://www.sqlite.org/c3ref/errcode.html
                    Select Case CStr(errorCode)
                        ' The code is compared as a string, so both numeric SQLite result codes
                        ' and the "3D000" state land in the same Select.
                        Case "14", "3D000"
                            Return DbExecuteStatus.DatabaseNotFound
                            ' Unable to open database file
                        Case "26"
                            Return DbExecuteStatus.EncryptionNotSupported
                            ' ERROR [HY000] file is encrypted or is not a database
                        Case "19"
                            Return DbExecuteStatus.PrimaryKeyViolation
                        Case "1"
                            Return DbExecuteStatus.SqlError
                            ' 1 = SQLITE_ERROR

                    End Select
                    If message.StartsWith("Failed to establish a connection to", StringComparison.Ordinal) Then ' System.Net.Sockets.SocketException
                        Return DbExecuteStatus.ServerNotFound
                    End If

                Case DbProviderType.SnowflakeNet, DbProviderType.SnowflakeOdbc
                    ' Snowflake message prefixes are checked before the numeric code, so an "ERROR
                    ' [HY000]" text reports ServerNotFound even when the code is 31 or 32.
                    If message.StartsWith("ERROR [HY000]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.ServerNotFound
                    End If
                    If message.StartsWith("ERROR [28000]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.LoginNotFound
                        ' ERROR [28000] Incorrect username or password was specified.
                    End If
                    If message.StartsWith("ERROR [22000]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.SqlError
                        ' column "name" does not exist
                    End If
                    If CInt(errorCode) = 3 Then
                        Return DbExecuteStatus.ServerNotFound
                        ' Unable to connect to the Snowflake server and the max retry count has been reached. Ensure the server address and your network connection are valid.
                    End If
                    If CInt(errorCode) = 31 OrElse CInt(errorCode) = 32 Then
                        Return DbExecuteStatus.LoginNotFound ' wrong password
                        ' ERROR[HY000] Incorrect username or password was specified.
                    End If

                Case DbProviderType.VfpOleDb, DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                    ' Both driver-manager prefixes mean the ODBC driver is unavailable; anything
                    ' else from these file providers is SqlError, even while opening.
                    If message.StartsWith("ERROR [IM002]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.ProviderNotInstalled
                        ' [IM002][Microsoft][ODBC Driver Manager] Data source name not found and no default driver specified
                    End If
                    If message.StartsWith("ERROR [IM014]", StringComparison.Ordinal) Then
                        Return DbExecuteStatus.ProviderNotInstalled
                        ' [IM014][Microsoft][ODBC Driver Manager] The specified DSN contains an architecture mismatch between the Driver and Application.
                    End If

                    Return DbExecuteStatus.SqlError

                Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
                    ' Two codes both mean DatabaseNotFound; unmatched Excel codes return SqlError
                    ' directly, so the final connection-opening rule never applies to this family.
                    Select Case CInt(errorCode)
                        Case -65668075
                            Return DbExecuteStatus.EmptyConnectionString
                        Case -1305
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -1023
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -3035
                            Return DbExecuteStatus.NoPermission
                        Case 63
                            Return DbExecuteStatus.EncryptionNotSupported
                    End Select
                    Return DbExecuteStatus.SqlError

                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                    Select Case CInt(errorCode)
                        Case -65668075
                            Return DbExecuteStatus.EmptyConnectionString
                        Case -1305
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -1023
                            Return DbExecuteStatus.DatabaseNotFound
                        Case -3010, -2147217904
                            Return DbExecuteStatus.SqlError
                    End Select
                    ' The CSV family also checks the message for the driver-manager "[IM002]" tag
                    ' before defaulting to SqlError; that tag is treated as a bad connection
                    ' string.
                    If message.IndexOf("[IM002]") >= 0 Then
                        Return DbExecuteStatus.BadConnectionString
                    End If
                    Return DbExecuteStatus.SqlError

                Case Else
                    ' Any DbProviderType without a branch throws instead of guessing a status, so
                    ' a newly added provider type must be given a case here.
                    Throw New NotImplementedException(String.Format(System.Globalization.CultureInfo.InvariantCulture, "GetExecuteStatus: unknown provider type '{0}'", providerType.ToString()))
            End Select

            ' Reached only by families that did not return: an unmatched code counts as a
            ' connection-string problem while opening and as a statement error otherwise.
            If IsConnectionOpening Then
                Return DbExecuteStatus.BadConnectionString
            Else
                Return DbExecuteStatus.SqlError
            End If

        End Function

        ''' <summary>
        ''' Decides from the exception alone whether a duplicate key caused it, keyed by
        ''' DbServerType rather than provider; any unrecognized server type or exception gives
        ''' False.
        ''' </summary>
        Friend Shared Function IsPrimaryKeyViolation(ex As System.Exception,
                                                 serverType As DbServerType) As Boolean

            ' Conversion exceptions never carry a database error code, so they are rejected before
            ' any late-bound property is read.
            If TypeOf ex Is System.OverflowException Then Return False
            If TypeOf ex Is System.FormatException Then Return False
            If TypeOf ex Is System.InvalidCastException Then Return False

            ' The simple type name selects how the code is read, as in ProcessException, without
            ' referencing provider assemblies.
            Dim exType = ex.GetType().Name
            Dim errNumber As Integer

            Select Case serverType

                Case DbServerType.SqlServer
                    Try
                        If exType = "OdbcException" Then
                            ' ODBC exceptions from SQL Server are matched by finding "2627" in the
                            ' message text; IndexOf must be above 0, and a Nothing message yields
                            ' Nothing, which the Return turns into False.
                            Return (ex.Message?.IndexOf("2627") > 0)

                        ElseIf exType = "SqlTypeException" Then
                        Else
                            ' Every other exception type must expose Number; a missing property
                            ' ends in the handlers below. SqlTypeException skips the read, so
                            ' errNumber stays 0 and the result is False.
                            errNumber = CInt(CallByName(ex, "Number", CallType.Get))
                        End If
                    Catch exp As ArgumentException
                        Return False
                    Catch exp As MissingMemberException
                        Return False
                    End Try
                    ' Only the SQL Server duplicate-key code 2627 counts; other numbers fall
                    ' through to the final Return False.
                    If errNumber = 2627 Then    ' ex.Number
                        Return True
                    End If

                Case DbServerType.SqlServerCE
                    Try
                        ' SQL Server Compact exposes its code as NativeError; 25016 is the same
                        ' code GetExecuteStatus maps to PrimaryKeyViolation.
                        errNumber = CInt(CallByName(ex, "NativeError", CallType.Get))
                    Catch exp As ArgumentException
                        Return False
                    Catch exp As MissingMemberException
                        Return False
                    End Try
                    If errNumber = 25016 Then
                        Return True
                    End If

                Case DbServerType.Oracle
                    ' Matching is case-insensitive on the text "ORA-00001:" anywhere in the
                    ' message; a Nothing message just falls through to False.
                    If ex.Message Is Nothing Then
                    ElseIf ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If

                ' The DB2 token must be surrounded by spaces, so "SQL0803N" at the very start or
                ' end of the message is not matched.
                Case DbServerType.DB2
                    If ex.Message Is Nothing Then
                    ElseIf ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If

                Case DbServerType.MySQL
                    Try
                        errNumber = CInt(CallByName(ex, "Number", CallType.Get))
                    Catch exp As ArgumentException
                        Return False
                    Catch exp As MissingMemberException
                        Return False
                    End Try
                    If errNumber = 1062 Then
                        Return True
                    End If

                Case DbServerType.NuoDB
                    If exType = "NuoDbSqlException" Then
                        ' NuoDB is tried first by code -27, read through the nested Code object,
                        ' and then by message text, so either one alone is enough to return True.
                        Dim codeException = CallByName(ex, "Code", CallType.Get)
                        Dim errorCode As Integer
                        If codeException IsNot Nothing Then
                            errorCode = CInt(CallByName(codeException, "Code", CallType.Get))
                        End If
                        If errorCode = -27 Then
                            Return True
                        End If
                    End If
                    If ex.Message Is Nothing Then
                    ElseIf ex.Message.IndexOf("duplicate value in unique index ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return True
                    End If

                Case DbServerType.PostgreSQL
                    ' Npgsql exposes the SQLSTATE through Code and PostgresException through
                    ' SqlState; both are compared to "23505", and a missing property gives False.
                    If exType = "NpgsqlException" Then
                        Dim errorCode As String
                        Try
                            errorCode = CStr(CallByName(ex, "Code", CallType.Get))
                        Catch exp As MissingMemberException
                            Return False
                        End Try
                        If errorCode = "23505" Then
                            Return True
                        End If
                    ElseIf exType = "PostgresException" Then
                        Dim errorCode As Object = Nothing
                        Dim errorProperty = ex.GetType().GetProperty("SqlState")
                        If errorProperty IsNot Nothing Then
                            errorCode = errorProperty.GetValue(ex, New Object() {})
                        End If
                        If errorCode IsNot Nothing Then
                            If CStr(errorCode) = "23505" Then
                                Return True
                            End If
                        End If
                    End If

                Case Else
            End Select

            ' Reached by every case that did not return True, including server types without a
            ' branch.
            Return False

        End Function

    End Class

End Namespace
