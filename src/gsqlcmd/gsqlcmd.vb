' Runs a command-line data tool: Main turns the process arguments into a CommandLineParameters
' object, CanContinue checks them and handles help, and the mode is then offered first to
' FirstModes and, if unhandled, to SecondModes. FirstModes covers stamps, version checks, window
' control, sleeping and SQL execution, while SecondModes covers downloads, conversions, script and
' format-file generation, connection listing, token operations and file cleanup. The one parameter
' object flows through every helper, and HtmlCleaner's shared settings are filled just before
' SecondModes runs. Outcomes are reported on the console and through Environment.ExitCode: 1 after
' help, 2 for usage errors or deleted files, and 3 for exceptions or a newer required version.
Imports System.Text
Imports System.Reflection
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Galtario.Data.Converters
Imports Galtario.Data.DbCore
Imports Galtario.Helpers.CommandLine
Imports Galtario.Data.Converters.Parsers

Namespace gsqlcmd
Public NotInheritable Class gsqlcmd
  ''' <summary>
  ''' Base name of the compiled help file; FindHelpFile derives the localized name from it by
  ''' inserting "-ru" before the extension, giving "gsqlcmd-ru.chm".
  ''' </summary>
  Private Const HelpFileName As String = "gsqlcmd.chm"

  Private Sub New()
    'static class
  End Sub

  ''' <summary>
  ''' Prints the default connection string of each provider that is shown in the connection wizard
  ''' and installed. When the server type is Unknown, every provider's type matches; otherwise only
  ''' providers of that type are printed.
  ''' </summary>
  Friend Shared Sub ListProviders(server As DbServer)
    ' Factories are registered before the provider list is read.
    DynamicAssemblyLoader.RegisterFactories()
    Dim providers As IList(Of DbProvider) = DbProviders.ProviderList()
    For Each p As DbProvider In providers
      If p.ShowInConnectionWizard Then
        If p.Installed Then
          If server.ServerType = DbServerType.Unknown OrElse server.ServerType = p.ServerType Then
            Console.WriteLine(p.DefaultConnectionString)
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Lists named connections from one configuration location, or from Local, User and App in that
  ''' order when Default is given. Any exception is printed as a message only and leaves the exit
  ''' code as it was.
  ''' </summary>
  Friend Shared Sub ListConnections(location As CommandLineParameters.ConnectionLocations, server As DbServer)
    Try
      ' Tracks files already listed, so two locations that resolve to the same file print its
      ' entries once, under the label of the first location.
      Dim fileNames As New HashSet(Of String)
      Dim locations As IList(Of CommandLineParameters.ConnectionLocations) = New List(Of CommandLineParameters.ConnectionLocations)

      If location = CommandLineParameters.ConnectionLocations.Default Then
        locations.Add(CommandLineParameters.ConnectionLocations.Local)
        locations.Add(CommandLineParameters.ConnectionLocations.User)
        locations.Add(CommandLineParameters.ConnectionLocations.App)
      Else
        locations.Add(location)
      End If

      For Each aLocation In locations
        Dim fileName As String
        Select Case aLocation
          Case CommandLineParameters.ConnectionLocations.Local
            fileName = AppConfigHelper.GetLocalConfigurationFileName()
          Case CommandLineParameters.ConnectionLocations.User
            fileName = SqlExec.GetUserConfigurationFileName()
          Case CommandLineParameters.ConnectionLocations.App
            fileName = AppConfigHelper.GetConfigurationFileName()
          Case Else
            ' The message names the location argument; the method stops with exit code 2 without
            ' listing any remaining locations.
            Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnknownConfigurationName, location.ToString))
            System.Environment.ExitCode = 2
            Exit Sub
        End Select
        ' A location whose configuration file does not exist is skipped silently.
        If Not File.Exists(fileName) Then
          Continue For
        End If
        If fileNames.Contains(fileName) Then
          Continue For
        Else
          fileNames.Add(fileName)
        End If
        Dim l As String
        Select Case aLocation
          Case CommandLineParameters.ConnectionLocations.App
            l = "App"
          Case CommandLineParameters.ConnectionLocations.User
            l = "User"
          Case Else
            l = "Local"
        End Select
        ListConnections(l, fileName, server)
      Next
    Catch ex As Exception
      Console.WriteLine(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Prints one line per connection entry: the location label left-aligned in 15 characters, then
  ''' the connection name. When a server type is requested, each entry's provider is resolved from
  ''' its provider name and connection string, and entries of another type are skipped.
  ''' </summary>
  Private Shared Sub ListConnections(locationName As String, fileName As String, server As DbServer)
    Dim config As IDictionary(Of String, ConnectionStringConfiguration) = AppConfigHelper.GetConnectionStrings(fileName)
    For Each conf As KeyValuePair(Of String, ConnectionStringConfiguration) In config
      If server.ServerType <> DbServerType.Unknown Then
        Dim provider As DbProvider = DbProviders.GetProvider(conf.Value.ProviderName, conf.Value.ConnectionString)
        If provider.ServerType <> server.ServerType Then
          Continue For
        End If
      End If
      Console.WriteLine("{0,-15} {1}", locationName, conf.Key)
    Next
  End Sub

  ''' <summary>
  ''' Resolves a named connection and prints either one property chosen by parameter or a summary of
  ''' all supported, non-empty fields.
  ''' </summary>
  Friend Shared Sub ShowConnection(connectionName As String, parameter As String)
    Dim provider As DbProvider = Nothing
    Dim connectionString As String = Nothing
    ' Fills provider and connectionString through the ByRef arguments; the provider's type is then
    ' checked for Unknown.
    SqlExec.ParseConnectionString(connectionName, provider, connectionString, True)
    If provider.ProviderType = DbProviderType.Unknown Then
      Console.WriteLine("Provider: Unknown")
      Environment.ExitCode = 2
    Else
      Dim connection As New DbObjectConnection
      connection.SetConnectionString(provider.ProviderName, connectionString)
      Dim server As DbServer = provider.Server
      If Not String.IsNullOrEmpty(parameter) Then
        ' Property names match case-insensitively, so "Database" and "DATABASE" both print the
        ' database; an unrecognized name prints the unknown-name message with exit code 2.
        Select Case parameter.ToLowerInvariant
          Case "provider"
            Console.WriteLine(connection.Provider.ProviderID)
          Case "defaultconnectionstring"
            Console.WriteLine(connection.Provider.DefaultConnectionString)
          Case "connectionstring"
            Console.WriteLine(connection.ConnectionString)
          Case "servertype"
            Console.WriteLine(connection.Provider.Server.ServerTypeName)
          Case "server"
            Console.WriteLine(connection.Server)
          Case "database"
            Console.WriteLine(connection.Database)
          Case "filename"
            Console.WriteLine(connection.FileName)
          Case "authentication"
            Console.WriteLine(connection.Authentication.ToString)
          Case "username"
            Console.WriteLine(connection.UserName)
          Case "password"
            Console.WriteLine(connection.Password)
          Case Else
            Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.UnknownConfigurationName, parameter))
            System.Environment.ExitCode = 2
        End Select
      Else
        ' Summary lines appear only when the provider's server supports the field and, for
        ' database, file name, user name and password, when the value is non-empty.
        Console.WriteLine("Connection:     {0}", connectionName)
        If server.IsServerSupported Then
          Console.WriteLine("Server:         {0}", connection.Server)
        End If
        If server.IsDatabaseSupported AndAlso Not String.IsNullOrEmpty(connection.Database) Then
          Console.WriteLine("Database:       {0}", connection.Database)
        End If
        If server.IsFileNameSupported AndAlso Not String.IsNullOrEmpty(connection.FileName) Then
          Console.WriteLine("Filename:       {0}", connection.FileName)
        End If
        Select Case connection.Authentication
          Case DbObjectConnection.AuthenticationType.WindowsAuthentication
            Console.WriteLine("Authentication: {0}", "Windows")
          ' SqlPassword has no statements here, so no Authentication line is printed for it.
          Case DbObjectConnection.AuthenticationType.SqlPassword
          Case DbObjectConnection.AuthenticationType.ActiveDirectoryIntegrated
            Console.WriteLine("Authentication: {0}", "Active Directory Integrated")
          Case DbObjectConnection.AuthenticationType.ActiveDirectoryPassword
            Console.WriteLine("Authentication: {0}", "Active Directory Password")
        End Select
        If server.IsUserNameSupported AndAlso Not String.IsNullOrEmpty(connection.UserName) Then
          Console.WriteLine("Username:       {0}", connection.UserName)
        End If
        If server.IsPasswordSupported AndAlso Not String.IsNullOrEmpty(connection.Password) Then
          Console.WriteLine("Password:       {0}", connection.Password)
        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' With no argument, prints the version label. Otherwise compares the given version with the
  ''' running assembly's: an unparsable string gives exit code 2, a higher requested version gives
  ''' exit code 3, and an equal or lower one leaves the code unchanged.
  ''' </summary>
  Private Shared Sub CheckVersion(ver As String)
    If String.IsNullOrEmpty(ver) Then
      Console.WriteLine(RegisterProduct.RegConfiguration.GetVersionLabel())
      Exit Sub
    End If
    Dim nVer As Version = Nothing
    If Not Version.TryParse(ver, nVer) Then
      Console.WriteLine(String.Format(CultureInfo.InvariantCulture, My.Resources.Resources.IncorrectVersion, ver))
      System.Environment.ExitCode = 2
      Exit Sub
    End If
    If nVer > Assembly.GetExecutingAssembly.GetName.Version Then
      System.Environment.ExitCode = 3
    End If
  End Sub

  ''' <summary>
  ''' Sleeps for the number of milliseconds in the second parameter, or until the time given there.
  ''' Example: "14:30" parsed at 14:00 carries no date, so today's date is added and the wait is
  ''' 1,800,000 ms.
  ''' </summary>
  Private Shared Sub Sleep(p As CommandLineParameters)
    Dim i As Integer
    If Not Integer.TryParse(p(2), NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
      Dim d As Date
      ' NoCurrentDateDefault leaves the date part at its default value when only a time is given,
      ' which the next check detects.
      If Date.TryParse(p(2), CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, d) Then
        If d.Date = Nothing Then
          d = Now.Date.Add(d.TimeOfDay)
        End If
        ' A past time yields a negative count, and a span longer than Integer milliseconds
        ' overflows CInt and throws, which Main reports with exit code 3.
        i = CInt((d - Now).TotalMilliseconds)
      End If
    End If
    ' Waits under 50 ms, including zero from unparsable input and negative values, are skipped
    ' without touching the window.
    If i >= 50 Then
      p.ApplyWindowSettings()
      Thread.Sleep(i)
    End If
  End Sub

  ''' <summary>
  ''' Configures HtmlCleaner's shared settings only when HTML cleaning is requested by the CleanHtml
  ''' option or mode. Command-line values take precedence, and settings from the executable's
  ''' configuration file are used only when the command line leaves them unset.
  ''' </summary>
  Friend Shared Sub LoadHtmlCleanerSettings(p As CommandLineParameters)
    If p.CleanHtml OrElse p.Mode = CommandLineParameters.Modes.CleanHtml Then
      Dim config As AppConfig = AppConfigHelper.OpenExeConfiguration
      ' The two-argument If falls back to the configured value only when the command-line value is
      ' Nothing.
      HtmlCleaner.CutComments = If(p.CutComments, AppConfigHelper.GetAppSettingsBoolean(config, "CutComments", False))
      HtmlCleaner.CutScripts = If(p.CutScripts, AppConfigHelper.GetAppSettingsNullableBoolean(config, "CutScripts", Nothing))
      HtmlCleaner.CutStyles = If(p.CutStyles, AppConfigHelper.GetAppSettingsNullableBoolean(config, "CutStyles", Nothing))
      ' Empty or missing settings leave the matching HtmlCleaner list untouched.
      Dim s_SingleTags As String = AppConfigHelper.GetAppSettingsString(config, "SingleTags", Nothing)
      If Not String.IsNullOrEmpty(s_SingleTags) Then
        HtmlCleaner.SetSingleTags(s_SingleTags)
      End If
      Dim s_NewLineTags As String = AppConfigHelper.GetAppSettingsString(config, "NewLineTags", Nothing)
      If Not String.IsNullOrEmpty(s_NewLineTags) Then
        HtmlCleaner.SetNewLineTags(s_NewLineTags)
      End If
      If Not String.IsNullOrEmpty(p.AutoCorrectedTags) Then
        HtmlCleaner.SetAutoCorrectedTags(p.AutoCorrectedTags)
      Else
        Dim s_AutoCorrectedTags As String = AppConfigHelper.GetAppSettingsString(config, "AutoCorrectedTags", Nothing)
        If Not String.IsNullOrEmpty(s_AutoCorrectedTags) Then
          HtmlCleaner.SetAutoCorrectedTags(s_AutoCorrectedTags)
        End If
      End If
      If Not String.IsNullOrEmpty(p.CutTags) Then
        HtmlCleaner.SetCutTags(p.CutTags)
      Else
        Dim s_CutTags As String = AppConfigHelper.GetAppSettingsString(config, "CutTags", Nothing)
        If Not String.IsNullOrEmpty(s_CutTags) Then
          HtmlCleaner.SetCutTags(s_CutTags)
        End If
      End If
      If Not String.IsNullOrEmpty(p.CutAttributes) Then
        HtmlCleaner.SetCutAttributes(p.CutAttributes)
      Else
        Dim s_CutAttributes As String = AppConfigHelper.GetAppSettingsString(config, "CutAttributes", Nothing)
        If Not String.IsNullOrEmpty(s_CutAttributes) Then
          HtmlCleaner.SetCutAttributes(s_CutAttributes)
        End If
      End If
      If Not String.IsNullOrEmpty(p.CutIDs) Then
        HtmlCleaner.SetCutIDs(p.CutIDs)
      Else
        Dim s_CutIDs As String = AppConfigHelper.GetAppSettingsString(config, "CutIDs", Nothing)
        If Not String.IsNullOrEmpty(s_CutIDs) Then
          HtmlCleaner.SetCutIDs(s_CutIDs)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Launches the connection manager with the configuration file path as a single quoted argument.
  ''' </summary>
  Friend Shared Sub StartConnectionManager(configFileName As String)
    Dim exe As String = GetConnectionManagerFileName()
    ' The Replace is case-sensitive, so only an uppercase ".EXE" becomes ".exe".
    Dim args As String = String.Format(CultureInfo.InvariantCulture, """{0}""", configFileName.Replace(".EXE", ".exe"))
    StartProcess(exe, args)
  End Sub

  ''' <summary>
  ''' Picks the connection manager that sits beside the running assembly, keeping its bitness
  ''' suffix. Example: "C:\tools\gsqlcmd32.exe" gives "C:\tools\gConnectionManager32.exe", and any
  ''' other name gives "gConnectionManager.exe".
  ''' </summary>
  Friend Shared Function GetConnectionManagerFileName() As String
    Dim myExec As String = Assembly.GetExecutingAssembly.Location
    Return Path.Combine(Path.GetDirectoryName(myExec), "gConnectionManager" & If(myExec.EndsWith("32.exe", StringComparison.OrdinalIgnoreCase), "32.exe", ".exe"))
  End Function

  ''' <summary>
  ''' Deletes each file matching the mask whose text contains "!doctype" or "&lt;html" anywhere,
  ''' case-insensitively. Exit code 2 then signals that at least one file was deleted, and it stays
  ''' 2 through later files.
  ''' </summary>
  Friend Shared Sub DeleteIfHtml(fileMask As String)
    Dim files As List(Of String) = CmdTaskReader.GetFileList(fileMask)
    For Each fileName In files
      Dim text As String = File.ReadAllText(fileName, Encoding.Default)
      If text.IndexOf("!doctype", StringComparison.OrdinalIgnoreCase) >= 0 OrElse text.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 Then
        File.Delete(fileName)
        Environment.ExitCode = 2
      End If
    Next
  End Sub

  ''' <summary>
  ''' Deletes each matching file that is zero bytes long, or shorter than 100 bytes and only
  ''' whitespace. The length test comes first, so larger files are never read. Example: a 3-byte
  ''' file holding a space and a line break is deleted with exit code 2.
  ''' </summary>
  Friend Shared Sub DeleteIfEmpty(fileMask As String)
    Dim files As List(Of String) = CmdTaskReader.GetFileList(fileMask)
    For Each fileName In files
      Dim size As Long = New FileInfo(fileName).Length
      If size = 0 OrElse (size < 100 AndAlso String.IsNullOrEmpty(File.ReadAllText(fileName).Trim)) Then
        File.Delete(fileName)
        Environment.ExitCode = 2
      End If
    Next
  End Sub

  ''' <summary>
  ''' Generates the whole set of helper files beside the input. Example: data.csv gives data.fmt,
  ''' data.ini and data.create.sql, plus data.select.bulk.sql and data.select.ace.sql for SQL
  ''' Server, and the matching .insert files when a table is named.
  ''' </summary>
  Friend Shared Sub MakeFmtPlus(p As CommandLineParameters)
    ' FormatFile must be set before the later steps, which read p.FormatFile.
    If String.IsNullOrEmpty(p.FormatFile) Then
      p.FormatFile = Path.ChangeExtension(p.Input, ".fmt")
    End If
    ' An existing format file is kept and reused by the later steps rather than regenerated.
    If Not File.Exists(p.FormatFile) Then
      MakeFmt(p.Input, p.FormatFile, p)
    End If
    MakeIni(p.Input, Path.ChangeExtension(p.Input, ".ini"), p)
    MakeCreate.Make(p.Input, Path.ChangeExtension(p.Input, ".create.sql"), p)
    If p.MsSql Then
      MakeBulk(p.Input, Path.ChangeExtension(p.Input, ".select.bulk.sql"), p, Nothing)
      MakeAce(p.Input, Path.ChangeExtension(p.Input, ".select.ace.sql"), p, Nothing)
      If Not String.IsNullOrEmpty(p.Table) Then
        MakeBulk(p.Input, Path.ChangeExtension(p.Input, ".insert.bulk.sql"), p, p.Table)
        MakeAce(p.Input, Path.ChangeExtension(p.Input, ".insert.ace.sql"), p, p.Table)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Unlike the other Make helpers, reads the input text itself with the input encoding and passes
  ''' the text to FormatFiles, then writes the result with the output encoding.
  ''' </summary>
  Friend Shared Sub MakeFmt(input As String, output As String, p As CommandLineParameters)
    Dim text = ReadAllText(input, p.InputEncoding)
    Dim result As String = FormatFiles.MakeFmt(text, p.ParserParameters, p.NameCase)
    WriteAllText(output, result, p.OutputEncoding)
  End Sub

  Friend Shared Sub MakeIni(input As String, output As String, p As CommandLineParameters)
    ' Passes file names rather than text; the final True argument is passed through to
    ' UpdateSchemaIni as given.
    FormatFiles.UpdateSchemaIni(input, p.FormatFile, output, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, True)
  End Sub

  Friend Shared Sub MakeBulk(input As String, output As String, p As CommandLineParameters, table As String)
    ' A Nothing table, as passed by MakeFmtPlus, produces the select variant of the script; a
    ' table name produces the insert variant.
    Dim sql As String = FormatFiles.MakeBulk(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.InsertIdentity, p.Relative)
    WriteAllText(output, sql, p.OutputEncoding)
  End Sub

  Friend Shared Sub MakeAce(input As String, output As String, p As CommandLineParameters, table As String)
    Dim sql As String = FormatFiles.MakeAce(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.InsertIdentity)
    WriteAllText(output, sql, p.OutputEncoding)
  End Sub

  Friend Shared Sub MakeSelect(input As String, output As String, p As CommandLineParameters, table As String)
    Dim sql As String = FormatFiles.MakeSelect(input, p.FormatFile, p.InputCodePage, p.InputSeparator, p.FirstRow, p.FirstRowHasNames, table, p.UsersQuoteChar)
    WriteAllText(output, sql, p.OutputEncoding)
  End Sub


  ''' <summary>
  ''' Loads the registration file from the current directory if present, otherwise from the
  ''' directory of the registered executable.
  ''' </summary>
  Private Shared Sub OpenRegFile()
    Dim regFile As String = "gsqlcmd.reg.txt"
    If Not File.Exists(regFile) Then
      regFile = Path.Combine(Path.GetDirectoryName(RegisterProduct.RegConfiguration.GetExecutable), regFile)
    End If
    RegisterProduct.RegFunctions.Configuration.RegRegistry.Open(regFile)
  End Sub

  Private Shared Function GetVersion() As String
    ' Appends the bitness of the running process, such as "64-bit", to the version and edition
    ' label.
    Return RegisterProduct.RegFunctions.Configuration.GetVersionEditionLabel() & " " & If(Environment.Is64BitProcess, "64-bit", "32-bit")
  End Function

  ''' <summary>
  ''' Prints help text by level: 1 for short help, 2 for full help, and any other value for the
  ''' default text, each formatted with the version string.
  ''' </summary>
  Private Shared Sub ShowHelp(level As Integer)
    OpenRegFile()
    Select Case level
      Case 1
        Console.WriteLine(My.Resources.Resources.HelpShort, GetVersion)
      Case 2
        Console.WriteLine(My.Resources.Resources.Help, GetVersion)
      Case Else
        Console.WriteLine(My.Resources.Resources.HelpDefault, GetVersion)
    End Select
    ' The trial hint is shown only when registration is not valid and a trial is still available.
    If Not RegisterProduct.RegFunctions.Configuration.IsCodeOk Then
      If RegisterProduct.RegFunctions.Configuration.IsTrialAvaliable Then
        Console.WriteLine()
        Console.WriteLine(My.Resources.Resources.UnregisteredVersionActivateTrial)
      End If
    End If
    ' Waits for a key only on an interactive console, so redirected or piped runs do not block.
    If Not Console.IsOutputRedirected Then
      Console.WriteLine()
      Console.WriteLine(My.Resources.Resources.PressAnyKeyToQuit)
      Console.ReadKey(True)
    End If
  End Sub

  ''' <summary>
  ''' Searches in order: the localized file, then the plain file in the executable's directory, then
  ''' the same two names in its "help" subdirectory. The last candidate is returned even when it
  ''' does not exist, so callers must check existence.
  ''' </summary>
  Private Shared Function FindHelpFile() As String
    Dim exeDir As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
    Dim localizedHelpFileName As String = Path.Combine(exeDir, HelpFileName.Replace(".", "-ru."))
    If Not File.Exists(localizedHelpFileName) Then
      localizedHelpFileName = Path.Combine(exeDir, HelpFileName)
      If Not File.Exists(localizedHelpFileName) Then
        'file is not in exe directory --> check help directory
        exeDir = Path.Combine(exeDir, "help")
        localizedHelpFileName = Path.Combine(exeDir, HelpFileName.Replace(".", "-ru."))
        If Not File.Exists(localizedHelpFileName) Then
          localizedHelpFileName = Path.Combine(exeDir, HelpFileName)
        End If
      End If
    End If
    Return localizedHelpFileName
  End Function

  ''' <summary>
  ''' Opens the compiled help file with its associated program, or reports that it was not found.
  ''' </summary>
  Private Shared Sub ShowChmHelp()
    Dim localizedHelpFileName As String = FindHelpFile()
    If File.Exists(localizedHelpFileName) Then
      StartProcess(localizedHelpFileName, Nothing)
    Else
      Console.WriteLine("gsqlcmd.chm not found")
    End If
  End Sub

  ''' <summary>
  ''' Opens online help in the default browser, adjusting the address when the localized help file
  ''' was found.
  ''' </summary>
  Private Shared Sub ShowOnlineHelp()
    Dim localizedHelpFileName As String = FindHelpFile()
    Dim link As String = "https://www.product-help.example/gsqlcmd_help"
    If localizedHelpFileName.IndexOf("-ru.") > 0 Then
      link = link.Replace("com", "ru")
    End If
    Try
      ' Any failure to start the browser is swallowed, so the command still ends normally.
      Diagnostics.Process.Start(New ProcessStartInfo(link) With {.UseShellExecute = True})
    Catch ex As Exception
      'ignore
    End Try
  End Sub

  ''' <summary>
  ''' Validates parameter counts and options, printing every problem before stopping. It returns
  ''' False whenever help was shown or an error was found, and True only when a real mode should
  ''' run.
  ''' </summary>
  Private Shared Function CanContinue(parameters As CommandLineParameters) As Boolean
    If parameters.Count < parameters.MinParameterCount Then
      Console.WriteLine(My.Resources.Resources.NotEnoughParameters)
      System.Environment.ExitCode = 2
    ElseIf parameters.MaxParameterCount > 0 Then
      ' Each parameter beyond the maximum is reported with its one-based position, so all of them
      ' are listed rather than only the first.
      For i As Integer = parameters.MaxParameterCount + 1 To parameters.Count
        Console.WriteLine(My.Resources.Resources.ParameterIsNotAllowed, i, parameters.Item(i - 1))
        System.Environment.ExitCode = 2
      Next
    End If
    For Each p In parameters.UnknownOptions
      ' "?" or "help" given as an option shows short help and stops at once with exit code 1, even
      ' if other unknown options follow it.
      If p = "?" OrElse String.Equals(p, "help", StringComparison.OrdinalIgnoreCase) Then
        ShowHelp(1)
        System.Environment.ExitCode = 1
        Return False
      Else
        Console.WriteLine(My.Resources.Resources.UnknownOption, p)
        System.Environment.ExitCode = 2
      End If
    Next

    ' Any error recorded above, including by earlier code in this run, stops execution here.
    If System.Environment.ExitCode <> 0 Then
      Return False
    ElseIf parameters.Count = 1 Then
      ShowHelp(0)
      System.Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Help Then
      ' The second parameter chooses the help form: "chm", "online", or anything else for full
      ' console help.
      If String.Equals(parameters.Item(2), "chm", StringComparison.OrdinalIgnoreCase) Then
        ShowChmHelp()
      ElseIf String.Equals(parameters.Item(2), "online", StringComparison.OrdinalIgnoreCase) Then
        ShowOnlineHelp()
      Else
        ShowHelp(2)
      End If
      System.Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Unknown Then
      Console.WriteLine(My.Resources.Resources.UnknownMode, parameters(1))
      System.Environment.ExitCode = 2
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Handles modes that need no HTML cleaner settings and returns True when it handled the mode, so
  ''' Main stops; False sends the mode on to SecondModes.
  ''' </summary>
  Private Shared Function FirstModes(p As CommandLineParameters) As Boolean
    Dim continueModes As Boolean = True
    Select Case p.Mode
      Case CommandLineParameters.Modes.Stamp
        Dim executionStamp As Date = Now
        Dim format As String = "yyyyMMdd-HHmmss"
        ' The stamp's two parameters are order-flexible: an existing file first gives its last
        ' write time with an optional format second; otherwise the first is the format and the
        ' second an optional file. Example: "stamp data.csv" prints that file's time as
        ' yyyyMMdd-HHmmss.
        Dim fileName As String = p(2)
        Dim f2 As String = p(3)
        If Not String.IsNullOrEmpty(fileName) Then
          If File.Exists(fileName) Then
            executionStamp = File.GetLastWriteTime(fileName)
            If Not String.IsNullOrEmpty(f2) Then
              format = f2
            End If
          Else
            format = fileName
            If Not String.IsNullOrEmpty(f2) AndAlso File.Exists(f2) Then
              executionStamp = File.GetLastWriteTime(f2)
            End If
          End If
        End If
        Console.WriteLine(executionStamp.ToString(format, CultureInfo.InvariantCulture))
      Case CommandLineParameters.Modes.Version
        CheckVersion(p(2))
      Case CommandLineParameters.Modes.ShowWindow
        CommandLineParameters.DoShowWindow()
      Case CommandLineParameters.Modes.HideWindow
        CommandLineParameters.DoHideWindow()
      Case CommandLineParameters.Modes.MinimizeWindow
        CommandLineParameters.DoMinimizeWindow()
      Case CommandLineParameters.Modes.RestoreWindow
        CommandLineParameters.DoRestoreWindow()
      Case CommandLineParameters.Modes.Sleep
        Sleep(p)
      Case CommandLineParameters.Modes.ExecDefault, CommandLineParameters.Modes.ExecSQL, CommandLineParameters.Modes.ExecArray
        ' Registration data is loaded before execution, and the row limit is lifted before SqlExec
        ' runs.
        OpenRegFile()
        p.AllowUnlimitedRows()
        SqlExec.Exec(p)
        p.ExecOpenOutput()
      Case Else
        continueModes = False
    End Select
    Return continueModes
  End Function

  ''' <summary>
  ''' Handles the remaining modes after loading registration data. It returns False for an
  ''' unrecognized mode and skips ExecOpenOutput in that case.
  ''' </summary>
  Private Shared Function SecondModes(p As CommandLineParameters) As Boolean
    OpenRegFile()
    Select Case p.Mode
      Case CommandLineParameters.Modes.Download
        Convert.Download(p)
      Case CommandLineParameters.Modes.Convert
        Convert.ConvertData(p)
      ' Import and Make run the same command generation.
      Case CommandLineParameters.Modes.Import
        Make.MakeCommands(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.Make
        Make.MakeCommands(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.GetSchema
        p.AllowUnlimitedRows()
        SqlExec.GetSchema(p)
      Case CommandLineParameters.Modes.EditConnections
        Select Case p.Location
          Case CommandLineParameters.ConnectionLocations.App
            StartConnectionManager(AppConfigHelper.GetConfigurationFileName())
          Case CommandLineParameters.ConnectionLocations.User
            StartConnectionManager(SqlExec.GetUserConfigurationFileName())
          ' Any location other than App or User, including Default, edits the local configuration
          ' file.
          Case Else
            StartConnectionManager(AppConfigHelper.GetLocalConfigurationFileName())
        End Select
      Case CommandLineParameters.Modes.ShowConnections
        ListConnections(p.Location, p.Server)
      Case CommandLineParameters.Modes.ShowProviders
        ListProviders(p.Server)
      Case CommandLineParameters.Modes.ShowConnection
        ' The third parameter, if given, selects the single property to print.
        ShowConnection(p.ConnectionName, p(3))
      Case CommandLineParameters.Modes.CreateDatabase
        SqlExec.CreateDatabase(p)
      Case CommandLineParameters.Modes.MakeCreate
        MakeCreate.Make(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.MakeFmt
        MakeFmt(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.MakeIni
        MakeIni(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.MakeBulk
        MakeBulk(p.Input, p.Output, p, p.Table)
      Case CommandLineParameters.Modes.MakeSelect
        MakeSelect(p.Input, p.Output, p, p.Table)
      Case CommandLineParameters.Modes.MakeAce
        MakeAce(p.Input, p.Output, p, p.Table)
      Case CommandLineParameters.Modes.MakeFmtPlus
        MakeFmtPlus(p)
      Case CommandLineParameters.Modes.MakeTableSelect
        Make.MakeTableSelect(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.GetAuthCode
        GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.GetAuthCode)
      Case CommandLineParameters.Modes.GetToken
        GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.GetToken)
      Case CommandLineParameters.Modes.RefreshToken
        GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.RefreshToken)
      Case CommandLineParameters.Modes.RevokeToken
        GetTokens.ExecTokenOperation(p, GetTokens.TokenOperation.RevokeToken)
      Case CommandLineParameters.Modes.ShowRoots
        Convert.ShowRoots(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.CleanHtml
        Convert.CleanHtml(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.ShowHtmlTables
        Convert.ShowHtmlTables(p.Input, p.Output, p)
      Case CommandLineParameters.Modes.DelIfHtml
        DeleteIfHtml(p.FileNameParameter(2))
      Case CommandLineParameters.Modes.DelIfEmpty
        DeleteIfEmpty(p.FileNameParameter(2))
      Case Else
        Return False
    End Select
    ' Runs after every handled mode.
    p.ExecOpenOutput()
    Return True
  End Function

  ''' <summary>
  ''' Echoes the command line with a "&gt; " prefix and the program name without its extension.
  ''' Arguments containing a space are quoted with inner quotes doubled, so a "b" c becomes "a ""b""
  ''' c"; AppendLine plus WriteLine leave a blank line after it.
  ''' </summary>
  Private Shared Sub Echo()
    Dim args() As String = Environment.GetCommandLineArgs
    Dim result As New StringBuilder("> ")
    result.Append(Path.GetFileNameWithoutExtension(args(0)))
    For i As Integer = 1 To args.Length - 1
      result.Append(" "c)
      If args(i).IndexOfAny({" "c}) >= 0 Then
        result.Append(""""c)
        result.Append(args(i).Replace("""", """"""))
        result.Append(""""c)
      Else
        result.Append(args(i))
      End If
    Next
    result.AppendLine()
    Console.WriteLine(result.ToString)
  End Sub

  ''' <summary>
  ''' Entry point. Exceptions are caught here and reported with exit code 3.
  ''' </summary>
  <STAThread>
  Public Shared Sub Main()
    Dim p As CommandLineParameters = Nothing
    Try
      Dim args() As String = Environment.GetCommandLineArgs
      p = New CommandLineParameters(args)
      If p.Echo Then
        Echo()
      End If

      If Not CanContinue(p) Then
        Exit Sub
      End If

      ' Provider visibility flags are set before any mode runs, since provider lookups in later
      ' modes depend on them.
      DynamicAssemblyLoader.HideSQLiteMessage = True
      DbProviders.ShowSqlClient = True
      DbProviders.ShowSnowflake = True
      DbProviders.ShowDBF = True
      DbProviders.ShowExcel = True

      ' A first parameter starting with "SELECT " and containing " FROM " after that is treated as
      ' a query to convert: the mode becomes Convert and the parameters are adjusted with
      ' UnshiftParameters.
      If p.Mode = CommandLineParameters.Modes.ExecDefault Then
        If p.Item(1).StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) AndAlso p.Item(1).IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) > 0 Then
          p.Mode = CommandLineParameters.Modes.Convert
          p.UnshiftParameters()
        End If
      End If

      If FirstModes(p) Then
        Exit Sub
      End If

      ' Loaded after FirstModes, so modes handled there never read the cleaner settings.
      LoadHtmlCleanerSettings(p)

      If SecondModes(p) Then
        Exit Sub
      End If
    Catch ex As Exception
      ' Window settings are restored before the error is printed; the Finally block restores them
      ' again on every path.
      p?.RestoreWindowSettings()
      System.Environment.ExitCode = 3
      ' Chooses which message to show: the table-required text, the inner message of a reflection
      ' invocation error, inner and outer messages when they differ, or the plain message.
      If TypeOf ex Is ArgumentNullException AndAlso ex.Message.Contains(My.Resources.Resources.TableRequired) Then
        Console.WriteLine(My.Resources.Resources.TableRequired)
      ElseIf TypeOf ex Is System.Reflection.TargetInvocationException AndAlso Not ex.InnerException Is Nothing Then
        Console.WriteLine(ex.InnerException.Message)
      ElseIf Not ex.InnerException Is Nothing AndAlso ex.Message <> ex.InnerException.Message Then
        Console.WriteLine(ex.InnerException.Message & Environment.NewLine & ex.Message)
      Else
        Console.WriteLine(ex.Message)
      End If
    Finally
      p?.RestoreWindowSettings()
      ' Under a debugger, waits for a key so the console output stays visible.
      If Diagnostics.Debugger.IsAttached Then
        Console.ReadKey(True)
      End If
    End Try
  End Sub
End Class
End Namespace
