' Keeps authentication data per service URL in memory, filled once from a connection-strings
' configuration file and from serialized strings that callers pass in. Each service URL maps to a
' dictionary in which one IAuthData sits under its serialized form and, when it is cached and
' named, also under its name. UpdateAuthData keeps both keys and merges newer parameters into the
' named instance, so callers share one object per name. GetAuthData triggers LoadCache, which
' feeds matching configuration entries through UpdateAuthData, and SaveConnectionString writes an
' entry back to the same file.
Imports System.Xml

Imports Galtario.Data.DbCore

Namespace Data.WebAuth

#Disable Warning CA1812
    Friend NotInheritable Class WebAuthCache

        Private Sub New()

        End Sub


        ''' <summary>
        ''' Names of the elements and attributes in the connection-string configuration file.
        ''' </summary>
        Private Class ConfigurationTerms

            Public Const Configuration As String = "name"
            Public Const ConnectionStrings As String = "connectionStrings"
            Public Const Add As String = "add"
            Public Const Name As String = "name"
            Public Const ProviderName As String = "providerName"
            Public Const ConnectionString As String = "connectionString"

            Public Sub New()

            End Sub

        End Class


        ''' <summary>
        ''' Outer keys are service URLs and are compared ordinally; inner keys are serialized
        ''' strings or auth names.
        ''' </summary>
        Private Shared ReadOnly Cache As New Dictionary(Of String, IDictionary(Of String, IAuthData))(StringComparer.Ordinal)
        Private Shared ReadOnly Serializer As IWebAuthSerializer = New WebAuthSerialization
        ''' <summary>
        ''' Set before the file is read, so a missing or unreadable file is not retried until
        ''' LoadCache runs with reload True.
        ''' </summary>
        Private Shared CacheLoaded As Boolean


        ''' <summary>
        ''' Lists the entries stored under a serialized-string key, leaving out the duplicate name
        ''' keys; an object filed under several serialized strings appears once for each.
        ''' </summary>
        Friend Shared Function GetAuthData(ByVal serviceUrl As String) As IList(Of IAuthData)
            Dim result As New List(Of IAuthData)

            If String.IsNullOrEmpty(serviceUrl) Then

                Return result

            End If

            LoadCache(False)

            Dim dic As IDictionary(Of String, IAuthData) = Nothing

            If Not Cache.TryGetValue(serviceUrl, dic) Then

                Return result

            End If

            For Each kv As KeyValuePair(Of String, IAuthData) In dic

                If kv.Key <> kv.Value?.Name Then
                    result.Add(kv.Value)
                End If

            Next kv

            Return result

        End Function


        ''' <summary>
        ''' Without a service URL, the data is only deserialized and nothing is cached; with one,
        ''' the cached instance is returned or created. The result is Nothing when deserialization
        ''' fails.
        ''' </summary>
        Friend Shared Function GetAuthData(ByVal serviceUrl As String, ByVal data As String) As IAuthData
            If String.IsNullOrEmpty(data) Then

                Return Nothing

            End If

            Dim authData As IAuthData = Nothing

            If String.IsNullOrEmpty(serviceUrl) Then

                authData = Serializer.ReadObject(data)
                If authData Is Nothing Then

                    Return Nothing

                End If

                authData.ConnectionString = data

                Return authData

            End If

            LoadCache(False)
            UpdateAuthData(serviceUrl, data, authData)

            Return authData

        End Function


        Friend Shared Sub UpdateAuthData(ByRef authData As IAuthData)

            If authData Is Nothing Then

                Return

            End If

            UpdateAuthData(authData.ServiceUrl, authData.ConnectionString, authData)

        End Sub

        ''' <summary>
        ''' Finds or creates the IAuthData for data under serviceUrl and returns it through
        ''' authData. A cached, named object is swapped for the instance already held under its
        ''' name, so every caller ends up with the same object.
        ''' </summary>
        Friend Shared Sub UpdateAuthData(ByVal serviceUrl As String, ByVal data As String, ByRef authData As IAuthData)
            If String.IsNullOrEmpty(serviceUrl) Then

                Return

            End If

            If authData Is Nothing AndAlso String.IsNullOrEmpty(data) Then

                Return

            End If

            Dim dic As IDictionary(Of String, IAuthData) = Nothing
            If Not Cache.TryGetValue(serviceUrl, dic) Then

                dic = New Dictionary(Of String, IAuthData)(StringComparer.Ordinal)
                Cache(serviceUrl) = dic

            End If

            ' A passed-in authData skips both the lookup and deserialization.
            If authData Is Nothing AndAlso Not dic.TryGetValue(data, authData) Then

                authData = Serializer.ReadObject(data)

                If authData Is Nothing Then

                    Return

                End If

                authData.ConnectionString = data

            End If

            Dim cachedData As IAuthData = Nothing
            If authData.Cached AndAlso Not String.IsNullOrEmpty(authData.Name) Then
                If Not dic.TryGetValue(authData.Name, cachedData) Then

                    dic(authData.Name) = authData

                Else

                    If Not ReferenceEquals(authData, cachedData) Then

                        ' The newer LastUpdate wins. Newer parameters and connection string are
                        ' copied into the existing instance, so references already handed out see
                        ' them; the older incoming object is dropped.
                        If cachedData.LastUpdate < authData.LastUpdate Then

                            cachedData.SetParams(authData.GetParams(True))
                            cachedData.ConnectionString = authData.ConnectionString
                            authData = cachedData

                        Else

                            authData = cachedData

                        End If

                    End If

                End If

            End If

            ' The serialized string always points at the final instance, including the shared
            ' named one after a merge.
            dic(data) = authData

        End Sub

        ''' <summary>
        ''' Serializes lazily and stores the result in ConnectionString, so later calls return the
        ''' same string without serializing again.
        ''' </summary>
        Friend Shared Function GetSerializedAuthData(ByVal authDataObject As Object) As String
            Dim authData As IAuthData = TryCast(authDataObject, IAuthData)

            If authData Is Nothing Then

                Return Nothing

            End If

            If String.IsNullOrEmpty(authData.ConnectionString) Then

                authData.ConnectionString = Serializer.WriteObject(authData)

            End If

            Return authData.ConnectionString

        End Function


        Friend Shared Sub LoadCache(ByVal reload As Boolean)

            LoadCache(ConfigurationFileName, GaltarioWebDataProviderName, reload)

        End Sub

        ''' <summary>
        ''' Reloading does not clear the cache; entries read again are merged through
        ''' UpdateAuthData.
        ''' </summary>
        Friend Shared Sub LoadCache(ByVal configFileName As String, ByVal providerName As String, ByVal reload As Boolean)

            If CacheLoaded AndAlso Not reload Then

                Return

            End If

            CacheLoaded = True

            If Not IO.File.Exists(configFileName) Then

                Return

            End If

            Dim doc As New XmlDocument()
            Dim connectionStrings As XmlNodeList
            Try

                doc.Load(configFileName)

            Catch ex As Exception

                Return

            End Try

            connectionStrings = doc.SelectNodes("configuration/connectionStrings/add")

            For Each node As XmlNode In connectionStrings
                Dim display As XmlAttributeCollection = node.Attributes
                Dim name As String = display("name")?.Value
                If String.IsNullOrEmpty(name) Then
                    Continue For
                End If

                ' Only entries whose providerName matches, ignoring case, are loaded; a missing
                ' attribute never matches a non-empty provider name.
                If Not String.Equals(
                    display("providerName")?.Value,
                    providerName,
                    StringComparison.OrdinalIgnoreCase) Then

                    Continue For

                End If

                Dim connectionString As String = display("connectionString")?.Value
                LoadFromConnectionString(connectionString)
            Next node

        End Sub

        ''' <summary>
        ''' Entries without a name are skipped. An entry whose ServiceUrl is empty is skipped later
        ''' by UpdateAuthData.
        ''' </summary>
        Private Shared Sub LoadFromConnectionString(ByVal connectionString As String)
            Dim authData As IAuthData = WebAuthSerialization.CreateFromConnectionString(connectionString)
            If authData Is Nothing Then

                Return

            End If

            If String.IsNullOrEmpty(authData.Name) Then

                Return

            End If

            authData.ConnectionString = connectionString
            UpdateAuthData(authData)
        End Sub


        Friend Shared Property GaltarioWebDataProviderName As String = "Galtario.Data.Web"
        Private Shared _ConfigurationFileName As String

        Friend Shared Function GetConfigurationFolder() As String

            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                IO.Path.Combine("Galtario", "Connections"))

        End Function

        Friend Shared Function GetDefaultConfigurationFileName() As String

            Return IO.Path.Combine(GetConfigurationFolder(), "Galtario.Data.Web.dll.config")

        End Function

        ''' <summary>
        ''' Defaults lazily to a config file under the user's local application data folder; setting
        ''' it to Nothing or empty brings the default back on the next read.
        ''' </summary>
        Friend Shared Property ConfigurationFileName As String
            Get
                If String.IsNullOrEmpty(_ConfigurationFileName) Then

                    _ConfigurationFileName = GetDefaultConfigurationFileName()

                End If
                Return _ConfigurationFileName
            End Get
            Set(value As String)
                _ConfigurationFileName = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the entry under its name with the configured provider name; the error message is
        ''' discarded, and only the returned flag reaches the caller.
        ''' </summary>
        Friend Shared Function SaveConnectionString(ByVal authData As IAuthData) As Boolean
            Dim errorMessage As String = Nothing
            Return AppConfigHelper.SaveConnectionString(ConfigurationFileName, authData.Name, GaltarioWebDataProviderName, authData.ConnectionString, errorMessage)

        End Function

    End Class
#Enable Warning CA1812

End Namespace
