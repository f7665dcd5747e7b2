Imports System.IO
Imports System.Reflection
Imports System.Xml

Namespace Data.DbCore

    ''' <summary>
    ''' One named connection of a configuration file (configuration/connectionStrings/add).
    ''' </summary>
    Friend NotInheritable Class ConnectionStringConfiguration

        Public Sub New(providerName As String, connectionString As String)
            Me.ProviderName = providerName
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property ProviderName As String
        Public ReadOnly Property ConnectionString As String

    End Class

    ''' <summary>
    ''' The appSettings of a configuration file, as OpenExeConfiguration read them. Keys ignore
    ''' case; a missing file gives no settings.
    ''' </summary>
    Friend NotInheritable Class AppConfig

        Friend Sub New(fileName As String)
            If Not File.Exists(fileName) Then Return
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            For Each node As XmlNode In doc.SelectNodes("configuration/appSettings/add")
                Dim key As String = node.Attributes("key")?.Value
                If String.IsNullOrEmpty(key) OrElse AppSettings.ContainsKey(key) Then Continue For
                AppSettings.Add(key, node.Attributes("value")?.Value)
            Next
        End Sub

        Public ReadOnly Property AppSettings As IDictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    End Class

    ''' <summary>
    ''' Reads and writes standard .config files: connections in configuration/connectionStrings/add
    ''' (name, providerName, connectionString) and settings in configuration/appSettings/add (key,
    ''' value). Connection names and setting keys ignore case; the first entry of a name wins.
    ''' </summary>
    Friend NotInheritable Class AppConfigHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The program's own file beside it, "&lt;assembly file&gt;.config" (gsqlcmd.dll.config),
        ''' or "&lt;name&gt;.exe.config" when that is missing, as DynamicAssemblyLoader reads it.
        ''' </summary>
        Friend Shared Function GetConfigurationFileName() As String
            Dim exePath As String = Assembly.GetExecutingAssembly.Location
            Dim configPath As String = exePath & ".config"
            If Not File.Exists(configPath) AndAlso configPath.EndsWith(".dll.config", StringComparison.OrdinalIgnoreCase) Then
                configPath = Path.ChangeExtension(exePath, ".exe.config")
            End If
            Return configPath
        End Function

        ''' <summary>
        ''' "&lt;program name&gt;.config" (gsqlcmd.config) in the working folder.
        ''' </summary>
        Friend Shared Function GetLocalConfigurationFileName() As String
            Return Path.Combine(Directory.GetCurrentDirectory(), Assembly.GetExecutingAssembly.GetName().Name & ".config")
        End Function

        ''' <summary>
        ''' The per-user file: exeName "Galtario\gsqlcmd" gives
        ''' %LOCALAPPDATA%\Galtario\gsqlcmd\gsqlcmd.config.
        ''' </summary>
        Friend Shared Function GetUserConfigurationFileName(exeName As String) As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.DoNotVerify), exeName)
            Return Path.Combine(folder, Path.GetFileName(exeName) & ".config")
        End Function

        ''' <summary>
        ''' False when the file or the name is missing; the ByRef values are set only on a hit.
        ''' </summary>
        Friend Shared Function FindConnectionString(fileName As String, connectionName As String, ByRef providerName As String, ByRef connectionString As String) As Boolean
            Dim conf As ConnectionStringConfiguration = Nothing
            If Not GetConnectionStrings(fileName).TryGetValue(connectionName, conf) Then Return False
            providerName = conf.ProviderName
            connectionString = conf.ConnectionString
            Return True
        End Function

        ''' <summary>
        ''' Empty for a missing file.
        ''' </summary>
        Friend Shared Function GetConnectionStrings(fileName As String) As IDictionary(Of String, ConnectionStringConfiguration)
            Dim result As New Dictionary(Of String, ConnectionStringConfiguration)(StringComparer.OrdinalIgnoreCase)
            If Not File.Exists(fileName) Then Return result
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            For Each node As XmlNode In doc.SelectNodes("configuration/connectionStrings/add")
                Dim name As String = node.Attributes("name")?.Value
                If String.IsNullOrEmpty(name) OrElse result.ContainsKey(name) Then Continue For
                result.Add(name, New ConnectionStringConfiguration(node.Attributes("providerName")?.Value, node.Attributes("connectionString")?.Value))
            Next
            Return result
        End Function

        Friend Shared Function OpenExeConfiguration() As AppConfig
            Return New AppConfig(GetConfigurationFileName())
        End Function

        ''' <summary>
        ''' A missing or unparsable value gives defaultValue.
        ''' </summary>
        Friend Shared Function GetAppSettingsBoolean(config As AppConfig, key As String, defaultValue As Boolean) As Boolean
            Return If(GetAppSettingsNullableBoolean(config, key, Nothing), defaultValue)
        End Function

        Friend Shared Function GetAppSettingsNullableBoolean(config As AppConfig, key As String, defaultValue As Boolean?) As Boolean?
            Dim result As Boolean
            If Boolean.TryParse(GetAppSettingsString(config, key, Nothing), result) Then Return result
            Return defaultValue
        End Function

        Friend Shared Function GetAppSettingsString(config As AppConfig, key As String, defaultValue As String) As String
            Dim value As String = Nothing
            If config IsNot Nothing AndAlso config.AppSettings.TryGetValue(key, value) Then Return value
            Return defaultValue
        End Function

        ''' <summary>
        ''' Adds the connection or updates the entry of the same name, creating the file and its
        ''' folder when missing. Returns False with the error in errorMessage.
        ''' </summary>
        Friend Shared Function SaveConnectionString(fileName As String, name As String, providerName As String, connectionString As String, ByRef errorMessage As String) As Boolean
            Try
                Dim doc As New XmlDocument()
                If File.Exists(fileName) Then
                    doc.Load(fileName)
                Else
                    doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                End If
                Dim root As XmlNode = doc.SelectSingleNode("configuration")
                If root Is Nothing Then root = doc.AppendChild(doc.CreateElement("configuration"))
                Dim section As XmlNode = root.SelectSingleNode("connectionStrings")
                If section Is Nothing Then section = root.AppendChild(doc.CreateElement("connectionStrings"))
                Dim entry As XmlElement = Nothing
                For Each node As XmlElement In section.SelectNodes("add")
                    If String.Equals(node.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase) Then
                        entry = node
                        Exit For
                    End If
                Next
                If entry Is Nothing Then
                    entry = doc.CreateElement("add")
                    entry.SetAttribute("name", name)
                    section.AppendChild(entry)
                End If
                entry.SetAttribute("providerName", providerName)
                entry.SetAttribute("connectionString", connectionString)
                Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
                Directory.CreateDirectory(folder)
                doc.Save(fileName)
                errorMessage = Nothing
                Return True
            Catch ex As Exception
                errorMessage = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
