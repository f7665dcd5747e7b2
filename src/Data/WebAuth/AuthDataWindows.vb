' Windows authentication that either sends an explicit user name and password or holds the AskUser
' or AskPass placeholders, for which SetRequestAuth attaches nothing through CoreAuthWindows.
' SetRequestAuth marks the credentials as used; a later interactive RenewAuth then prompts through
' CoreAuthWindows, stores the answer and clears the flag.
Option Strict On
Option Explicit On
Option Infer On

Imports Galtario.Helpers
Imports System.Net

Namespace Data.WebAuth
Friend Class AuthDataWindows
  Inherits AuthDataBaseUserPassword

  Friend Const AskUser As String = "AskUser"
  Friend Const AskPass As String = "AskPass"
  ''' <summary>
  ''' Shared by all instances and fetched lazily; an empty result is looked up again on the next
  ''' read.
  ''' </summary>
  Private Shared _DomainUserName As String

  ''' <summary>
  ''' Tells RenewAuth whether any request has been made with the current credentials since they were
  ''' last set.
  ''' </summary>
  Private CredentialUsed As Boolean

  Private Shared ReadOnly Property DomainUserName As String
    Get
      If String.IsNullOrEmpty(_DomainUserName) Then _DomainUserName = CoreAuthWindows.GetDomainUserName()
      Return _DomainUserName
    End Get
  End Property

  Public Overrides ReadOnly Property DisplayName As String
    Get
      ' With no user name the display falls back to the domain user name.
      If String.IsNullOrEmpty(UserName) Then Return MyBase.DisplayName & " - " & DomainUserName
      ' Placeholder values are never shown as a user name.
      If String.Equals(UserName, AskUser, StringComparison.OrdinalIgnoreCase) _
      OrElse String.Equals(Password, AskPass, StringComparison.OrdinalIgnoreCase) _
      Then Return MyBase.DisplayName
      Return MyBase.DisplayName & " - " & UserName
    End Get
  End Property

  Public Sub New()
    MyBase.New(HttpAuthenticationMethod.Windows)
  End Sub

  Friend Sub New(username As String, password As String)
    MyBase.New(HttpAuthenticationMethod.Windows, username, password)
  End Sub

  Friend Overrides Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean
    CredentialUsed = True
    If String.Equals(UserName, AskUser, StringComparison.OrdinalIgnoreCase) _
    OrElse String.Equals(Password, AskPass, StringComparison.OrdinalIgnoreCase) _
    Then Return True
    Return CoreAuthWindows.SetRequestAuth(request, UserName, Password, False)
  End Function

  Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String,
                                      statusCode As Integer, interactive As Boolean,
                                      ByRef message As String) As Boolean
    ' No request has used the credentials yet, so report success without prompting.
    If CredentialUsed = False Then Return True
    If Not interactive Then Return False
    Dim newUserName As String = String.Empty
    Dim newPassword As String = String.Empty
    ' Both values are replaced only when the prompt returns True; otherwise the old credentials
    ' stay.
    If CoreAuthWindows.GetAuthData(url, newUserName, newPassword, False) = False Then Return False
    UserName = newUserName
    Password = newPassword
    CredentialUsed = False
    LastUpdate = Date.Now
    Return True
  End Function


End Class
End Namespace
