' Holds the OAuth 1.0 protocol parameters for one signed request and lists them under their
' protocol names for signature generation. Each instance draws its nonce and timestamp once, in
' the constructor, so callers create a new instance per request and read the same values back for
' the Authorization header.
Imports System.ComponentModel

Namespace Data.WebAuth

  Friend Class OAuth1Parameters

    ''' <summary>
    ''' Reusing an instance across requests would repeat its nonce and timestamp.
    ''' </summary>
    Public Sub New()
      ' assign default values in the field set
      OAuthNonce = OAuthBase.GenerateNonce()
      OAuthTimestamp = OAuthBase.GenerateTimeStamp()
    End Sub

#Region " PROPERTIES "

    Public Property OAuthConsumerKey As String
    Public Property OAuthToken As String
    Public Property OAuthVerifier As String
    Public Property OAuthCallback As String
    Public Property OAuthSessionHandle As String
    Public Property OAuthTimestamp As String
    Public Property OAuthNonce As String
    Public Property OAuthSignatureMethod As String = "HMAC-SHA1"
    Public Property OAuthVersion As String = "1.0"

    ''' <summary>
    ''' Builds a new list on each read. oauth_token is included whenever it is not Nothing, even
    ''' when empty, while every other entry is skipped when empty; signature method and version
    ''' default to HMAC-SHA1 and 1.0.
    ''' </summary>
    Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
      Get
        Dim list As New List(Of KeyValuePair(Of String, String))
        If Not String.IsNullOrEmpty(Me.OAuthConsumerKey) Then list.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", Me.OAuthConsumerKey))
        If Me.OAuthToken IsNot Nothing Then list.Add(New KeyValuePair(Of String, String)("oauth_token", Me.OAuthToken))
        If Not String.IsNullOrEmpty(Me.OAuthVerifier) Then list.Add(New KeyValuePair(Of String, String)("oauth_verifier", Me.OAuthVerifier))
        If Not String.IsNullOrEmpty(Me.OAuthCallback) Then list.Add(New KeyValuePair(Of String, String)("oauth_callback", Me.OAuthCallback))
        If Not String.IsNullOrEmpty(Me.OAuthSessionHandle) Then list.Add(New KeyValuePair(Of String, String)("oauth_session_handle", Me.OAuthSessionHandle))
        If Not String.IsNullOrEmpty(Me.OAuthTimestamp) Then list.Add(New KeyValuePair(Of String, String)("oauth_timestamp", Me.OAuthTimestamp))
        If Not String.IsNullOrEmpty(Me.OAuthNonce) Then list.Add(New KeyValuePair(Of String, String)("oauth_nonce", Me.OAuthNonce))
        If Not String.IsNullOrEmpty(Me.OAuthSignatureMethod) Then list.Add(New KeyValuePair(Of String, String)("oauth_signature_method", Me.OAuthSignatureMethod))
        If Not String.IsNullOrEmpty(Me.OAuthVersion) Then list.Add(New KeyValuePair(Of String, String)("oauth_version", Me.OAuthVersion))
        Return list
      End Get
    End Property

#End Region

  End Class

End Namespace
