#If NET6_0_OR_GREATER Then
Imports System.Diagnostics
Imports System.Globalization
Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Versioning
Imports System.Security
Imports System.Text
Imports Microsoft.Win32
#End If

Namespace RegisterProduct

    'Register options to application registry key (Current User) according - http://msdn.microsoft.com/en-us/library/windows/desktop/aa965884(v=vs.85).aspx
    Friend Class AppRegistryOptions
        ''' <summary>
        ''' Caches options named by an enum and persists them under one registry key of the current
        ''' user; write errors are ignored, so the cache can differ from the registry.
        ''' </summary>
        Private KeyName As String
        Private TargetType As Type
        Private OptionValues() As Object
        Private OptionStates() As OptionState

        Private Enum OptionState As Integer 'states of options according type on load and save
            NotInitialized 'option not loaded - default (initial) state
            Loaded 'option already loaded
            Changed 'option value been changed
            Delayed 'option changed and will be saved only on demand - to delay registry update
        End Enum

        Friend Sub New(ByVal root As String, ByVal options As Type)
            LoadOptions(root, options)
        End Sub
        Private Sub LoadOptions(ByVal root As String, ByVal options As Type)
            'restore object information
            KeyName = root
            TargetType = options

            'allocate value arrays
            Dim len As Integer = [Enum].GetValues(options).Length
            ReDim Me.OptionValues(len - 1)
            ReDim Me.OptionStates(len - 1)
        End Sub
        Friend Sub SaveOptions() 'save delayed options
            Dim names() As String = [Enum].GetNames(TargetType)
            For index As Integer = 0 To names.Length - 1
                If OptionStates(index) = OptionState.Delayed Then
                    ' The state is reset before writing, and write errors are swallowed, so a
                    ' failed save is never retried.
                    OptionStates(index) = OptionState.Loaded 'save only one time
                    SetRegistryValue(names(index), OptionValues(index), RegistryValueKind.Unknown)
                End If
            Next
        End Sub

        Friend Function GetValue(Of T)(ByVal name As T, ByVal defaultValue As Object) As Object
            ' The option is an enum member whose numeric value is the array index, so enum values
            ' must run 0 to n-1 without gaps, in the same order as the names from [Enum].GetNames.
            Dim index As Integer = CInt(CObj(name))
            ' The registry is read only once per option; later changes made by other processes are
            ' not seen.
            If OptionStates(index) = OptionState.NotInitialized Then
                OptionValues(index) = GetRegistryValue(Of T)(name, defaultValue)
                OptionStates(index) = OptionState.Loaded
            End If
            Return OptionValues(index)
        End Function
        Private Function GetRegistryValue(Of T)(ByVal name As T, ByVal defaultValue As Object) As Object
            ' Off Windows this returns the default. Registry.GetValue returns Nothing when the key
            ' is missing and the default when only the value is missing.
            Dim rawValue As Object = If(OperatingSystem.IsWindows, Registry.GetValue(KeyName, name.ToString, defaultValue), Nothing)
            Return If(rawValue, defaultValue)
        End Function

        Friend Sub SetValue(Of T)(ByVal name As T, ByVal value As Object)
            SetValue(name, value, False)
        End Sub
        Friend Sub SetValue(Of T)(ByVal name As T, ByVal value As Object, delayed As Boolean)
            Dim index As Integer = CInt(CObj(name))
            ' The comparison is against the cached value, not the registry. If the option was
            ' never read, the cache is Nothing, so any non-null value is written and Nothing is
            ' not.
            If Not Object.Equals(OptionValues(index), value) Then
                OptionValues(index) = value
                OptionStates(index) = If(delayed, OptionState.Delayed, OptionState.Changed)
                If delayed = False Then
                    SetRegistryValue(name, value, RegistryValueKind.Unknown)
                End If
            End If
        End Sub
        Private Sub SetRegistryValue(Of T)(ByVal name As T, ByVal value As Object, ByVal valueKind As RegistryValueKind)
            SetRegistryValue(name.ToString(), value, valueKind)
        End Sub
        Private Sub SetRegistryValue(ByVal name As String, ByVal value As Object, ByVal valueKind As RegistryValueKind)
            'switch to culture-invariant string representation of DateTime
            If value IsNot Nothing AndAlso TypeOf value Is Date Then
                Dim dateValue As Date = CDate(value)

                If dateValue.Date = Date.MinValue Then 'date not specified
                    value = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                ElseIf dateValue.Date = dateValue Then 'time not specified
                    value = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) 'date specified
                ElseIf dateValue.Date = Date.MinValue Then
                    value = dateValue.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                Else
                    value = dateValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End If
            End If
            Try
                If OperatingSystem.IsWindows Then
                    If value IsNot Nothing Then
                        ' RegistryValueKind.Unknown is zero, so it equals Nothing here and the
                        ' value is written without an explicit kind, letting the registry pick it
                        ' from the .NET type (Integer becomes a DWORD, String a string value).
                        If valueKind = Nothing Then
                            Registry.SetValue(KeyName, name, value)
                        Else
                            Registry.SetValue(KeyName, name, value, valueKind)
                        End If
                    Else
                        If Registry.GetValue(KeyName, name, Nothing) IsNot Nothing Then
                            ' KeyName must start with "HKEY_CURRENT_USER\" so that removing the
                            ' prefix leaves the subkey path OpenSubKey expects. The existence
                            ' check above ensures the key exists before opening it.
                            Registry.CurrentUser.OpenSubKey(KeyName.Replace("HKEY_CURRENT_USER\", ""), True).DeleteValue(name) 'Without error if not exists
                        End If
                    End If
                End If
            Catch ex As ArgumentException
                'value <> KEY_QUERY_VALUE, name length limit exceeded
            Catch ex As System.Security.SecurityException
                'The user does not have the permissions required to write to the registry key
            Catch ex As UnauthorizedAccessException
                'The user does not have the necessary registry rights
            End Try
        End Sub

        Friend Function MigrateOption(ByVal oldName As String, ByVal newName As String) As Boolean
            Try
                If OperatingSystem.IsWindows Then
                    Dim registryValue As Object = Registry.GetValue(KeyName, oldName, Nothing)
                    If registryValue IsNot Nothing Then
                        Registry.SetValue(KeyName, newName, registryValue)
                        Registry.CurrentUser.OpenSubKey(KeyName.Replace("HKEY_CURRENT_USER\", ""), True).DeleteValue(oldName) 'Without error if not exists
                        Return True
                    End If
                End If
            Catch ex As ArgumentException
                'value <> KEY_QUERY_VALUE, name length limit exceeded
            Catch ex As System.Security.SecurityException
                'The user does not have the permissions required to write to the registry key
            Catch ex As UnauthorizedAccessException
                'The user does not have the necessary registry rights
            End Try
            Return False
        End Function
        Friend Function RemoveOption(ByVal name As String) As Boolean
            Try
                If OperatingSystem.IsWindows Then
                    Dim registryValue As Object = Registry.GetValue(KeyName, name, Nothing)
                    If registryValue IsNot Nothing Then
                        Registry.CurrentUser.OpenSubKey(KeyName.Replace("HKEY_CURRENT_USER\", ""), True).DeleteValue(name) 'Without error if not exists
                        Return True
                    End If
                End If
            Catch ex As ArgumentException
                'value <> KEY_QUERY_VALUE, name length limit exceeded
            Catch ex As System.Security.SecurityException
                'The user does not have the permissions required to write to the registry key
            Catch ex As UnauthorizedAccessException
                'The user does not have the necessary registry rights
            End Try
            Return False
        End Function

        Friend Function GetStringValue(Of T)(ByVal name As T, ByVal defaultValue As String) As String
            Return CStr(GetValue(name, defaultValue))
        End Function
        Friend Function GetDateValue(Of T)(ByVal name As T, ByVal defaultValue As Date) As Date
            Dim rawValue As String = GetStringValue(name, Nothing)
            If String.IsNullOrEmpty(rawValue) = False Then
                Dim dateValue As Date
                ' The free-form parse accepts values not written by SetRegistryValue; anything
                ' unparsable falls back to the default.
                If Date.TryParseExact(rawValue, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) OrElse Date.TryParse(rawValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dateValue) Then
                    Return dateValue
                End If
            End If
            Return defaultValue
        End Function
        Friend Function GetBooleanValue(Of T)(ByVal name As T, ByVal defaultValue As Boolean) As Boolean
            Return GetNullableBooleanValue(name, defaultValue).Value
        End Function
        Friend Function GetNullableBooleanValue(Of T)(ByVal name As T, ByVal defaultValue As Nullable(Of Boolean)) As Nullable(Of Boolean)
            Dim rawValue As Object = GetValue(name, Nothing)
            If rawValue Is Nothing Then Return defaultValue
            If TypeOf rawValue Is Boolean Then
                Return CBool(rawValue)
            Else
                Dim stringValue As String = TryCast(rawValue, String)
                If stringValue IsNot Nothing Then
                    Dim boolValue As Boolean
                    If Boolean.TryParse(stringValue, boolValue) Then
                        ' The parsed value replaces the cached string so later reads skip parsing;
                        ' the state stays Loaded, so this does not cause a registry write.
                        OptionValues(CInt(CObj(name))) = boolValue
                        Return boolValue
                    End If
                ElseIf TypeOf rawValue Is Integer Then
                    Return CInt(rawValue) = 1
                End If
                Return defaultValue
            End If
        End Function
        Friend Function GetInt32Value(Of T)(ByVal name As T, ByVal defaultValue As Integer) As Integer
            Dim rawValue As Object = GetValue(name, Nothing)
            If rawValue Is Nothing Then Return defaultValue
            If TypeOf rawValue Is Integer Then
                Return CInt(rawValue)
            Else
                Dim intValue As Integer
                If Integer.TryParse(CStr(rawValue), NumberStyles.Integer, CultureInfo.InvariantCulture, intValue) Then
                    OptionValues(CInt(CObj(name))) = intValue
                    Return intValue
                End If
                Return defaultValue
            End If
        End Function
        Friend Function GetSingleValue(Of T)(ByVal name As T, ByVal defaultValue As Single) As Single
            Dim rawValue As Object = GetValue(name, Nothing)
            If rawValue Is Nothing Then Return defaultValue
            If TypeOf rawValue Is Single Then
                Return CSng(rawValue)
            Else
                Dim value As Single
                If Single.TryParse(CStr(rawValue), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                    OptionValues(CInt(CObj(name))) = value
                    Return value
                End If
                Return defaultValue
            End If
        End Function
    End Class

    ''' <summary>
    ''' Update schedule and state. LoadOptions must run before any option property is used, because
    ''' they all go through OptionCache.
    ''' </summary>
    Friend NotInheritable Class AutoUpdateOptions
        'logic related options not saved in registry
        Private Shared _Version As Version
        Private Shared _Enabled As Boolean

#Region " Options "
        'registry options
        Private Enum Options
            CheckPeriod
            LastCheck
            NextCheck
            SkipVersion
            ErrorCount
        End Enum

        Friend Shared ReadOnly Property Version() As Version
            Get
                If _Version Is Nothing Then
                    _Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
                End If
                Return _Version
            End Get
        End Property

        Friend Shared Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        'OptionsCache
        Private Shared OptionCache As AppRegistryOptions
        Friend Shared Sub LoadOptions(ByVal keyName As String)
            OptionCache = New AppRegistryOptions(keyName, GetType(Options))
            Enabled = True 'options is loaded and can be saved
        End Sub
        Friend Shared Sub SaveOptions()
            OptionCache.SaveOptions()
        End Sub

        Friend Shared Property CheckPeriod() As Integer
            Get
                ' Period codes are 0 none, 1 daily, 2 weekly, 3 monthly; 2 applies when the value
                ' is absent or unparsable.
                Return OptionCache.GetInt32Value(Options.CheckPeriod, 2) 'weekly
            End Get
            Set(ByVal value As Integer)
                OptionCache.SetValue(Options.CheckPeriod, value)
            End Set
        End Property
        Friend Shared Property LastCheck() As Date
            Get
                Return OptionCache.GetDateValue(Options.LastCheck, Nothing)
            End Get
            Set(ByVal value As Date)
                OptionCache.SetValue(Options.LastCheck, value)
            End Set
        End Property
        Friend Shared Property NextCheck() As Date
            Get
                Return OptionCache.GetDateValue(Options.NextCheck, Nothing)
            End Get
            Set(ByVal value As Date)
                OptionCache.SetValue(Options.NextCheck, value)
            End Set
        End Property
        Friend Shared Property SkipVersion() As String
            Get
                Return OptionCache.GetStringValue(Options.SkipVersion, Nothing)
            End Get
            Set(ByVal value As String)
                OptionCache.SetValue(Options.SkipVersion, value)
            End Set
        End Property
        Friend Shared Property ErrorCount() As Integer
            Get
                Return OptionCache.GetInt32Value(Options.ErrorCount, 0)
            End Get
            Set(ByVal value As Integer)
                OptionCache.SetValue(Options.ErrorCount, value)
            End Set
        End Property

#End Region

        Private Sub New()
        End Sub

        Friend Shared Sub SetReminder()
            Dim dateToday As Date = Date.Now.Date
            Select Case CheckPeriod
                Case 0 'None
                    NextCheck = dateToday.AddDays(1)
                Case 1 'Daily
                    NextCheck = dateToday.AddDays(1)
                Case Else 'Weekly and longer periods
                    NextCheck = dateToday.AddDays(7)
            End Select
        End Sub
        Friend Shared Sub SetNextCheck()
            Dim dateToday As Date = Date.Now.Date
            ' With period 0 or an unknown code, NextCheck is left unchanged.
            Select Case CheckPeriod
                Case 0 'None
                Case 1 'Daily
                    NextCheck = dateToday.AddDays(1)
                Case 2 'Weekly
                    NextCheck = dateToday.AddDays(7)
                Case 3 'Monthly
                    ' Monthly means a fixed 30 days, not a calendar month.
                    NextCheck = dateToday.AddDays(30)
            End Select
        End Sub
        Friend Shared Sub AddDay()
            Dim theDate As Date = Date.Now
            Dim dateToday As Date = theDate.Date
            NextCheck = dateToday.AddDays(1)
        End Sub

        'help to autoupdate and registration
        Friend Shared Function GetUpdateContentUrl(ByVal website As String, ByVal urlProductName As String, ByVal version As Version, ByVal registrationCode As String, ByVal computerId As Integer, ByVal language As String, ByVal versionOnly As Boolean) As Uri
            If String.IsNullOrEmpty(website) Then website = "www.updates.example"
            Dim updateUrl As String = If(IsUrl(website), Nothing, "https://") & website & If(website.Chars(website.Length - 1) = "/", "", "/") & "autoupdate/"
            Dim url As New StringBuilder
            urlProductName = urlProductName.Replace(".", "").ToLowerInvariant
            url.AppendFormat(CultureInfo.InvariantCulture, "{0}?product={1}&version={2}", updateUrl, urlProductName, version.ToString)
            ' A registration code takes precedence; the computer id is only sent when positive and
            ' no code is given.
            If Not String.IsNullOrEmpty(registrationCode) Then
                url.Append("&reg_code=")
                url.Append(Uri.EscapeDataString(registrationCode))
            ElseIf computerId > 0 Then
                url.Append("&computer_id=")
                url.Append(computerId)
            End If
            ' A language that is empty or a prefix of the current culture, such as "en" under
            ' "en-US", is replaced by the full culture name.
            If String.IsNullOrEmpty(language) OrElse CultureInfo.CurrentCulture.Name.StartsWith(language, StringComparison.OrdinalIgnoreCase) Then
                language = CultureInfo.CurrentCulture.Name
            End If
            url.Append("&language=")
            url.Append(Uri.EscapeDataString(language))
            If versionOnly Then url.Append("&version_only=true")
            Return New Uri(url.ToString)
        End Function
        Friend Shared Sub SetSecurityProtocol()
        End Sub

        Friend Shared Function DownloadString(address As Uri, ByRef response As String) As Boolean
            SetSecurityProtocol()
            Using wc As New WebClient
                Try
                    wc.Headers(HttpRequestHeader.UserAgent) = GetUserAgent()
                    wc.Encoding = Encoding.UTF8
                    response = wc.DownloadString(address)
                    Return True
                Catch ex As Exception
                    ' On failure the response holds the exception message rather than server
                    ' content, and no exception leaves this method.
                    response = ex.Message
                    Return False
                End Try
            End Using
        End Function

        Friend Shared Function GetUserAgent() As String
            Dim asmName As AssemblyName = Reflection.Assembly.GetExecutingAssembly.GetName
            Dim version As Version = asmName.Version
            Return String.Format(CultureInfo.InvariantCulture, "{0} {1}", asmName.Name, version.ToString(If(version.Build > 0, 3, 2)))
        End Function
        Friend Shared Function AutoUpdateExecutable() As String
            Return IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath), "AutoUpdate.exe")
        End Function
        Friend Shared Function CheckUpdatesRequired() As Boolean
            ' An unset NextCheck reads as Date.MinValue, so a first run always passes this test.
            If NextCheck > Date.Now Then Return False

            '1. Check Update once a day
            'Start auto-update process for application without active main form.
            'The most Windows programs is only for few minutes or a hour activity in day.
            'It is more likely that a user does not run programs per day, but will run at least once and check for possible updates.
            'A good approach is checking the update once a day to not delay update installation.
            If LastCheck = Date.Now.Date Then Return False

            '2. Do not start auto-update process if disabled
            If CheckPeriod = 0 Then Return False

            '3. Check error
            'Can be an unhandled exception that causes the auto-update process crash.
            'Must be ensured that there is no possibility that the auto-update process continues to prevent the application from running.
            'Therefore, if the auto-update fails immediately or repeatedly - do not restart the auto-update process.
            If ErrorCount > 10 Then Return False

            Return True
        End Function
        Friend Shared Function CheckUpdates(ByVal website As String, ByVal urlProductName As String, ByVal registrationCode As String, ByVal computerId As Integer, ByVal language As String, ByVal useInitialCheck As Boolean) As Boolean
            'useInitialCheck parameter is required to use only registry data

            ' Allowed check even if the app is run by a long-running process, not only by startup.
            ' Such processes can often run for several days. In this case, the check for possible update will not be performed for a long time.
            ' The problem can be exacerbated by logical errors in the application causing exceptions or infinite loops that cause the process crash and reset a status like a first run.
            ' Restart the app after 1 day can prevent against this case and can be acceptable for the most windows machines that often start and stop the app without a problem.

            'check conditions
            If useInitialCheck AndAlso Not CheckUpdatesRequired() Then Return False

            'set current date to prevent checks for multiple instances
            LastCheck = Date.Now.Date

            'start process
            Dim executable As String = AutoUpdateExecutable()
            If Not IO.File.Exists(executable) Then
                SetNextCheck()
                Return False
            End If

            'check newest version
            Dim requestUrl As Uri = GetUpdateContentUrl(website, urlProductName, AutoUpdateOptions.Version, registrationCode, computerId, language, True)
            Dim response As String = Nothing
            Dim newestVersion As Version = Nothing

            ' Both a failed download and a body that is not a version string count as errors.
            If Not DownloadString(requestUrl, response) OrElse Not Version.TryParse(response, newestVersion) Then
                'error has been occurred
                ErrorCount += 1
                Return False
            Else
                'the check succeeded, so the error counter is reset
                ErrorCount = 0

                'check required update condition
                If newestVersion <= AutoUpdateOptions.Version Then
                    SetNextCheck()
                    Return False
                End If

                Dim dm As Version = Nothing
                ' Only the exact skipped version is suppressed; any newer published version still
                ' starts the updater.
                If Version.TryParse(SkipVersion, dm) AndAlso newestVersion = dm Then
                    SetNextCheck()
                    Return False
                End If

                'start the process in function main flow
                Return StartExecutable(executable, Nothing)
            End If
        End Function
        Friend Shared Function StartCheckUpdates() As Boolean
            'set current date to prevent multiple instances
            LastCheck = Date.Now.Date

            Dim executable As String = AutoUpdateExecutable()
            If Not IO.File.Exists(executable) Then
                SetNextCheck()
                Return False
            ElseIf Environment.UserInteractive = False Then
                ' A non-interactive session is not counted as an error.
                Return False 'not interactive session, like autorun from windows setup
            ElseIf Not StartExecutable(executable, "/SilentCheck") Then
                ErrorCount += 1
                Return False
            End If
            Return True
        End Function
        Friend Shared Function StartExecutable() As Boolean
            Dim executable As String = AutoUpdateExecutable()
            If Not IO.File.Exists(executable) Then
                Return False
            Else
                Return StartExecutable(executable, Nothing)
            End If
        End Function
        Friend Shared Function StartExecutable(ByVal executable As String, ByVal arguments As String) As Boolean
            Try
                ' The updater runs in its own folder; True means only that it started, not that it
                ' finished.
                Diagnostics.Process.Start(New ProcessStartInfo(executable, arguments) With {.WorkingDirectory = IO.Path.GetDirectoryName(executable)})
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function
        Friend Shared Function IsUrl(ByVal value As String) As Boolean
            'Minimum length to verify is 15: "http://a.ab.abc"
            If (String.IsNullOrEmpty(value) OrElse value.Length < 15 OrElse
             value(6) <> "/"c OrElse value(0) <> "h"c OrElse value(1) <> "t"c OrElse
             value(2) <> "t"c OrElse value(3) <> "p"c) Then Return False

            If value(4) = "s"c Then
                Return value(5) = ":"c AndAlso value(7) = "/"c
            Else
                Return value(4) = ":"c AndAlso value(5) = "/"c
            End If
        End Function
    End Class
End Namespace
