' Keeps the product's registration and install settings in the Windows registry, under a per-user
' key and a per-machine Registration key, and checks whether the stored codes are valid. Each
' setting is a member of the Options enum with a slot in OptionValues and OptionStates. A property
' getter reads the registry once and then serves the cached value until ClearCache runs, and a
' setter updates the cache and writes through. Reads come from GetKeyName, while writes and
' deletes go to UserKeyName; SetAllUsers and SetInstallDate use this split to put data in the
' machine key. Off Windows, registry access is skipped, so reads yield their defaults.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Reflection.Metadata
Imports System.Globalization
Imports System.Reflection

Namespace RegisterProduct
Friend NotInheritable Class RegRegistry
    ''' <summary>
    ''' Registry path that every write and delete targets; the ProductAndVersion setter rebuilds it,
    ''' and SetAllUsers swaps it for MachineKeyName for a while.
    ''' </summary>
    Friend Shared Property UserKeyName As String = "HKEY_CURRENT_USER\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
    ''' <summary>
    ''' Machine-wide counterpart read by SelectRegistryByRegisteredProduct and GetAllUsersValueFirst
    ''' and written by SetLocalMachineValue.
    ''' </summary>
    Friend Shared Property MachineKeyName As String = "HKEY_LOCAL_MACHINE\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"

    ''' <summary>
    ''' Key that every cached read uses; it starts on the per-user key, and
    ''' SelectRegistryByRegisteredProduct may move it to the machine key.
    ''' </summary>
    Private Shared _GetKeyName As String = UserKeyName
    Friend Shared Property GetKeyName As String
        Get
            Return _GetKeyName
        End Get
        Set
            _GetKeyName = Value
            ' A different key means the cached values belong to the old one, so they are dropped.
            ClearCache()
        End Set
    End Property

    Friend Shared Property RegCompanyKey As String = "Galtario\"

    ''' <summary>
    ''' Expected in the form "Name\Version", which is how Product and HasPreviousRegisteredVersions
    ''' parse it.
    ''' </summary>
    Private Shared _ProductAndVersion As String = "SaveToDB\7.0"

    <System.Reflection.Obfuscation(Feature:="-rename", Exclude:=False)>
    Friend Shared Property ProductAndVersion As String
        Get
            Return _ProductAndVersion
        End Get
        Set
            _ProductAndVersion = Value
            ' Both key names are rebuilt from the new string, so "X\7.0" gives "...Software\" +
            ' RegCompanyKey + "X\7.0\Registration". Reads then go back to the per-user key, and
            ' GetKeyName's setter clears the cache.
            UserKeyName = "HKEY_CURRENT_USER\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
            MachineKeyName = "HKEY_LOCAL_MACHINE\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
            GetKeyName = UserKeyName
        End Set
    End Property

    Friend Shared ReadOnly Property Product As String
        Get
            If String.IsNullOrEmpty(_ProductAndVersion) Then Return Nothing
            Dim p As Integer
            ' Takes the text before the first backslash, so "X\7.0" gives "X"; with no backslash
            ' the whole string is returned.
            p = _ProductAndVersion.IndexOf("\"C)
            Return If(p < 0, _ProductAndVersion, _ProductAndVersion.Substring(0, p))
        End Get
    End Property

    ''' <summary>
    ''' Picks the key whose stored codes pass IsCodeOK: the current key if it passes, otherwise the
    ''' machine key, otherwise the per-user key again. When the current key already is the machine
    ''' key and fails, it stays there.
    ''' </summary>
    Friend Shared Sub SelectRegistryByRegisteredProduct()
        If IsCodeOK() Then Return
        If GetKeyName = MachineKeyName Then Return
        GetKeyName = MachineKeyName
        If IsCodeOK() Then Return
        GetKeyName = UserKeyName
    End Sub

    Friend Shared Function HasPreviousRegisteredVersions() As Boolean
        If String.IsNullOrEmpty(_ProductAndVersion) Then Return False
        ' Only the two-part form "Name\Version" is handled; any other number of parts means no
        ' earlier versions are looked up.
        Dim a As String() = _ProductAndVersion.Split("\"C)
        If a.Length <> 2 Then Return False

        Dim last As Double
        If Not Double.TryParse(a(a.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, last) Then
            Return False
        End If

        ' Walks older major versions downward from one below the current one, so "X\7.0" probes
        ' 6.0, 5.0 and so on down to 1.0 in the per-user hive. It returns True at the first key
        ' that holds a RegistrationCode value. CInt rounds a fractional version before the
        ' subtraction.
        For i As Integer = CInt(last) - 1 To 1 Step -1
            Dim rkey As String = "HKEY_CURRENT_USER\Software\" + RegCompanyKey + a(0) + "\" + i.ToString("G", CultureInfo.InvariantCulture) + ".0\Registration"
            If OperatingSystem.IsWindows() Then
                If Registry.GetValue(rkey, "RegistrationCode", Nothing) Is Nothing Then Continue For
                Return True
            End If
            ' Off Windows the loop ends on its first pass with False.
            Return False
        Next
        Return False
    End Function

    Friend Shared Function IsCodeOK() As Boolean
        ' Verifies the codes against the major part of the running assembly's version.
        Return IsCodeOK(Assembly.GetExecutingAssembly.GetName.Version.Major)
    End Function

    Friend Shared Function IsCodeOK(version As String) As Boolean
        If String.IsNullOrEmpty(version) Then Return False

        Dim p As Integer
        p = version.IndexOf("."C)
        Dim majorVersion As Integer
        ' Keeps the text before the first dot, so "7.2.1" is parsed as 7. A leading dot (p = 0)
        ' leaves the whole string, which then fails to parse and gives False.
        Dim s As String = If(p > 0, version.Substring(0, p), version)
        If Not Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, majorVersion) Then
            Return False
        End If
        Return IsCodeOK(majorVersion)
    End Function

    Friend Shared Function IsCodeOK(majorVersion As Integer) As Boolean
        ' All three codes must be present before any verification runs. The activation code is
        ' checked against the major version, and the registration code against ProductCode and
        ' Licensee; both checks must pass.
        If String.IsNullOrEmpty(ProductCode) OrElse
                String.IsNullOrEmpty(RegistrationCode) OrElse
                String.IsNullOrEmpty(ActivationCode) Then Return False
        Return ACode.Verify(RegistrationCode, ActivationCode, majorVersion) AndAlso RCode.Verify(ProductCode, RegistrationCode, Licensee)
    End Function

    Friend Shared Function SubscriptionExpirationDate() As Date
        If String.IsNullOrEmpty(ActivationCode) Then Return Date.MaxValue
        ' An activation code without dots never expires. With three dot-separated parts the middle
        ' one holds the date; otherwise a first part of exactly eight characters does. Any other
        ' shape, or text that is not a valid yyyyMMdd date, also yields Date.MaxValue.
        Dim sa As String() = ActivationCode.Split("."C)
        If sa.Length = 1 Then Return Date.MaxValue
        Dim ds As String
        If sa.Length = 3 Then ' new
            ds = sa(1)
        ElseIf sa(0).Length = 8 Then ' old
            ds = sa(0)
        Else
            Return Date.MaxValue
        End If
        Dim result As Date
        If Date.TryParseExact(ds, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            Return result
        Else
            Return Date.MaxValue
        End If
    End Function

    Friend Shared Sub SetAllUsers()
        ' Copies the registration fields to the machine key. Values are first read through the
        ' current key, then UserKeyName is pointed at the machine key so the setters write there.
        Dim oldUserKeyName As String = UserKeyName
        Try
            Dim afname As String = FirstName
            Dim alastname As String = LastName
            Dim aemail As String = Email
            Dim acompany As String = Company
            Dim acountry As String = Country
            Dim astate As String = State
            Dim aProductCode As String = ProductCode
            Dim aActivationCode As String = ActivationCode
            Dim aRegistrationCode As String = RegistrationCode
            UserKeyName = MachineKeyName
            ' With the cache emptied, the setters' equality check fails for every non-empty value,
            ' so each is written to the machine key instead of being skipped as unchanged.
            ClearCache()

            FirstName = afname
            LastName = alastname
            Email = aemail
            Company = acompany
            Country = acountry
            State = astate
            ProductCode = aProductCode
            ActivationCode = aActivationCode
            RegistrationCode = aRegistrationCode
        Finally
            ' Restores the per-user write target and drops the cache filled by the copies, whether
            ' or not the copy finished.
            UserKeyName = oldUserKeyName
            ClearCache()
        End Try
    End Sub

    Friend Shared Sub SetInstallDate(allUsers As Boolean)
        Dim d As Date = InstallDate
        ' A new install date is recorded when none is stored or when the stored one is less than a
        ' minute old. Calls right after a first install therefore refresh it, and later calls keep
        ' the original.
        If d = Date.MinValue OrElse (d <= DateTime.Now AndAlso d.AddMinutes(1) > DateTime.Now) Then
            d = DateTime.Now
            Dim id As Integer = RCode.GetInstallId(d) ' Before saving the InstallDate Value

            ' Marking both slots unloaded makes the next InstallDate or InstallId read go back to
            ' the registry, where the machine key is checked first.
            OptionStates(Options.InstallDate) = OptionState.NotInitialized
            OptionStates(Options.InstallId) = OptionState.NotInitialized
            If OperatingSystem.IsWindows Then
                ' Machine-wide storage is tried only when allUsers is set, with the date stored as
                ' a QWORD from Date.ToBinary. If allUsers is false or either machine write fails,
                ' both values go to the per-user key instead. The OrElse short-circuits, so a
                ' failed date write skips the id write.
                If Not allUsers OrElse
                        (Not SetLocalMachineValue(Options.InstallDate.ToString, d.ToBinary, RegistryValueKind.QWord) OrElse
                        Not SetLocalMachineValue(Options.InstallId.ToString, id, RegistryValueKind.Unknown)) Then
                    InstallDate = d
                    InstallId = id
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per-slot cache state: NotInitialized forces a registry read on the next access, while Loaded
    ''' and Changed both serve the cached value.
    ''' </summary>
    Private Enum OptionState
        NotInitialized
        Loaded
        Changed
    End Enum

    ''' <summary>
    ''' One slot per Options member, sized by the last member AutoActivationLastResult (19 slots, 0
    ''' to 18). New members must go before it, or the arrays will be too small.
    ''' </summary>
    Private Shared ReadOnly OptionValues(Options.AutoActivationLastResult) As Object

    Private Shared ReadOnly OptionStates(Options.AutoActivationLastResult) As OptionState

    Friend Shared Sub ClearCache()
        ' Resets both arrays so every property reloads from GetKeyName on its next read.
        For i As Integer = 0 To OptionStates.GetUpperBound(0)
            OptionValues(i) = Nothing
            OptionStates(i) = OptionState.NotInitialized
        Next
    End Sub

    ''' <summary>
    ''' Member names double as registry value names through ToString, and their numeric values index
    ''' OptionValues and OptionStates. Renaming or reordering members therefore changes stored names
    ''' or slots.
    ''' </summary>
    Private Enum Options
        FirstName
        LastName
        Company
        Email
        Country
        State
        Role
        Subscribe
        ContactConsent
        ProductCode
        RegistrationCode
        ActivationCode
        InstallDate
        InstallId
        InstallVersion
        ComputerId

        AutoActivation
        AutoActivationLastDate
        AutoActivationLastResult
    End Enum

    Private Shared Function GetValue(name As Options, defaultValue As Object) As Object
        Dim optionIndex As Integer = CInt(name)
        ' Loads once per slot; later calls return the cached object even if the registry changed
        ' in between.
        If OptionStates(optionIndex) = OptionState.NotInitialized Then
            Select Case name
                ' Install date and id may live in the machine key, which wins over the current
                ' key.
                Case Options.InstallDate, Options.InstallId
                    OptionValues(optionIndex) = GetAllUsersValueFirst(name.ToString, defaultValue)
                Case Else
                    OptionValues(optionIndex) = GetValue(name.ToString, defaultValue)
            End Select
            OptionStates(optionIndex) = OptionState.Loaded
        End If
        Return OptionValues(optionIndex)
    End Function

    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing and the default when only the
    ''' value is missing. The callers reach this with a Nothing default, so a non-Nothing result is
    ''' a real machine value.
    ''' </summary>
    Private Shared Function GetAllUsersValueFirst(name As String, defaultValue As Object) As Object
        Dim allValue As Object
        If OperatingSystem.IsWindows Then
            allValue = Registry.GetValue(MachineKeyName, name, defaultValue)
        Else
            allValue = Nothing
        End If
        If allValue IsNot Nothing Then Return allValue

        ' Avoids reading the machine key a second time when GetKeyName already points at it.
        If MachineKeyName = GetKeyName Then Return defaultValue
        Return GetValue(name, defaultValue)
    End Function

    Private Shared Function GetValue(name As String, defaultValue As Object) As Object
        Dim value As Object
        If OperatingSystem.IsWindows Then
            value = Registry.GetValue(GetKeyName, name, defaultValue)
        Else
            value = Nothing
        End If
        ' Covers both a missing key and a non-Windows platform by returning the caller's default.
        Return If(value Is Nothing, defaultValue, value)
    End Function

    Private Shared Sub SetValue(name As Options, value As String)
        ' Blank or whitespace-only text becomes Nothing, which deletes the registry value; other
        ' text is stored trimmed.
        If String.IsNullOrWhiteSpace(value) Then SetValue(name, Nothing, RegistryValueKind.Unknown) : Return

        SetValue(name, value.Trim, RegistryValueKind.Unknown)
    End Sub

    Private Shared Sub SetValue(name As Options, value As Object)
        SetValue(name, value, RegistryValueKind.Unknown)
    End Sub

    Private Shared Sub SetValue(name As Options, value As Object, valueKind As RegistryValueKind)
        Dim optionIndex As Integer = CInt(name)
        ' Equals compares the boxed values, so writing the cached value again does no registry
        ' work. This includes writing Nothing while the slot is still unloaded.
        If Equals(OptionValues(optionIndex), value) Then Return
        OptionValues(optionIndex) = value
        OptionStates(optionIndex) = OptionState.Changed
        SetValue(name.ToString, value, valueKind)
    End Sub

    Private Shared Sub SetValue(name As String, value As Object, valueKind As RegistryValueKind)
        Try
            If OperatingSystem.IsWindows Then
                If value IsNot Nothing Then
                    ' An explicit kind wins. A Long, which is the ToBinary form of dates, is
                    ' stored as QWORD; for other values, Registry.SetValue picks the kind from the
                    ' value's type.
                    If valueKind <> RegistryValueKind.Unknown Then
                        Registry.SetValue(UserKeyName, name, value, valueKind)
                    ElseIf TypeOf value Is Long Then
                        Registry.SetValue(UserKeyName, name, value, RegistryValueKind.QWord)
                    Else
                        Registry.SetValue(UserKeyName, name, value)
                    End If
                ElseIf Not Registry.GetValue(UserKeyName, name, Nothing) Is Nothing Then
                    Dim rkey As RegistryKey
                    If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                        rkey = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                    Else
                        rkey = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                    End If
                    rkey.DeleteValue(name)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function SetLocalMachineValue(name As String, value As Object, valueKind As RegistryValueKind) As Boolean
        Try
            If OperatingSystem.IsWindows Then
                ' On 64-bit Windows the value goes to both the 32-bit and the 64-bit registry
                ' view, so processes of either bitness read it.
                Dim views As RegistryView() = If(Environment.Is64BitOperatingSystem,
                    New RegistryView() {RegistryView.Registry32, RegistryView.Registry64},
                    New RegistryView() {RegistryView.Registry32})
                Dim keyName As String = MachineKeyName.Replace("HKEY_LOCAL_MACHINE\", "")
                For Each view As RegistryView In views
                    Dim rbkey As RegistryKey = Nothing, rkey As RegistryKey = Nothing
                    Try
                        rbkey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                        rkey = rbkey.OpenSubKey(keyName, True)
                        ' A missing key is created for a write but skipped for a delete.
                        If rkey Is Nothing Then
                            If value Is Nothing Then
                                Continue For
                            Else
                                rkey = rbkey.CreateSubKey(keyName)
                            End If
                        End If
                        ' DeleteValue throws when the value is absent, which the outer Catch turns
                        ' into False.
                        If value Is Nothing Then
                            rkey.DeleteValue(name)
                        Else
                            rkey.SetValue(name, value, valueKind)
                        End If
                    Finally
                        rkey?.Close()
                        rbkey?.Close()
                    End Try
                Next
            End If
            ' True means every view was handled without an exception; on False, SetInstallDate
            ' falls back to the per-user key.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub RemoveValue(name As Options)
        RemoveValue(name.ToString)
    End Sub

    Friend Shared Sub RemoveValue(name As String)
        Try
            If OperatingSystem.IsWindows Then
                ' Works like SetValue with Nothing but leaves the cache alone, so a cached value
                ' survives until ClearCache or a reload.
                If Not Registry.GetValue(UserKeyName, name, Nothing) Is Nothing Then
                    Dim rkey As RegistryKey
                    If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                        rkey = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                    Else
                        rkey = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                    End If
                    rkey.DeleteValue(name)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function GetStringValue(name As Options, defaultValue As String) As String
        Return CStr(GetValue(name, CType(defaultValue, Object)))
    End Function

    Private Shared Function GetInt32Value(name As Options, defaultValue As Integer) As Integer
        ' Reads with a Nothing default so that absence can be detected. DWORD values come back as
        ' Integer; string values are parsed, and the parsed Integer is cached so the next read
        ' skips the parsing.
        Dim value As Object = GetValue(name, Nothing)
        If value Is Nothing Then
            Return defaultValue
        ElseIf TypeOf value Is Integer Then
            Return CInt(value)
        Else
            Dim IntValue As Integer
            If Integer.TryParse(CStr(value), NumberStyles.Integer, CultureInfo.InvariantCulture, IntValue) Then
                OptionValues(name) = IntValue
                Return IntValue
            Else
                Return defaultValue
            End If
        End If
    End Function

    Private Shared Function GetDateTimeValue(name As Options, defaultValue As Date) As Date
        ' Dates are stored as QWORD values from Date.ToBinary. A Long or a numeric string is
        ' turned back with Date.FromBinary, and the Date is cached so later reads return it
        ' directly.
        Dim value As Object = GetValue(name, Nothing)
        If value Is Nothing Then
            Return defaultValue
        ElseIf TypeOf value Is Date Then
            Return CDate(value)
        Else
            Dim longValue As Long
            If TypeOf value Is Long Then
                longValue = CLng(value)
            ElseIf Not Long.TryParse(CStr(value), NumberStyles.Integer, CultureInfo.InvariantCulture, longValue) Then
                Return defaultValue
            End If
            OptionValues(name) = Date.FromBinary(longValue)
            Return CDate(OptionValues(name))
        End If
    End Function

    Friend Shared ReadOnly Property Licensee As String
        Get
            ' Joins the stored names with single spaces without trimming, so a missing part leaves
            ' an extra space; IsCodeOK verifies against this exact string.
            Return FirstName + " " + LastName + " " + Company
        End Get
    End Property

    Friend Shared Property FirstName As String
        Get
            Return GetStringValue(Options.FirstName, Nothing)
        End Get
        Set
            SetValue(Options.FirstName, Value)
        End Set
    End Property
    Friend Shared Property LastName As String
        Get
            Return GetStringValue(Options.LastName, Nothing)
        End Get
        Set
            SetValue(Options.LastName, Value)
        End Set
    End Property
    Friend Shared ReadOnly Property FullName As String
        Get
            ' Trim removes the space left over when one of the names is missing.
            Return (FirstName + " " + LastName).Trim
        End Get
    End Property

    Friend Shared Property Company As String
        Get
            Return GetStringValue(Options.Company, Nothing)
        End Get
        Set
            SetValue(Options.Company, Value)
        End Set
    End Property
    Friend Shared Property Email As String
        Get
            Return GetStringValue(Options.Email, Nothing)
        End Get
        Set
            SetValue(Options.Email, Value)
        End Set
    End Property

    Friend Shared Property Country As String
        Get
            Return GetStringValue(Options.Country, Nothing)
        End Get
        Set
            SetValue(Options.Country, Value)
        End Set
    End Property
    Friend Shared Property State As String
        Get
            Return GetStringValue(Options.State, Nothing)
        End Get
        Set
            SetValue(Options.State, Value)
        End Set
    End Property
    Friend Shared Property Role As Integer
        Get
            Return GetInt32Value(Options.Role, 0)
        End Get
        Set
            SetValue(Options.Role, CType(Value, Object))
        End Set
    End Property
    Friend Shared Property Subscribe As Integer
        Get
            Return GetInt32Value(Options.Subscribe, 0)
        End Get
        Set
            SetValue(Options.Subscribe, CType(Value, Object))
        End Set
    End Property

    Friend Shared Property ContactConsent As Integer
        Get
            ' Defaults to 1 when no value is stored.
            Return GetInt32Value(Options.ContactConsent, 1)
        End Get
        Set
            SetValue(Options.ContactConsent, CType(Value, Object))
        End Set
    End Property

    Friend Shared Property ProductCode As String
        Get
            Return GetStringValue(Options.ProductCode, Nothing)
        End Get
        Set
            SetValue(Options.ProductCode, Value)
        End Set
    End Property
    Friend Shared Property RegistrationCode As String
        Get
            Return GetStringValue(Options.RegistrationCode, Nothing)
        End Get
        Set
            SetValue(Options.RegistrationCode, Value)
        End Set
    End Property
    Friend Shared Property ActivationCode As String
        Get
            Return GetStringValue(Options.ActivationCode, Nothing)
        End Get
        Set
            SetValue(Options.ActivationCode, Value)
        End Set
    End Property

    Friend Shared Property InstallDate As Date
        Get
            Return GetDateTimeValue(Options.InstallDate, Date.MinValue)
        End Get
        Set
            ' Stored as the Long from Date.ToBinary, which SetValue writes as QWORD.
            SetValue(Options.InstallDate, Value.ToBinary, RegistryValueKind.Unknown)
        End Set
    End Property
    Friend Shared Property InstallId As Integer
        Get
            Return GetInt32Value(Options.InstallId, 0)
        End Get
        Set
            SetValue(Options.InstallId, CType(Value, Object))
        End Set
    End Property
    Friend Shared Property ComputerId As Integer
        Get
            Return GetInt32Value(Options.ComputerId, 0)
        End Get
        Set
            SetValue(Options.ComputerId, CType(Value, Object))
        End Set
    End Property
    Friend Shared Property InstallVersion As String
        Get
            Return GetStringValue(Options.InstallVersion, Nothing)
        End Get
        Set
            SetValue(Options.InstallVersion, Value)
        End Set
    End Property

    Friend Shared Property AutoActivation As Boolean
        Get
            ' An absent value counts as enabled because the default is 1; the setter stores 1 or
            ' 0.
            Return GetInt32Value(Options.AutoActivation, 1) > 0
        End Get
        Set
            SetValue(Options.AutoActivation, CType(If(Value, 1, 0), Object))
        End Set
    End Property
    Friend Shared Property AutoActivationLastResult As Integer
        Get
            Return GetInt32Value(Options.AutoActivationLastResult, 0)
        End Get
        Set
            SetValue(Options.AutoActivationLastResult, CType(Value, Object))
        End Set
    End Property
    Friend Shared Property AutoActivationLastDate As Date
        Get
            Return GetDateTimeValue(Options.AutoActivationLastDate, Date.MinValue)
        End Get
        Set
            SetValue(Options.AutoActivationLastDate, Value.ToBinary, RegistryValueKind.Unknown)
        End Set
    End Property

    ''' <summary>
    ''' Deletes both values from the UserKeyName key; their cached slots are left as they are.
    ''' </summary>
    Friend Shared Sub CleanLastAutoActivation()
        RemoveValue(Options.AutoActivationLastResult)
        RemoveValue(Options.AutoActivationLastDate)
    End Sub

    ''' <summary>
    ''' Scans every product and version subkey under the company key in the per-user hive and
    ''' returns the first Integer ComputerId found in a Registration subkey. It returns 0 when none
    ''' exists or off Windows. Enumeration order decides which value wins when several differ.
    ''' </summary>
    Friend Shared Function FindComputerId() As Integer
        If OperatingSystem.IsWindows Then
            Const registryPath As String = "Software\Galtario"
            Using rkey As RegistryKey = Registry.CurrentUser
                Using rsubkey As RegistryKey = rkey.OpenSubKey(registryPath)
                    If rsubkey Is Nothing Then Return 0
                    For Each c1 As String In rsubkey.GetSubKeyNames
                        Using rsubkey2 As RegistryKey = rkey.OpenSubKey(registryPath & "\" & c1)
                            For Each c2 As String In rsubkey2.GetSubKeyNames
                                Dim objValue As Object = Registry.GetValue("HKEY_CURRENT_USER\" & registryPath & "\" & c1 & "\" & c2 & "\Registration", "ComputerId", Nothing)
                                If objValue IsNot Nothing AndAlso TypeOf objValue Is Integer Then Return CInt(objValue)
                            Next
                        End Using
                    Next
                End Using
            End Using
        End If
        Return 0
    End Function

    Friend Shared Function GetRegistrationCode() As String
        ' Each name is trimmed and a missing one becomes empty; the three are joined with single
        ' spaces, and RCode.Code builds the code from ProductCode and that text.
        Dim FullName As String = FirstName?.Trim & " " & LastName?.Trim & " " & Company?.Trim
        Return RCode.Code(ProductCode, FullName)
    End Function

    ''' <summary>
    ''' Builds name=value pairs joined by &amp;, ending with the current culture name. Text fields
    ''' pass through CodeForMail, a Nothing value leaves the part after the equals sign empty, and
    ''' autoactivation=1 appears only when requested.
    ''' </summary>
    Friend Shared Function PackRegData(productVersion As String, registrationCode As String, autoActivation As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat(CultureInfo.InvariantCulture, "version={0}&", CodeForMail(productVersion))
        sb.AppendFormat(CultureInfo.InvariantCulture, "code={0}&", CodeForMail(registrationCode))
        sb.AppendFormat(CultureInfo.InvariantCulture, "firstname={0}&", CodeForMail(FirstName))
        sb.AppendFormat(CultureInfo.InvariantCulture, "lastname={0}&", CodeForMail(LastName))
        sb.AppendFormat(CultureInfo.InvariantCulture, "email={0}&", CodeForMail(Email))
        sb.AppendFormat(CultureInfo.InvariantCulture, "company={0}&", CodeForMail(Company))
        sb.AppendFormat(CultureInfo.InvariantCulture, "country={0}&", CodeForMail(Country))
        sb.AppendFormat(CultureInfo.InvariantCulture, "computerid={0}&", ComputerId)
        sb.AppendFormat(CultureInfo.InvariantCulture, "contactconsent={0}&", ContactConsent)
        If autoActivation Then sb.Append("autoactivation=1&")
        sb.AppendFormat(CultureInfo.InvariantCulture, "language={0}", CodeForMail(CultureInfo.CurrentCulture.Name))
        Return sb.ToString
    End Function

    Private Shared Function CodeForMail(value As String) As String
        ' Uri.EscapeDataString percent-encodes reserved characters, so & and = inside values
        ' cannot break the pairs; Nothing passes through and formats as empty.
        If value Is Nothing Then Return Nothing
        Return Uri.EscapeDataString(value)
    End Function
End Class
End Namespace
