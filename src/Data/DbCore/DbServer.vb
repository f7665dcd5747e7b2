' Describes each supported database type as a DbServer instance that holds its SQL dialect:
' identifier quoting, parameter syntax, SELECT/INSERT/UPDATE/DELETE templates, script terminators
' and which connection features apply. GetServer builds one instance per DbServerType on first
' request and caches it, so every caller shares the same object and any property change on it. The
' constructor sets defaults, and the settable properties can be changed afterwards. Shared helpers
' split and unquote names like db.schema.name and classify provider exceptions. Instance methods
' combine those helpers with the current formats to build object names and SELECT text.
#If TARGET_DB <> "MSACCESS" Then

Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Data.DbCore
Friend Class DbServer

    ' Supported Databases
    Private Shared ReadOnly Servers(17) As DbServer
    Private Shared ReadOnly GetServerLock As New Object
    ''' <summary>
    ''' The constructor looks up a display name here by the enum's integer value, so the order must
    ''' follow DbServerType and every enum value must have an entry.
    ''' </summary>
    Private Shared ReadOnly ServerTypeNames As String() = {
        "NotInitialized", "Unknown", "SqlServer", "PostgreSQL", "MySQL", "Oracle", "DB2", "NuoDB",
        "Snowflake", "SqlServerCE", "SQLite", "OData", "DBGate", "Text", "DBF", "FoxPro", "Excel", "CSV"
    }

    ''' <summary>
    ''' These three regexes are built and compiled once and shared by all instances;
    ''' SqlParameterRegex points at one of them by default.
    ''' </summary>
    Friend Shared ReadOnly SqlServerParameterRegex As New Regex(SqlServerParameterPattern, RegexOptions.Compiled)
    Friend Shared ReadOnly OracleParameterRegex As New Regex(OracleParameterPattern, RegexOptions.Compiled)
    Friend Shared ReadOnly UrlParameterRegex As New Regex(UrlParameterPattern, RegexOptions.Compiled)

    ''' <summary>
    ''' Double-checked lookup: the first read skips the lock when the instance already exists, and
    ''' the second read inside the lock stops two threads from each building one. A value outside 0
    ''' to 17 fails on the array index before anything is built.
    ''' </summary>
    Friend Shared Function GetServer(serverType As DbServerType) As DbServer
        Dim serverInstance = Servers(CInt(serverType))
        If Not serverInstance Is Nothing Then Return serverInstance
        SyncLock GetServerLock
            serverInstance = Servers(CInt(serverType))
            If serverInstance Is Nothing Then
                Select Case serverType
                    Case DbServerType.SqlServer
                        serverInstance = New DbServerSqlServer
                    Case DbServerType.SqlServerCE
                        serverInstance = New DbServerSqlServerCE
                    Case DbServerType.Oracle
                        serverInstance = New DbServerOracle
                    Case DbServerType.DB2
                        serverInstance = New DbServerDB2
                    Case DbServerType.MySQL
                        serverInstance = New DbServerMySQL
                    Case DbServerType.NuoDB
                        serverInstance = New DbServerNuoDB
                    Case DbServerType.PostgreSQL
                        serverInstance = New DbServerPostgreSQL
                    Case DbServerType.SQLite
                        serverInstance = New DbServerSQLite
                    Case DbServerType.Snowflake
                        serverInstance = New DbServerSnowflake
                    Case DbServerType.DBF
                        serverInstance = New DbServerDbf(serverType)
                    Case DbServerType.FoxPro
                        serverInstance = New DbServerFoxPro
                    Case DbServerType.Excel
                        serverInstance = New DbServerExcel
                    Case DbServerType.CSV
                        serverInstance = New DbServerCsv
                    Case DbServerType.OData
                        serverInstance = New DbServerOData
                    Case DbServerType.Text
                        serverInstance = New DbServerText
                    ' Any other type, including DBGate, Unknown and NotInitialized, gets a
                    ' DbServerUnknown that keeps the requested type, so ServerType and
                    ' ServerTypeName still report it.
                    Case Else
                        serverInstance = New DbServerUnknown(serverType)
                End Select
                ' The slot is stored only after construction completes, so the unlocked read never
                ' sees a half-built instance.
                Servers(CInt(serverType)) = serverInstance
            End If
            Return serverInstance
        End SyncLock
    End Function

    Public ReadOnly Property ServerType As DbServerType
    Public ReadOnly Property ServerTypeName As String

    ''' <summary>
    ''' Defaults suit a generic SQL server with ANSI double-quote quoting, @-prefixed parameters,
    ''' ';' batches and standard DML templates. Formats left as Nothing, such as SelectTopFormat and
    ''' ExecuteProcedureFormat, have no default here and must be assigned before the methods that
    ''' format with them are used.
    ''' </summary>
    Friend Sub New(ByVal serverType As DbServerType)
        IsSchemaRequired = True
        IsSchemaSupported = True
        _ServerType = serverType
        _ServerTypeName = ServerTypeNames(CInt(serverType))
        DefaultProvider = Nothing
        PortDelimiter = Nothing
        IsServerSupported = True
        IsServerRequired = True
        IsServerNameCaseSensitive = False
        IsDatabaseSupported = True
        IsDatabaseDiscoverable = False
        IsIntegratedSecuritySupported = True
        IsIntegratedSecurityByDefault = True
        IsUserNameSupported = True
        IsPasswordSupported = True
        IsPasswordRequired = True
        IsCommandTimeoutSupported = True
        IsFolderAsDatabase = False
        IsFileNameSupported = False
        FileNameFilter = String.Empty
        IsSqlDB = True
        IsStoredProcedureSupported = True
        IsTransactionSupported = True
        IsMultiCommandsSupported = False
        IsFrameworkSupported = True
        IsQueryListSupported = True
        IsSavingChangesSupported = True
        IsSchemaRequired = True
        IsSchemaSupported = True

        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False
        DelimitedChar = ChrW(&H22)
        ObjectNameFormat = Formats.AnsiColumnName
        ColumnNameFormat = Formats.AnsiColumnName
        ParameterNameFormat = Nothing
        CodeParameterFormat = Nothing
        ' {0} receives a parameter index, so the default command parameter names come out as @P1,
        ' @P2 and so on.
        CommandParameterNameFormat = "@P{0}"
        StringValueFormat = Formats.FormatAsString

        SqlParameterPattern = SqlServerParameterPattern
        SqlParameterRegex = SqlServerParameterRegex
        ScriptGroupTerminator = String.Empty
        ScriptBatchTerminator = ";"
        ScriptPrintCommand = "-- print"
        ExecuteProcedureFormat = Nothing
        ' The doubled braces are escapes for String.Format, so the output reads as {CALL
        ' name(args)}.
        OdbcExecuteProcedureFormat = "{{CALL {0}({1})}}"
        OdbcExecuteEmptyProcedureFormat = "{{CALL {0}()}}"
        SelectFormat = AnsiSelectFormat
        SelectTopFormat = Nothing
        SelectFieldValues = Nothing
        InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2})"
        UpdateRowFormat = "UPDATE {0} SET {1} WHERE {2}"
        DeleteRowFormat = "DELETE FROM {0} WHERE {1}"
        InsertIdentityOnFormat = Nothing
        InsertIdentityOffFormat = Nothing
        ' The escape sequence is the SQL line-comment marker followed by text, with {0} as the
        ' record count and a CRLF at the end.
        PrintTotalFormat = "-- print Processed {0} total records;" & vbCrLf
        GetDatabaseName = Nothing
        GetDatabases = Nothing

        InformationSchemaObjectParameters = Nothing
        InformationSchemaObjectParameterFormatString = Nothing

        DataTypeNameInt64 = "bigint"
        DataTypeNameDouble = "double"
        DataTypeNameDecimal = "decimal"
    End Sub

    Friend Shared Property LocalIanaTimeZone As String

    Public Property Name As String
    Public Property DefaultProvider As String
    Public Property PortDelimiter As String
    Public Property IsServerSupported As Boolean
    Public Property IsServerRequired As Boolean
    Public Property IsServerNameCaseSensitive As Boolean
    Public Property IsDatabaseSupported As Boolean
    Public Property IsDatabaseDiscoverable As Boolean
    Public Property IsIntegratedSecuritySupported As Boolean
    Public Property IsIntegratedSecurityByDefault As Boolean
    Public Property IsUserNameSupported As Boolean
    Public Property IsPasswordSupported As Boolean
    Public Property IsPasswordRequired As Boolean
    Public Property IsCommandTimeoutSupported As Boolean
    Public Property IsFolderAsDatabase As Boolean
    Public Property IsFileNameSupported As Boolean
    Public Property FileNameFilter As String
    Public Property IsSqlDB As Boolean               ' SQL Server | OLE DB | ODBC
    Public Property IsStoredProcedureSupported As Boolean
    Public Property IsTransactionSupported As Boolean
    Public Property IsMultiCommandsSupported As Boolean
    Public Property IsFrameworkSupported As Boolean
    Public Property IsQueryListSupported As Boolean
    Public Property IsSavingChangesSupported As Boolean

    Public Property IsSchemaRequired As Boolean
    Public Property IsSchemaSupported As Boolean

    Public Property IsDatabaseObjectInUppercase As Boolean
    Public Property IsDatabaseObjectInLowercase As Boolean
    Public Property IsColumnNameInUppercase As Boolean
    Public Property IsColumnNameInLowercase As Boolean
    Public Property DelimitedChar As Char
    Public Property ObjectNameFormat As String
    Public Property ColumnNameFormat As String
    Public Property ParameterNameFormat As String
    Public Property CodeParameterFormat As String
    Public Property CommandParameterNameFormat As String
    Public Property StringValueFormat As String

    Friend Const CRLF As String = vbCrLf
    Friend Const SqlServerParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>@(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?:[^=\w]|$)"
    ''' <summary>
    ''' Same rules as the SQL Server pattern, but the marker is ':' instead of '@'.
    ''' </summary>
    Friend Const OracleParameterPattern As String = "(?:[ (,>+-/*<=\r\n\t]|^)(?<d>:(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*))(?:[^=\w]|$)"
    ''' <summary>
    ''' Matches {name} or {name = value} with optional spaces around '='. The value stops at '}' or
    ''' at a line break, so "{top=10}" gives name "top" and value "10".
    ''' </summary>
    Friend Const UrlParameterPattern As String = "(?<d>{(?<name>[\p{Ll}\p{Lu}_$][\p{Ll}\p{Lu}\p{Nd}_$]*)(?: *= *(?<value>[^}\r\n]*))?})"
    Public Property SqlParameterPattern As String
    Public Property SqlParameterRegex As Regex

    Public Function GetSessionPreamble() As String
        Return GetSessionPreamble(Nothing)
    End Function

    ''' <summary>
    ''' The base class has no session setup to send and returns Nothing; the overload without a time
    ''' zone passes Nothing.
    ''' </summary>
    Public Overridable Function GetSessionPreamble(timeZone As String) As String
        Return Nothing
    End Function

    Public Property ScriptGroupTerminator As String
    Public Property ScriptBatchTerminator As String
    Public Property ScriptPrintCommand As String
    Public Property SelectFunctionFormat As String
    Public Property ExecuteProcedureFormat As String
    Public Property OdbcExecuteProcedureFormat As String
    Public Property OdbcExecuteEmptyProcedureFormat As String

    ''' <summary>
    ''' Keys are compared case-insensitively and take the form objectType or
    ''' objectType_providerType, which ExecuteFormat checks in that order of specificity.
    ''' </summary>
    Private Protected ReadOnly Property ExecuteFormats As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Resolution order: the provider-specific key, then the plain object type, then
    ''' ExecuteProcedureFormat. For example, objectType "FUNCTION" first tries "FUNCTION_" plus the
    ''' provider enum name. A Nothing objectType concatenates as empty text, so only the "_provider"
    ''' key is tried before the fallback.
    ''' </summary>
    Public Function ExecuteFormat(objectType As String, providerType As DbProviderClassType) As String
        Dim sFormatString As String = Nothing
        If _ExecuteFormats.TryGetValue(objectType & "_" & providerType.ToString, sFormatString) Then
            Return sFormatString
        End If
        If Not String.IsNullOrEmpty(objectType) AndAlso _ExecuteFormats.TryGetValue(objectType, sFormatString) Then
            Return sFormatString
        End If
        Return ExecuteProcedureFormat
    End Function

    Friend Const AnsiCallFormat = "CALL {0}({1})"
    ''' <summary>
    ''' Placeholders are {0} fields, {1} table, {2} where/group, {3} order by, {4} top and {5} skip.
    ''' No spaces surround FROM because GetSelectCommandText pads the fields and table with their
    ''' own delimiters.
    ''' </summary>
    Friend Const AnsiSelectFormat = "SELECT{0}FROM{1}{2}{3}"
    Friend Const AnsiSelectTopFormat = "SELECT{0}FROM{1}{2}{3} LIMIT {4}"
    Friend Const AnsiSelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} LIMIT {4} OFFSET {5}"
    Public Property SelectFormat As String
    Public Property SelectTopFormat As String
    Public Property SelectTopSkipFormat As String
    Public Property ExpandFromTopSkipFormat As String
    Public Property OrderByNullFirst As String
    Public Property SelectFieldValues As String
    Friend Property SelectIdentity As String
    Friend Property SelectRowNumberFormat As String

    Public Property InsertRowFormat As String
    Public Property UpdateRowFormat As String
    Public Property DeleteRowFormat As String
    Public Property InsertIdentityOnFormat As String
    Public Property InsertIdentityOffFormat As String
    Public Property InsertReturnRowFormat As String
    Public ReadOnly Property HasInsertReturn As Boolean
        Get
            Return Not String.IsNullOrEmpty(InsertReturnRowFormat)
        End Get
    End Property

    Public Property PrintTotalFormat As String
    ''' <summary>
    ''' A command that is empty or already ends in CR or LF is returned unchanged. One ending in ';'
    ''' gets only a newline, and any other gets ";" plus a newline, so "SELECT 1" becomes "SELECT
    ''' 1;" followed by Environment.NewLine.
    ''' </summary>
    Public Shared Function FormatBatchCommand(ByVal command As String) As String
        If String.IsNullOrEmpty(command) Then Return command
        Select Case command(command.Length() - 1)
            Case Chr(10), Chr(13)
                Return command
            Case ";"c
                Return command & Environment.NewLine
        End Select
        Return command & ";" & Environment.NewLine
    End Function

    Public Property DataTypeNameInt64 As String
    Public Property DataTypeNameDouble As String
    Public Property DataTypeNameDecimal As String

    Public Property GetDatabaseName As String
    Public Property GetDatabases As String
    Public Property InformationSchemaObjectParameters As String
    Public Property InformationSchemaObjectParameterFormatString As String

    Friend Function GetInformationSchemaObjectParameters(schema As String, name As String, parameterNames As IList(Of String)) As String
        If parameterNames.Count = 0 Then Return Nothing
        Dim result As New StringBuilder
        result.Append("("c)
        For i As Integer = 0 To parameterNames.Count - 1
            If i <> 0 Then
                result.AppendLine()
                result.Append("UNION ALL ")
            End If
            result.Append("SELECT")
            result.AppendFormat(CultureInfo.InvariantCulture, InformationSchemaObjectParameterFormatString,
                                schema, name, i + 1, parameterNames(i).Replace("@", String.Empty), "variant")
            ' Oracle and DB2 do not accept a SELECT without FROM, so each row gets the one-row
            ' system table those servers provide.
            Select Case _ServerType
                Case DbServerType.Oracle
                    result.Append(" FROM DUAL")
                Case DbServerType.DB2
                    result.Append(" FROM SYSIBM.SYSDUMMY1")
            End Select
            result.AppendLine()
        Next
        result.Append(")"c)
        Return result.ToString
    End Function

    ' ugly way to parse parameter lists, avoiding all the potential traps
    ' -----------------------------------------------------------------------------------------------------------------

    Friend Delegate Function ParamListParserDelegate(schema As String, name As String, paramList As String) As String
    ''' <summary>
    ''' Set from outside this class per server; while it stays Nothing, ParamListParser returns
    ''' Nothing.
    ''' </summary>
    Friend _ParamListParser As ParamListParserDelegate

    Friend Function ParamListParser(schema As String, name As String, paramList As String) As String
        If _ParamListParser Is Nothing Then Return Nothing
        Return _ParamListParser(schema, name, paramList)
    End Function

    ' -----------------------------------------------------------------------------------------------------------------

    Private ReadOnly _ReadOnlySchemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SYS", "SYSTEM", "INFORMATION_SCHEMA", "db_owner", "IBMSYS", "SYSCAT", "mysql"
    }
    ''' <summary>
    ''' Returns the live case-insensitive set rather than a copy. Because GetServer shares
    ''' instances, anything added through it applies to every user of this server type.
    ''' </summary>
    Public ReadOnly Property ReadOnlySchemas As ISet(Of String)
        Get
            Return _ReadOnlySchemas
        End Get
    End Property

    ''' <summary>
    ''' True for every type except Unknown and NotInitialized, so file, OData and Text servers count
    ''' as savable.
    ''' </summary>
    Public ReadOnly Property IsSaveToDB As Boolean
        Get
            Return _ServerType <> DbServerType.Unknown AndAlso _ServerType <> DbServerType.NotInitialized
        End Get
    End Property

    Public ReadOnly Property IsOData As Boolean
        Get
            Return ServerType = DbServerType.OData
        End Get
    End Property

    Public ReadOnly Property IsText As Boolean
        Get
            Return ServerType = DbServerType.Text
        End Get
    End Property

    ''' <summary>
    ''' The two Case lists are kept apart, but both return True, so the SQL servers and the DBF,
    ''' FoxPro, Excel and CSV types all use the database wizard.
    ''' </summary>
    Public ReadOnly Property UseDatabaseConnectionWizard As Boolean
        Get
            Select Case ServerType
                Case DbServerType.SqlServer, DbServerType.PostgreSQL, DbServerType.MySQL, DbServerType.Oracle,
                    DbServerType.DB2, DbServerType.NuoDB, DbServerType.Snowflake, DbServerType.SqlServerCE, DbServerType.SQLite
                    Return True
                Case DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel, DbServerType.CSV
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property UseWebConnectionWizard As Boolean
        Get
            Select Case ServerType
                Case DbServerType.OData
                    Return True
            End Select
            Return False
        End Get
    End Property

#Disable Warning CA1303 ' Do not pass literals as localized parameters
    ''' <summary>
    ''' Only Text returns True; the DBF group is listed but returns False, like any unlisted type.
    ''' </summary>
    Public ReadOnly Property UseFileConnectionWizard As Boolean
        Get
            Select Case ServerType
                Case DbServerType.Text
                    Return True
                Case DbServerType.DBF, DbServerType.FoxPro, DbServerType.Excel, DbServerType.CSV
                    Return False
            End Select
            Return False
        End Get
    End Property
#Enable Warning CA1303 ' Do not pass literals as localized parameters

    Public Function GetCanonicColumnName(name As String) As String
        Return GetCanonicColumnName(name, ColumnNameFormat)
    End Function

    ''' <summary>
    ''' The last character of the format is taken as the closing quote and doubled inside the name
    ''' before formatting, so "[{0}]" with "a]b" gives "[a]]b]". A format ending in '}', such as
    ''' "{0}", means no quoting, and the name comes back unchanged, as it does for an empty name or
    ''' format.
    ''' </summary>
    Public Shared Function GetCanonicColumnName(name As String, columnNameFormat As String) As String
        If String.IsNullOrEmpty(name) OrElse String.IsNullOrEmpty(columnNameFormat) Then Return name
        Dim closeDelimiter As String = columnNameFormat(columnNameFormat.Length - 1)
        If closeDelimiter = "}" Then Return name
        Return String.Format(CultureInfo.InvariantCulture, columnNameFormat, name.Replace(closeDelimiter, closeDelimiter & closeDelimiter))
    End Function

    ' -----------------------------------------------------------------------------------------------------------------

    Private Shared Function IsNameUserFriendly(name As String) As Boolean
        ' An empty part counts as friendly; only a '.' inside the part forces quoting.
        If String.IsNullOrEmpty(name) Then Return True
        Return name.IndexOfAny({"."c}) < 0
    End Function

#Disable Warning IDE0020 ' Simplify query notation
    ''' <summary>
    ''' Brackets are stripped first. The result is quoted only when schemas are supported and a part
    ''' contains a dot that would otherwise be read as a separator. Schema "dbo" with name "Orders"
    ''' gives dbo.Orders, while name "Order.Items" goes through GetCanonicObjectInternal. An empty
    ''' name returns Nothing even if a schema is given.
    ''' </summary>
    Public Function GetQueryObject(schema As String, name As String) As String
        If String.IsNullOrEmpty(name) Then Return Nothing
        schema = RemoveNameBrackets(schema)
        name = RemoveNameBrackets(name)
        If IsSchemaSupported AndAlso (Not IsNameUserFriendly(name) OrElse Not IsNameUserFriendly(schema)) Then
            Return GetCanonicObjectInternal(schema, name)
        ElseIf String.IsNullOrEmpty(schema) Then
            Return name
        Else
            Return schema & "." & name
        End If
    End Function
#Enable Warning IDE0020 ' Simplify query notation

    ''' <summary>
    ''' Without schema support the whole text, dots included, is one name. Otherwise
    ''' ParseQueryObject splits it, and the database part, if any, is dropped because the two-output
    ''' overload discards it.
    ''' </summary>
    Public Function [GetCanonicObject](ByVal objectName As String) As String
        If String.IsNullOrEmpty(objectName) Then Return Nothing
        If Not IsSchemaSupported Then
            Return GetCanonicObjectInternal(Nothing, RemoveNameBrackets(objectName))
        End If
        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(objectName, schema, name)
        Return GetCanonicObjectInternal(schema, name)
    End Function

    Public Function [GetCanonicObject](ByVal schema As String, ByVal name As String) As String
        If schema Is Nothing AndAlso name Is Nothing Then Return Nothing
        schema = RemoveNameBrackets(schema)
        name = RemoveNameBrackets(name)
        Return GetCanonicObjectInternal(schema, name)
    End Function

    ''' <summary>
    ''' Returns Nothing when ObjectNameFormat is Nothing. The closing quote is the last character of
    ''' the format, and in each part that closing quote is doubled unless the part is already
    ''' enclosed in the matching pair. Closers other than ']', '"' and '`' escape nothing. With the
    ''' ANSI format, schema s and name a"b give "s"."a""b".
    ''' </summary>
    Private Function GetCanonicObjectInternal(ByVal schema As String, ByVal name As String) As String
        If schema Is Nothing AndAlso name Is Nothing Then Return Nothing
        If ObjectNameFormat Is Nothing Then Return Nothing
        Dim closeDelimiter As String = ObjectNameFormat(ObjectNameFormat.Length - 1)
        Select Case closeDelimiter
            Case "]"
                If Not String.IsNullOrEmpty(schema) AndAlso
                    (Not schema.StartsWith("[", StringComparison.Ordinal) OrElse Not schema.EndsWith(closeDelimiter, StringComparison.Ordinal)) Then
                    schema = schema.Replace(closeDelimiter, closeDelimiter & closeDelimiter)
                End If
                If Not String.IsNullOrEmpty(name) AndAlso
                    (Not name.StartsWith("[", StringComparison.Ordinal) OrElse Not name.EndsWith(closeDelimiter, StringComparison.Ordinal)) Then
                    name = name.Replace(closeDelimiter, closeDelimiter & closeDelimiter)
                End If
            Case """", "`"
                If Not String.IsNullOrEmpty(schema) AndAlso
                    (Not schema.StartsWith(closeDelimiter, StringComparison.Ordinal) OrElse Not schema.EndsWith(closeDelimiter, StringComparison.Ordinal)) Then
                    schema = schema.Replace(closeDelimiter, closeDelimiter & closeDelimiter)
                End If
                If Not String.IsNullOrEmpty(name) AndAlso
                    (Not name.StartsWith(closeDelimiter, StringComparison.Ordinal) OrElse Not name.EndsWith(closeDelimiter, StringComparison.Ordinal)) Then
                    name = name.Replace(closeDelimiter, closeDelimiter & closeDelimiter)
                End If
        End Select
        If String.IsNullOrEmpty(schema) Then
            Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
        ElseIf Not IsSchemaSupported Then
            Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema & "." & name)
        Else
            Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." & String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
        End If
    End Function

    ''' <summary>
    ''' Unlike GetCanonicObjectInternal, this does no escaping, does not strip brackets and ignores
    ''' IsSchemaSupported; it only applies ObjectNameFormat to each non-empty part.
    ''' </summary>
    Friend Function QualifiedName(schema As String, name As String) As String
        If String.IsNullOrEmpty(schema) Then
            Return String.Format(CultureInfo.InvariantCulture, _ObjectNameFormat, name)
        End If
        Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." & String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
    End Function

    ''' <summary>
    ''' Removes one enclosing pair of [], `` or "" and un-doubles the escaped closer inside, so
    ''' "[a]]b]" becomes "a]b". Text of length 0 or 1 is returned as it is; without that guard a
    ''' lone quote would count as both the opening and the closing character.
    ''' </summary>
    Friend Shared Function RemoveNameBrackets(name As String) As String
        If String.IsNullOrEmpty(name) Then Return name
        If name.Length = 1 Then Return name
        If name.StartsWith("[", StringComparison.Ordinal) AndAlso name.EndsWith("]", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2).Replace("]]", "]")
        End If
        If name.StartsWith("`", StringComparison.Ordinal) AndAlso name.EndsWith("`", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2).Replace("``", "`")
        End If
        If name.StartsWith("""", StringComparison.Ordinal) AndAlso name.EndsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2).Replace("""""", """")
        End If
        Return name
    End Function

    ''' <summary>
    ''' Splits at the first separator, which is the closing quote plus '.' when the text starts
    ''' quoted, or a bare '.' otherwise. Outputs keep their quotes, so "[dbo].[T]" gives schema
    ''' "[dbo]" and name "[T]". Text in single quotes, with or without an N prefix, is kept whole as
    ''' the name.
    ''' </summary>
    Private Shared Sub SplitQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
        schema = Nothing
        name = Nothing
        If String.IsNullOrEmpty(queryObject) Then Exit Sub

        '### bypass string literals
        If queryObject.EndsWith("'", StringComparison.Ordinal) AndAlso (queryObject.StartsWith("'", StringComparison.Ordinal) OrElse queryObject.StartsWith("N'", StringComparison.OrdinalIgnoreCase)) Then
            name = queryObject
            Exit Sub
        End If

        Dim separator As String
        If queryObject.StartsWith("[", StringComparison.Ordinal) Then
            separator = "]."
        ElseIf queryObject.StartsWith("""", StringComparison.Ordinal) Then
            separator = """."
        ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
            separator = "`."
        Else
            ' A lone dot yields neither part, where the general rules below would give an empty
            ' name.
            If queryObject = "." Then Exit Sub
            separator = "."
        End If
        ' The search starts at separator length minus one: position 1 skips the opening quote for
        ' the two-character separators, and position 0 is used for the bare dot.
        Dim separatorAt As Int32 = queryObject.IndexOf(separator, separator.Length - 1, StringComparison.Ordinal)
        If separatorAt < 0 Then
            name = queryObject
        ElseIf separatorAt = 0 Then
            name = queryObject.Substring(separator.Length)
        ElseIf separatorAt + separator.Length = queryObject.Length Then
            schema = queryObject.Substring(0, separatorAt + separator.Length - 1)
        Else
            schema = queryObject.Substring(0, separatorAt + separator.Length - 1)
            name = queryObject.Substring(separatorAt + separator.Length)
        End If

        '### handle access special situation
        ' Microsoft.Jet.OLEDB.4.0 uses po#922337203685477580.70#codeseries.code?type=GSQLCMD
        ' Microsoft.ACE.OLEDB.12.0; uses [po#922337203685477580.70]#codeseries.code?type=GSQLCMD
        If Not String.IsNullOrEmpty(name) AndAlso Not "0123456789".IndexOf(name(0)) < 0 Then
            Dim intValue As Int32
            ' When the name starts with a digit and the whole input parses as an Int32 under
            ' NumberStyles.Float, which allows a decimal point, the split is undone and the whole
            ' input becomes the name.
            If Int32.TryParse(queryObject, NumberStyles.Float, CultureInfo.InvariantCulture, intValue) Then
                schema = Nothing
                name = queryObject
            End If
        End If

    End Sub

    Friend Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
        Dim database As String = Nothing
        ParseQueryObject(queryObject, database, schema, name)
    End Sub

    ' new ParseQueryObject
    Friend Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef database As String, ByRef schema As String, ByRef name As String)
        database = Nothing
        schema = Nothing
        name = Nothing
        If String.IsNullOrEmpty(queryObject) Then Exit Sub
        Dim item1 As String = Nothing
        Dim item2 As String = Nothing
        Dim item3 As String = Nothing
        SplitQueryObject(queryObject, item1, item2)
        If item1 Is Nothing OrElse item2 Is Nothing Then
            schema = RemoveNameBrackets(item1)
            name = RemoveNameBrackets(item2)
            Exit Sub
        End If
        ' item2 is passed ByVal as the input, so reusing it as an output does not disturb the text
        ' being split.
        SplitQueryObject(item2, item2, item3)
        If String.IsNullOrEmpty(item2) Then schema = RemoveNameBrackets(item1) Else database = RemoveNameBrackets(item1) : schema = RemoveNameBrackets(item2)
        name = RemoveNameBrackets(item3)
    End Sub

    ''' <summary>
    ''' Two servers are equal when their ServerType matches; two Nothing values are equal, and one
    ''' Nothing is not.
    ''' </summary>
    Public Shared Function Equals(objA As DbServer, objB As DbServer) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then Return True
        If objA Is Nothing OrElse objB Is Nothing Then Return False
        Return objA.ServerType = objB.ServerType
    End Function

    ''' <summary>
    ''' Orders by the DbServerType value, with Nothing sorting before any instance.
    ''' </summary>
    Public Shared Function Compare(objA As DbServer, objB As DbServer) As Integer
        If objA Is Nothing AndAlso objB Is Nothing Then Return 0
        If objA Is Nothing Then Return -1
        If objB Is Nothing Then Return 1
        If objA.ServerType < objB.ServerType Then Return -1
        If objA.ServerType > objB.ServerType Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Empty hook in the base class for registering data types.
    ''' </summary>
    Protected Overridable Sub RegisterDataTypes()
    End Sub

    ''' <summary>
    ''' newLine is CRLF when the table or fields contain a line feed after the first character,
    ''' otherwise a space, so multi-line input keeps clauses on their own lines. A top of Nothing or
    ''' 0 selects SelectFormat. Fields "a, b", table T and where "x=1" give "SELECT a, b FROM T
    ''' WHERE x=1".
    ''' </summary>
    Friend Function GetSelectCommandText(fields As String, ByVal table As String, ByVal whereClause As String, ByVal groupBy As String,
                                           ByVal orderBy As String, ByVal top As Int64?, ByVal skip As Int64?) As String
        If String.IsNullOrEmpty(table) Then Return Nothing
        If String.IsNullOrEmpty(fields) Then fields = "*"
        Dim newLine As String = If(table.IndexOf(ChrW(10)) > 0 OrElse fields.IndexOf(ChrW(10)) > 0, vbCrLf, " ")
        Dim useTop As Boolean = top.HasValue AndAlso top.Value <> 0
        ' Without a top limit, clauses only need a leading delimiter. With one, each clause is
        ' wrapped on both sides until an ORDER BY is present, after which later clauses get only a
        ' leading delimiter.
        Dim useWhere As Boolean = Not useTop

        If Not String.IsNullOrEmpty(orderBy) Then
            If useWhere Then
                AddStartDelimiter(orderBy, newLine)
            Else
                AddDelimiters(orderBy, newLine)
                ' start orderby ALWAYS on new line (orderby has priority on grouping)
                useWhere = True
            End If
            orderBy = newLine & "ORDER BY" & orderBy
        End If

        If Not String.IsNullOrEmpty(whereClause) Then
            If useWhere Then
                AddStartDelimiter(whereClause, newLine)
            Else
                AddDelimiters(whereClause, newLine)
            End If
            whereClause = newLine & "WHERE" & whereClause
        End If

        If Not String.IsNullOrEmpty(groupBy) Then
            If useWhere Then
                AddStartDelimiter(groupBy, newLine)
            Else
                AddDelimiters(groupBy, newLine)
            End If
            ' GROUP BY is appended to the WHERE text because the formats have no separate
            ' placeholder for it; both go into {2}.
            whereClause = whereClause & newLine & "GROUP BY" & groupBy
        End If

        AddStartDelimiter(table, newLine)
        AddDelimiters(fields, newLine)

        If Not useTop Then Return String.Format(CultureInfo.InvariantCulture, SelectFormat, fields, table, whereClause, orderBy)
        If Not skip.HasValue OrElse skip.Value = 0 Then Return String.Format(CultureInfo.InvariantCulture, SelectTopFormat, fields, table, whereClause, orderBy, top)
        ' {6} is skip plus top for formats that need an end row, so top 10 with skip 20 passes 10,
        ' 20 and 30; a skip of 0 or Nothing uses SelectTopFormat.
        Return String.Format(CultureInfo.InvariantCulture, SelectTopSkipFormat, fields, table, whereClause, orderBy, top, skip, skip + top)
    End Function

    ''' <summary>
    ''' Makes the value start and end with the delimiter, trimming trailing whitespace before adding
    ''' the closing one. With a space delimiter "x=1" becomes " x=1 ". A value that already has both
    ''' is left as it is, and empty input is untouched.
    ''' </summary>
    Private Shared Sub AddDelimiters(ByRef value As String, delimiter As String)
        If String.IsNullOrEmpty(value) Then Exit Sub
        Dim leadingDelimiter As Boolean = value.StartsWith(delimiter, StringComparison.Ordinal)
        Dim closingDelimiter As Boolean = value.EndsWith(delimiter, StringComparison.Ordinal)
        If leadingDelimiter AndAlso closingDelimiter Then
            ' nothing to do
        ElseIf Not leadingDelimiter AndAlso Not closingDelimiter Then
            value = delimiter & value.TrimEnd() & delimiter
        ElseIf Not leadingDelimiter Then
            value = delimiter & value
        Else
            value = value.TrimEnd() & delimiter
        End If
    End Sub

    ''' <summary>
    ''' Adds the delimiter only at the start, and only when it is missing; the end is left as given.
    ''' </summary>
    Private Shared Sub AddStartDelimiter(ByRef value As String, delimiter As String)
        If String.IsNullOrEmpty(value) Then Exit Sub
        Dim leadingDelimiter As Boolean = value.StartsWith(delimiter, StringComparison.Ordinal)
        If Not leadingDelimiter Then value = delimiter & value
    End Sub

    ''' <summary>
    ''' Argument order differs from the SELECT formats: {0} fields, {1} partition, {2} order by, {3}
    ''' from clause, {4} alias.
    ''' </summary>
    Friend Function GetExpandFromClause(fields As String, fromClause As String, orderBy As String, objectAlias As String, partition As String) As String
        Return String.Format(CultureInfo.InvariantCulture, ExpandFromTopSkipFormat, fields, partition, orderBy, fromClause, objectAlias)
    End Function

    ''' <summary>
    ''' Conversion exceptions and SqlTypeException never count. Npgsql and NuoDB exceptions are
    ''' recognized by type name whatever serverType is given; a NuoDB code that does not match falls
    ''' through to the per-server checks. Those checks read an error property by reflection or
    ''' search the message text.
    ''' </summary>
    Friend Shared Function IsPrimaryKeyViolation(ex As Exception, serverType As DbServerType) As Boolean
        If TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException Then
            Return False
        End If
        Dim exType As Type = ex.GetType()
        Dim errorCode As Object
        Select Case exType.Name
            Case "SqlTypeException"
                Return False
            Case "NpgsqlException"
                errorCode = CallByName(ex, "Code")
                If Object.Equals(errorCode, "23505") Then Return True
                Return False
            Case "NuoDbSqlException"
                errorCode = CallByName(ex, "Code")
                ' The NuoDB Code property holds an object whose own Code property carries the
                ' number, so it is read twice.
                If errorCode IsNot Nothing Then errorCode = CallByName(errorCode, "Code")
                If Object.Equals(errorCode, -27) Then Return True
        End Select
#Disable Warning CA1308 ' Normalize strings to uppercase
        Select Case serverType
            Case DbServerType.SqlServer
                errorCode = CallByName(ex, "Number")
                ' Object.Equals on boxed values also compares types, so a match needs the property
                ' to hold an Integer, not another numeric type.
                If Object.Equals(errorCode, 2627) Then Return True
            Case DbServerType.SqlServerCE
                errorCode = CallByName(ex, "NativeError")
                If Object.Equals(errorCode, 25016) Then Return True
            Case DbServerType.Oracle
                If Not ex.Message Is Nothing AndAlso ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Case DbServerType.DB2
                If Not ex.Message Is Nothing AndAlso ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Case DbServerType.MySQL
                errorCode = CallByName(ex, "Number")
                If Object.Equals(errorCode, 1062) Then Return True
            Case DbServerType.NuoDB
                If Not ex.Message Is Nothing AndAlso ex.Message.IndexOf("duplicate value in unique index ", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        End Select
#Enable Warning CA1308 ' Normalize strings to uppercase
        Return False
    End Function

    ''' <summary>
    ''' Reads a public instance property by name through reflection; when the property does not
    ''' exist, it returns Nothing, so the caller's comparison fails instead of throwing.
    ''' </summary>
    Private Shared Function CallByName(obj As Object, propertyName As String) As Object
        Dim objType As Type = obj.GetType
        Dim objProp As PropertyInfo = objType.GetProperty(propertyName)
        If objProp Is Nothing Then Return Nothing
        Return objProp.GetValue(obj)
    End Function

    ''' <summary>
    ''' DataTypes stays Nothing until this runs, so members that use DataTypes, such as
    ''' RegisterVariantDataType, must come after it.
    ''' </summary>
    Protected Sub CreateDataTypes()
        _DataTypes = New DbDataTypes(Me)
    End Sub

    Private _DataTypes As DbDataTypes
    Public ReadOnly Property DataTypes As DbDataTypes
        Get
            Return _DataTypes
        End Get
    End Property

#Disable Warning CA1303 ' Do not pass literals as localized parameters
    ''' <summary>
    ''' Adds a catch-all "Variant" type, cased to match the dictionary's lower- or uppercase flag,
    ''' unless "Variant" is already registered. "Edm.String" is added on every call, without that
    ''' check. Both use the column name format as their format info.
    ''' </summary>
    Protected Sub RegisterVariantDataType()
        Dim formatInfo As String = ColumnNameFormat
        Dim dataType = "Variant"
        If Not DataTypes.DataTypeDictionary.ContainsKey(dataType) Then
            If _DataTypes.IsDataTypeInLowercase Then dataType = dataType.ToLowerInvariant()
            If _DataTypes.IsDataTypeInUppercase Then dataType = dataType.ToUpperInvariant()
            DataTypes.AddDataType(dataType, DbExcelType.Object, DbTypeEx.Object, "{0}", formatInfo, True, "{0}", Nothing)
        End If
        DataTypes.AddDataType("Edm.String", DbExcelType.String, DbTypeEx.String, "{0}", formatInfo, True, "{0}", Nothing)
    End Sub
#Enable Warning CA1303 ' Do not pass literals as localized parameters

    ''' <summary>
    ''' The base returns the properties unchanged; subclasses override this to change the result.
    ''' </summary>
    Protected Friend Overridable Function GetSpecificDataTypes(provider As DbProvider, isExcel As Boolean, p As DbDataTypeProperties, dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, columnDefault As String) As DbDataTypeProperties
        ' only oledb schema table for access needs special data types
        Return p
    End Function

    ''' <summary>
    ''' Built on the first read for the nine SQL server types and kept. Every other type gets no
    ''' query object, so this stays Nothing and callers must check for it.
    ''' </summary>
    Friend ReadOnly Property Queries As IDbServerQueries
        Get
            If _Queries Is Nothing Then
                Select Case ServerType
                    Case DbServerType.SqlServer
                        _Queries = New DbServerQueriesSqlServer
                    Case DbServerType.SqlServerCE
                        _Queries = New DbServerQueriesSqlServerCE
                    Case DbServerType.SQLite
                        _Queries = New DbServerQueriesSQLite
                    Case DbServerType.Oracle
                        _Queries = New DbServerQueriesOracle
                    Case DbServerType.DB2
                        _Queries = New DbServerQueriesDB2
                    Case DbServerType.MySQL
                        _Queries = New DbServerQueriesMySql
                    Case DbServerType.NuoDB
                        _Queries = New DbServerQueriesNuoDB
                    Case DbServerType.PostgreSQL
                        _Queries = New DbServerQueriesPostgreSql
                    Case DbServerType.Snowflake
                        _Queries = New DbServerQueriesSnowflake
                    Case Else
                        ' do nothing
                End Select
            End If
            Return _Queries
        End Get
    End Property
    Friend _Queries As IDbServerQueries

    Friend Class Formats
        Public Const AnsiColumnName = """{0}"""
        Public Const MsSqlColumnName = "[{0}]"
        Public Const MySqlColumnName = "`{0}`"
        Public Const ColumnNameAsIs = "{0}"
        ''' <summary>
        ''' In the type name formats {0} is the type name, {1} the length, {2} the precision and {3}
        ''' the scale, so a format can skip arguments it does not use.
        ''' </summary>
        Public Const TypeName As String = "{0}"
        Public Const TypeNameWithLength As String = "{0}({1})"
        Public Const TypeNameWithPrecision As String = "{0}({2})"
        Public Const TypeNameWithPrecisionScale As String = "{0}({2},{3})"
        Public Const TypeNameWithScale As String = "{0}({3})"
        Public Const FormatAsIs As String = "{0}"
        Public Const FormatAsString As String = "'{0}'"
        Public Const FormatAsNString As String = "N'{0}'"
        Public Const FormatAsHashString As String = "#{0}#"
        Public Const FormatAsBinary0x = "0x{0}"
        Public Const FormatAsBinaryPx = "'\x{0}'"
        Public Const FormatAsBinaryX As String = "X'{0}'"
        Public Const G = "G"
        Public Const MsDate = "yyyyMMdd"
        Public Const MsDateTime = "yyyyMMdd HH:mm:ss"
        Public Const MsDateTime3 = "yyyyMMdd HH:mm:ss.fff"
        Public Const MsDateTime7 = "yyyyMMdd HH:mm:ss.fffffff"
        Public Const MsDateTimeOffset = "yyyyMMdd HH:mm:ss zzz"
        Public Const MsDateTimeOffset3 = "yyyyMMdd HH:mm:ss.fff zzz"
        Public Const MsDateTimeOffset7 = "yyyyMMdd HH:mm:ss.fffffff zzz"
        Public Const [Date] = "yyyy-MM-dd"
        Public Const DateTime = "yyyy-MM-dd HH:mm:ss"
        Public Const DateTime3 = "yyyy-MM-dd HH:mm:ss.fff"             ' not used by provider
        Public Const DateTime6 = "yyyy-MM-dd HH:mm:ss.ffffff"
        Public Const DateTime7 = "yyyy-MM-dd HH:mm:ss.fffffff"
        Public Const DateTimeOffset = "yyyy-MM-dd HH:mm:ss zzz"
        Public Const DateTimeOffset3 = "yyyy-MM-dd HH:mm:ss.fff zzz"  ' not used by provider
        Public Const DateTimeOffset6 = "yyyy-MM-dd HH:mm:ss.ffffff zzz"
        Public Const DateTimeOffset7 = "yyyy-MM-dd HH:mm:ss.fffffff zzz"
        ''' <summary>
        ''' TimeSpan custom formats need separators quoted as literals, hence ':' and '.' inside
        ''' single quotes here.
        ''' </summary>
        Public Const Time = "hh':'mm':'ss"
        Public Const Time3 = "hh':'mm':'ss'.'fff"                     ' not used by provider
        Public Const Time6 = "hh':'mm':'ss'.'ffffff"
        Public Const Time7 = "hh':'mm':'ss'.'fffffff"
        Public Const MySqlTime = "HHH:mm:ss"
        Public Const MySqlTime3 = "HHH:mm:ss.fff"                     ' not used by provider
        Public Const MySqlTime6 = "HHH:mm:ss.ffffff"
    End Class

End Class

End Namespace

#End If
