Imports System.Data.Common
Imports System.Security
Imports Galtario.Helpers

Namespace Data.WebAuth
  ''' <summary>
  ''' Converts IAuthData objects to and from text. Reading accepts JSON, optionally preceded by the
  ''' AuthData prefix and a method name, or connection-string syntax, while writing picks the format
  ''' from SerializeAsNamedJson.
  ''' </summary>
  Friend Class WebAuthSerialization
    Implements IWebAuthSerializer

    ''' <summary>
    ''' Delegates to CreateFromString, so either input format is accepted whatever
    ''' SerializeAsNamedJson is set to.
    ''' </summary>
    Friend Function ReadObject(data As String) As IAuthData Implements IWebAuthSerializer.ReadObject
      Return WebAuthSerialization.CreateFromString(data)
    End Function

    ''' <summary>
    ''' A null object yields Nothing rather than an empty string; the connection-string branch
    ''' writes params with encrypted set to True.
    ''' </summary>
    Friend Function WriteObject(authData As IAuthData) As String Implements IWebAuthSerializer.WriteObject
      If authData Is Nothing Then Return Nothing
      If Me.SerializeAsNamedJson Then
        Return WriteAuthObjectAsNamedJson(authData)
      Else
        Return WriteAuthObjectAsConnectionString(authData)
      End If
    End Function

    ''' <summary>
    ''' Affects writing only; when False, the default, output uses connection-string syntax.
    ''' </summary>
    Friend Property SerializeAsNamedJson As Boolean

    #Region " Type name conversion "

    Private Const AuthDataPrefix As String = "AuthData"

    ''' <summary>
    ''' Shared map from each method to the concrete class instantiated for it, filled on first use
    ''' by LoadTypeNames.
    ''' </summary>
    Private Shared TypesByName As Dictionary(Of HttpAuthenticationMethod, Type)

    Private Shared Sub LoadTypeNames()
      ' The early return means the table is built once per process; a method with no entry here
      ' makes CreateAuthData return Nothing.
      If TypesByName IsNot Nothing Then Return
      TypesByName = New Dictionary(Of HttpAuthenticationMethod, Type)
      TypesByName(HttpAuthenticationMethod.Auto) = GetType(AuthDataAuto)
      TypesByName(HttpAuthenticationMethod.None) = GetType(AuthDataNone)
      TypesByName(HttpAuthenticationMethod.Windows) = GetType(AuthDataWindows)
      TypesByName(HttpAuthenticationMethod.Basic) = GetType(AuthDataBasic)
      TypesByName(HttpAuthenticationMethod.Forms) = GetType(AuthDataForms)
      TypesByName(HttpAuthenticationMethod.OAuth1) = GetType(AuthDataOAuth1)
      TypesByName(HttpAuthenticationMethod.OAuth2) = GetType(AuthDataOAuth2)
      TypesByName(HttpAuthenticationMethod.Custom) = GetType(AuthDataCustom)
    End Sub

    Friend Shared Function CreateAuthData(name As String) As IAuthData
      Dim am As HttpAuthenticationMethod
      ' The parse ignores case, so "basic" and "Basic" both give Basic; a numeric string also
      ' parses, and a value with no table entry then yields Nothing.
      If Not System.Enum.TryParse(Of HttpAuthenticationMethod)(name, True, am) Then
        Return Nothing
      Else
        Return CreateAuthData(am)
      End If
    End Function

    Friend Shared Function CreateAuthData(authMethod As HttpAuthenticationMethod) As IAuthData
      LoadTypeNames()
      Dim types As Type = Nothing
      If Not TypesByName.TryGetValue(authMethod, types) Then
        Return Nothing
      End If
      ' Passing True lets CreateInstance use a non-public parameterless constructor.
      Return DirectCast(Activator.CreateInstance(types, True), IAuthData)
    End Function

    #End Region

    #Region " Serialize and deserialize for external data and configuration "

    Friend Shared Function CreateFromConnectionString(connectionString As String) As IAuthData
      If String.IsNullOrEmpty(connectionString) Then Return Nothing
      Dim cb As New DbConnectionStringBuilder
      ' An invalid string raises ArgumentException, which is ignored; input without an auth_method
      ' key then returns Nothing.
      Try
        cb.ConnectionString = connectionString
      Catch ex As ArgumentException
        'don't add if invalid
      End Try
      If Not cb.ContainsKey("auth_method") Then Return Nothing
      ' An unknown method name makes CreateAuthData return Nothing, SetConnectionString then does
      ' nothing, and Nothing is returned.
      Dim authData As IAuthData = CreateAuthData(CStr(cb("auth_method")))
      SetConnectionString(authData, cb)
      Return authData
    End Function

    Friend Shared Function CreateFromString(data As String) As IAuthData
      If String.IsNullOrEmpty(data) Then Return Nothing
      data = data.Trim()
      ' Text no longer than the eight-character prefix is rejected before format detection.
      If data.Length <= AuthDataPrefix.Length Then Return Nothing
      Dim jsonIndex As Integer = -1
      'find json start if possible
      If data(data.Length - 1) = "}"c Then
        ' JSON is assumed only when the trimmed text ends with "}". For example
        ' "AuthDataBasic{...}" gives jsonIndex 13 with a valid prefix, "{...}" gives 0, and
        ' "Xyz{...}" is reset to -1 and retried as a connection string.
        jsonIndex = data.IndexOf("{"c)
        If jsonIndex > 0 AndAlso Not data.StartsWith(AuthDataPrefix, StringComparison.OrdinalIgnoreCase) Then
          'invalid name before json start
          jsonIndex = -1
        End If
      End If
      If jsonIndex = -1 Then
        'try as connection string
        Return CreateFromConnectionString(data)
      End If
      ' For prefixed input only the JSON part is parsed, and the Replace strips a trailing
      ' Encrypted from keys while marking their values. For example "passwordEncrypted":"abc"
      ' becomes "password":"UsrEncrypted@abc".
      Dim jsonData As String = If(
        jsonIndex = 0, data,
        data.Substring(jsonIndex).Replace("Encrypted"":""", """:""UsrEncrypted@")
        )
      Dim jsonDictionary As IDictionary(Of String, Object) = TryCast(JsonHelper.ParseJson(jsonData), IDictionary(Of String, Object))
      Dim authMethod As Object = Nothing
      ' With a prefix, the name between the prefix and "{" wins over any auth_method in the JSON;
      ' "AuthDataForms{...}" yields "Forms".
      If jsonIndex > 0 Then
        'overwrite is forced if prefix exist
        authMethod = data.Substring(AuthDataPrefix.Length, jsonIndex - AuthDataPrefix.Length)
      ElseIf jsonDictionary Is Nothing OrElse Not jsonDictionary.TryGetValue("auth_method", authMethod) Then
        'create requires json for authMethod
        Return Nothing
      End If
      Dim authData As IAuthData = CreateAuthData(CStr(authMethod))
      If authData IsNot Nothing Then authData.SetParams(jsonDictionary)
      Return authData
    End Function

    Friend Shared Function WriteAuthObjectAsNamedJson(authData As IAuthData) As String
      If authData Is Nothing Then Return Nothing
      ' Prefix, method name and JSON are joined with no separator, the shape CreateFromString
      ' detects; auth_method is not repeated inside the JSON.
      Dim s As String = AuthDataPrefix & authData.AuthMethod.ToString() &
                        JsonValueFormatter.GetJson(authData.GetParams(True), False)
      Return s
    End Function

    Friend Shared Function WriteAuthObjectAsJson(authData As IAuthData) As String
      If authData Is Nothing Then Return Nothing
      Dim d As IDictionary(Of String, Object) = authData.GetParams(True)
      ' Unlike the named form, the method is stored inside the JSON, so CreateFromString finds it
      ' through the dictionary when jsonIndex is 0.
      d("auth_method") = authData.AuthMethod
      Return JsonValueFormatter.GetJson(d, False)
    End Function

    Friend Shared Function WriteAuthObjectAsConnectionString(authData As IAuthData) As String
      Return GetConnectionString(authData, True)
    End Function

    Friend Shared Function GetConnectionString(authData As IAuthData, encrypted As Boolean) As String
      If authData Is Nothing Then Return Nothing
      Dim cb As New DbConnectionStringBuilder
      AddParams(cb, authData, encrypted)
      Return cb.ConnectionString
    End Function

    Private Shared Sub AddParams(cb As DbConnectionStringBuilder, authData As IAuthData,
                                 encrypted As Boolean)
      If authData Is Nothing Then Return
      ' auth_method is written first; params whose value is Nothing are skipped, so they are
      ' absent from the output rather than written empty.
      cb("auth_method") = authData.AuthMethod
      For Each kv As KeyValuePair(Of String, Object) In authData.GetParams(encrypted)
        If kv.Value Is Nothing Then Continue For
        cb(kv.Key) = kv.Value
      Next
    End Sub

    Friend Shared Sub SetConnectionString(authData As IAuthData, connectionString As String)
      Dim cb As New DbConnectionStringBuilder
      ' Here an ArgumentException from an invalid string propagates to the caller.
      cb.ConnectionString = connectionString
      SetConnectionString(authData, cb)
    End Sub

    Friend Shared Sub SetConnectionString(authData As IAuthData, cb As DbConnectionStringBuilder)
      If authData Is Nothing Then Return
      ' Keys are copied into a case-insensitive dictionary so SetParams can look them up
      ' regardless of casing; auth_method is passed along too, and a null builder gives an empty
      ' dictionary.
      Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      If cb IsNot Nothing Then
        For Each k As String In cb.Keys
          d(k) = cb(k)
        Next
      End If
      authData.SetParams(d)
    End Sub

    #End Region

  End Class
End Namespace
