Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.DbCore
Imports Galtario.Data.WebAuth
Imports Galtario.Helpers
Imports Galtario.RegisterProduct

Namespace gsqlcmd
    ''' <summary>
    ''' The command line of the program. Token 0 is the program, token 1 the mode word and the
    ''' positional parameters follow. Every public read/write property is an option, set from
    ''' "/Name=value" by the base parser; the other members are derived from them.
    ''' </summary>
    Friend Class CommandLineParameters
        Inherits Helpers.CommandLine

        ''' <summary>
        ''' Counts include the program and the mode word. Aliases are kept last, so the values of the
        ''' other members do not move.
        ''' </summary>
        Friend Enum Modes
            <ParameterCount(1, 3)> ExecDefault
            <ParameterCount(0, 0)> Unknown
            <ParameterCount(2, 3)> Help
            <ParameterCount(2, 4)> Stamp
            <ParameterCount(2, 3)> Version
            <ParameterCount(2, 2)> ShowWindow
            <ParameterCount(2, 2)> HideWindow
            <ParameterCount(2, 2)> MinimizeWindow
            <ParameterCount(2, 2)> RestoreWindow
            <ParameterCount(3, 3)> Sleep
            <ParameterCount(3, 5)> ExecSQL
            <ParameterCount(3, 5)> ExecArray
            <ParameterCount(2, 4)> Download
            <ParameterCount(2, 5)> Convert
            <ParameterCount(3, 5)> Import
            <ParameterCount(3, 5)> Make
            <ParameterCount(4, 5)> GetSchema
            <ParameterCount(2, 2)> EditConnections
            <ParameterCount(2, 2)> ShowConnections
            <ParameterCount(2, 2)> ShowProviders
            <ParameterCount(3, 4)> ShowConnection
            <ParameterCount(3, 3)> CreateDatabase
            <ParameterCount(2, 4)> MakeCreate
            <ParameterCount(2, 4)> MakeFmt
            <ParameterCount(3, 4)> MakeIni
            <ParameterCount(3, 4)> MakeBulk
            <ParameterCount(3, 4)> MakeSelect
            <ParameterCount(3, 4)> MakeAce
            <ParameterCount(3, 3)> MakeFmtPlus
            <ParameterCount(3, 5)> MakeTableSelect
            <ParameterCount(3, 4)> GetAuthCode
            <ParameterCount(3, 4)> GetToken
            <ParameterCount(3, 4)> RefreshToken
            <ParameterCount(3, 4)> RevokeToken
            <ParameterCount(2, 4)> ShowRoots
            <ParameterCount(2, 4)> CleanHtml
            <ParameterCount(2, 4)> ShowHtmlTables
            <ParameterCount(3, 3)> DelIfHtml
            <ParameterCount(3, 3)> DelIfEmpty
            ''' <summary>
            ''' The mode word "exec".
            ''' </summary>
            <ParameterCount(3, 5)> Exec = ExecSQL
        End Enum

        Friend Enum ConnectionLocations
            [Default]
            Local
            User
            App
        End Enum

        ''' <summary>
        ''' Rows generated or converted by an unregistered edition.
        ''' </summary>
        Private Const UnregisteredRowLimit As Integer = 100

        Shared Sub New()
            ' ANSI and OEM code pages are available only through this provider.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        End Sub

        Friend Sub New(args As String())
            ParseCommandLine(args)

            ' A single word that names no mode is an unknown mode, and so is the internal
            ' ExecDefault; text with a space, comma or semicolon may be a query and keeps
            ' ExecDefault. A number names no mode either.
            Dim word As String = Me(1)
            If Not String.IsNullOrEmpty(word) AndAlso word.IndexOfAny({" "c, ","c, ";"c}) < 0 Then
                word = word.Replace(".", "").Replace("-", "").Replace("+", "plus")
                If Mode = Modes.ExecDefault OrElse Not [Enum].GetNames(GetType(Modes)).Contains(word, StringComparer.OrdinalIgnoreCase) Then Mode = Modes.Unknown
            End If

            Dim keys As String = Nothing
            If GetOptionValue(NameOf(KeyFields), keys) Then
                Dim keySet = Galtario.Data.Converters.Parsers.DataCleaner.GetFieldSet(keys)
                If keySet.Count > 0 Then KeyFields = keySet
            End If

            If HasOption(NameOf(InputCodePage)) Then InputEncoding = Encoding.GetEncoding(InputCodePage)
            If OutputCodePage <> 0 Then OutputEncoding = GetEncoding(Encoding.GetEncoding(OutputCodePage), Not NoBOM)

            ' Without a format, the extension of the output file chooses it.
            If OutputDataFormat = OutputDataFormat.Auto Then
                Select Case IO.Path.GetExtension(If(Output, "")).ToUpperInvariant
                    Case ".CSV" : OutputDataFormat = OutputDataFormat.CSV
                    Case ".HTM", ".HTML" : OutputDataFormat = OutputDataFormat.HTM
                    Case ".XML" : OutputDataFormat = OutputDataFormat.XML
                    Case ".JSON" : OutputDataFormat = OutputDataFormat.JSON
                    Case ".TXT" : OutputDataFormat = OutputDataFormat.TXT
                End Select
            End If

            With _OutputParameters
                .OutputDataFormat = OutputDataFormat
                .InputEncoding = InputEncoding
                .OutputEncoding = OutputEncoding
                If Not String.IsNullOrEmpty(OutputCulture) Then .OutputCultureInfo = CultureInfo.GetCultureInfo(OutputCulture)
                .DateTimeFormat = DateTimeFormat
                .DateFormat = DateFormat
                .TimeFormat = TimeFormat
                .OutputSeparator = OutputSeparator
                .QuoteChar = QuoteChar
                .EscapeChar = EscapeChar
                .Append = Append
                .AddRowNum = AddRowNum
                .NoHeaders = NoHeaders
                .Limit = Limit
                .Offset = Offset
                .Title = Title
                .PlaceHolder = PlaceHolder
                .Template = Template
                .NoTemplate = NoTemplate
                .XmlRoot = XmlRoot
                .XmlRow = XmlRow
                ' Split with the OutputSeparator set above.
                .RequiredColumns = RequiredColumns
            End With

            ' Only the options given reach the parsers, which keep their own defaults otherwise.
            For Each name As String In {"AddRowNum", "RowNumBase", "HasRowNum", "FirstRow", "FirstRowHasNames", "InputSeparator",
                              "Unquote", "RootPath", "SkippedNodes", "KeptNodes", "AsIs", "RowValues", "CapitalLetter",
                              "ApiResult", "AttributedColumns", "CollapsedNodes", "IgnoredTags", "InputDateFormat"}
                If HasOption(name) Then ParserParameters(name) = Me.GetType.GetProperty(name).GetValue(Me)
            Next

            With DownloadParameters
                .CheckOnly = CheckOnly
                .Method = Method
                .Accept = Accept
                .ContentType = ContentType
                .UserAgent = If(UserAgent, Helpers.DownloadParameters.DefaultUserAgent)
                .Referer = Referer
                .Timeout = Timeout
                .AllowAutoRedirect = AllowAutoRedirect
                .MaxRedirects = MaxRedirects
                For Each header In Headers
                    If Not String.IsNullOrEmpty(header) Then .Headers.Add(header)
                Next
                .ThrowExceptions = ThrowExceptions
                .OutputEncoding = OutputEncoding
                .KeepTimestamp = KeepTimestamp
                .PageNumberDigits = PageNumberDigits
                .CleanHtml = CleanHtml
                .UseMemoryStream = UseMemoryStream
                .EchoFunction = AddressOf CmdEcho.Echo
            End With

            CmdEcho.EchoUrl = EchoUrl
            CmdEcho.EchoPostData = EchoPostData
            CmdEcho.EchoInputFileName = EchoInputFileName
            CmdEcho.EchoOutputFileName = EchoOutputFileName
            CmdEcho.EchoWidth = EchoWidth
        End Sub

#Region "Mode and positional parameters"
        Friend Property Mode As Modes = Modes.ExecDefault

        Private Function IsConnectionMode() As Boolean
            Select Case Mode
                Case Modes.ExecSQL, Modes.ExecArray, Modes.GetSchema, Modes.Make, Modes.Import, Modes.MakeTableSelect,
                     Modes.CreateDatabase, Modes.ShowConnection
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Input is the first positional parameter after the mode word and Output the next one. A
        ''' connection comes before them, the query of ExecDefault is token 1, and the three-argument
        ''' web form of convert has the URL first (URL, downloaded file, output).
        ''' </summary>
        Private Function InputIndex() As Integer
            If Mode = Modes.ExecDefault Then Return 1
            If IsConnectionMode() Then Return 3
            If Mode = Modes.Convert AndAlso Not String.IsNullOrEmpty(Me(4)) Then Return 3
            Return 2
        End Function

        Friend ReadOnly Property Input As String
            Get
                Return Me(InputIndex())
            End Get
        End Property

        Friend ReadOnly Property Output As String
            Get
                Return Me(InputIndex() + 1)
            End Get
        End Property

        Friend ReadOnly Property ConnectionName As String
            Get
                Return If(IsConnectionMode(), Me(2), Nothing)
            End Get
        End Property
#End Region

#Region "Options"
        Public Property Echo As Boolean
        Public Property Table As String
        Public Property FormatFile As String
        Public Property TaskFile As String
        Public Property FromFiles As String
        Public Property [Set] As String
        Public Property Add As String
        Public Property PostData As String
        Public Property Template As String
        Public Property RefreshToken As String
        Public Property TokenJson As String
        Public Property Location As ConnectionLocations
        Public Property ServerType As DbServerType

        ' Encodings
        Public Property InputCodePage As Integer = 65001
        Public Property OutputCodePage As Integer
        Public Property NoBOM As Boolean

        ' Input parsing
        Public Property InputSeparator As String
        Public Property FirstRow As Integer = 1
        Public Property FirstRowHasNames As Boolean?
        Public Property InputDateFormat As String
        Public Property AddRowNum As Boolean
        Public Property RowNumBase As Integer
        Public Property HasRowNum As Boolean
        Public Property Unquote As Boolean
        Public Property RootPath As String
        Public Property SkippedNodes As String
        Public Property KeptNodes As String
        Public Property AsIs As Boolean
        Public Property RowValues As Boolean
        Public Property CapitalLetter As Boolean
        Public Property ApiResult As Boolean
        Public Property AttributedColumns As String
        Public Property CollapsedNodes As String
        Public Property IgnoredTags As String

        ' Output
        Public Property OutputDataFormat As OutputDataFormat
        Public Property OutputCulture As String
        Public Property DateTimeFormat As String
        Public Property DateFormat As String
        Public Property TimeFormat As String
        Public Property OutputSeparator As String
        Public Property QuoteChar As String
        Public Property EscapeChar As String
        Public Property Append As Boolean
        Public Property NoHeaders As Boolean
        ''' <summary>
        ''' The requested row limit; OutputParameters.Limit holds the one in force.
        ''' </summary>
        Public Property Limit As Integer
        Public Property Offset As Integer
        Public Property Title As String
        Public Property PlaceHolder As String
        Public Property NoTemplate As Boolean
        Public Property XmlRoot As String
        Public Property XmlRow As String
        Public Property RequiredColumns As String
        Public Property OpenOutput As Boolean

        ' Execution and SQL generation
        Public Property Parse As Boolean
        Public Property Prepare As Boolean
        Public Property NoWarnings As Boolean
        Public Property Update As Boolean
        Public Property Delete As Boolean
        Public Property Merge As Boolean
        Public Property Knex As Boolean
        Public Property InsertIdentity As Boolean
        Public Property InsertNulls As Boolean
        Public Property Truncate As Boolean
        Public Property Relative As Boolean
        Public Property MsSql As Boolean
        Public Property PrintTotals As Boolean
        Public Property GroupSize As Integer
        Public Property NameCase As Boolean?
        Public Property UsersQuoteChar As String
        Public Property ObjectNameQuote As String
        Public Property ColumnNameQuote As String
        ''' <summary>
        ''' Set from "/KeyFields=a,b" by the constructor; Nothing when no key field is given.
        ''' </summary>
        Public ReadOnly Property KeyFields As ISet(Of String)

        ' HTML cleaning
        Public Property CleanHtml As Boolean
        Public Property CutComments As Boolean?
        Public Property CutScripts As Boolean?
        Public Property CutStyles As Boolean?
        Public Property AutoCorrectedTags As String
        Public Property CutTags As String
        Public Property CutAttributes As String
        Public Property CutIDs As String

        ' Web requests
        Public Property CheckOnly As Boolean
        Public Property Method As HttpMethod
        Public Property Accept As String
        Public Property ContentType As String
        Public Property UserAgent As String
        Public Property Referer As String
        Public Property Timeout As Integer
        Public Property AllowAutoRedirect As Boolean
        Public Property MaxRedirects As Integer = 5
        Public ReadOnly Property Headers As IList(Of String) = New List(Of String)
        Public Property ThrowExceptions As Boolean
        Public Property KeepTimestamp As Boolean
        Public Property PageNumberDigits As Integer = 2
        Public Property UseMemoryStream As Boolean
        Public Property Pages As Integer

        ' Echo
        Public Property EchoUrl As Boolean
        Public Property EchoPostData As Boolean
        Public Property EchoInputFileName As Boolean
        Public Property EchoOutputFileName As Boolean
        Public Property EchoWidth As Integer

        ' Console window while sleeping
        Public Property HideWindow As Boolean
        Public Property MinimizeWindow As Boolean
#End Region

#Region "Derived values and state"
        ''' <summary>
        ''' Nothing when no input code page is given, so the encoding is detected.
        ''' </summary>
        Friend ReadOnly Property InputEncoding As Encoding
        ''' <summary>
        ''' Nothing when no output code page is given.
        ''' </summary>
        Friend ReadOnly Property OutputEncoding As Encoding

        Friend ReadOnly Property Commands As Make.MakeOperations
            Get
                If Knex Then Return Make.MakeOperations.Knex
                If Merge Then Return Make.MakeOperations.Merge
                If Delete Then Return Make.MakeOperations.Delete
                If Update Then Return Make.MakeOperations.Update
                Return Make.MakeOperations.Insert
            End Get
        End Property

        ''' <summary>
        ''' Unknown when no server type is given, which means no filter.
        ''' </summary>
        Friend ReadOnly Property Server As DbServer
            Get
                Return DbServer.GetServer(If(ServerType = DbServerType.NotInitialized, DbServerType.Unknown, ServerType))
            End Get
        End Property

        ''' <summary>
        ''' The dialect of generated scripts: SQL Server unless a server type is given.
        ''' </summary>
        Friend ReadOnly Property ServerOrDefault As DbServer
            Get
                Select Case ServerType
                    Case DbServerType.NotInitialized, DbServerType.Unknown
                        Return DbServer.GetServer(DbServerType.SqlServer)
                End Select
                Return Server
            End Get
        End Property

        Friend Property Provider As DbProvider
        Friend Property ConnectionString As String
        Friend Property Connection As DbObjectConnection

        Friend ReadOnly Property ParserParameters As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property DownloadParameters As New DownloadParameters

        Private ReadOnly _OutputParameters As New OutputParameters
        Private RowLimitChecked As Boolean

        ''' <summary>
        ''' The registration file is opened after the command line is parsed, so the row limit of an
        ''' unregistered edition is applied on first use.
        ''' </summary>
        Friend ReadOnly Property OutputParameters As OutputParameters
            Get
                If Not RowLimitChecked Then
                    RowLimitChecked = True
                    If Not RegFunctions.Configuration.IsCodeOk() AndAlso (Limit <= 0 OrElse Limit > UnregisteredRowLimit) Then
                        _OutputParameters.Limit = UnregisteredRowLimit
                    End If
                End If
                Return _OutputParameters
            End Get
        End Property

        ''' <summary>
        ''' Puts the requested limit in force whatever the edition.
        ''' </summary>
        Friend Sub AllowUnlimitedRows()
            RowLimitChecked = True
            _OutputParameters.Limit = Limit
        End Sub

        Friend Sub ExecOpenOutput()
            If OpenOutput AndAlso FileExists(Output) Then StartProcess(Output, Nothing)
        End Sub
#End Region

#Region "OAuth"
        Friend Property AuthData As IAuthData

        ''' <summary>
        ''' Reads the settings file named by Input (JSON or key=value lines). Option names set the
        ''' options; other keys, such as client_id, are the OAuth values. auth_method chooses the
        ''' OAuth version, else consumer_key means OAuth1 and client_id OAuth2; otherwise AuthData
        ''' stays Nothing.
        ''' </summary>
        Friend Sub CreateAuthData()
            If Not String.IsNullOrEmpty(Input) Then
                Dim text = ReadAllText(Input, InputEncoding)
                If text.TrimStart.StartsWith("{", StringComparison.Ordinal) Then
                    SetJsonOptions(JsonHelper.ParseJson(text), Nothing)
                Else
                    SetTextOptions(text, Nothing)
                End If
            End If
            Dim values As New Dictionary(Of String, Object)(UserOptions, StringComparer.OrdinalIgnoreCase)
            ' refresh_token lands in the RefreshToken option.
            If Not String.IsNullOrEmpty(RefreshToken) Then values("refresh_token") = RefreshToken

            Dim method As Object = Nothing
            Dim authMethod As HttpAuthenticationMethod
            If values.TryGetValue("auth_method", method) Then
                If Not [Enum].TryParse(CStr(method), True, authMethod) Then Return
            ElseIf values.ContainsKey("consumer_key") Then
                authMethod = HttpAuthenticationMethod.OAuth1
            ElseIf values.ContainsKey("client_id") Then
                authMethod = HttpAuthenticationMethod.OAuth2
            End If
            Dim oauth As AuthDataOAuthBase
            Select Case authMethod
                Case HttpAuthenticationMethod.OAuth1
                    oauth = New AuthDataOAuth1(values)
                Case HttpAuthenticationMethod.OAuth2
                    oauth = New AuthDataOAuth2(values)
                Case Else
                    Return
            End Select
            oauth.JsonTokenFileName = TokenJson
            AuthData = oauth
        End Sub
#End Region

#Region "Console window"
        Private WindowApplied As Boolean

        ''' <summary>
        ''' Hides or minimizes the console window as the options ask, until RestoreWindowSettings.
        ''' </summary>
        Friend Sub ApplyWindowSettings()
            If HideWindow Then
                DoHideWindow()
            ElseIf MinimizeWindow Then
                DoMinimizeWindow()
            Else
                Return
            End If
            WindowApplied = True
        End Sub

        ''' <summary>
        ''' Does nothing unless ApplyWindowSettings changed the window.
        ''' </summary>
        Friend Sub RestoreWindowSettings()
            If Not WindowApplied Then Return
            WindowApplied = False
            If HideWindow Then
                DoShowWindow()
            Else
                DoRestoreWindow()
            End If
        End Sub

        Private Const SW_HIDE As Integer = 0
        Private Const SW_SHOW As Integer = 5
        Private Const SW_MINIMIZE As Integer = 6
        Private Const SW_RESTORE As Integer = 9

        <DllImport("kernel32.dll")>
        Private Shared Function GetConsoleWindow() As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Windows only; elsewhere, or without a console window, nothing happens.
        ''' </summary>
        Private Shared Sub SetConsoleWindow(command As Integer)
            If Not OperatingSystem.IsWindows Then Return
            Dim handle = GetConsoleWindow()
            If handle <> IntPtr.Zero Then ShowWindow(handle, command)
        End Sub

        Friend Shared Sub DoShowWindow()
            SetConsoleWindow(SW_SHOW)
        End Sub

        Friend Shared Sub DoHideWindow()
            SetConsoleWindow(SW_HIDE)
        End Sub

        Friend Shared Sub DoMinimizeWindow()
            SetConsoleWindow(SW_MINIMIZE)
        End Sub

        Friend Shared Sub DoRestoreWindow()
            SetConsoleWindow(SW_RESTORE)
        End Sub
#End Region

    End Class
End Namespace
