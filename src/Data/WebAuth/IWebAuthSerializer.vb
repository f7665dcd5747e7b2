' Declares web service authentication data and a serializer that converts it to a string and back.
' IAuthData inherits both IComparer and IComparable over itself, so instances can be ordered, and
' its Boolean methods return further text through a ByRef message.
Namespace Data.WebAuth

Friend Interface IAuthData
    Inherits IComparer(Of IAuthData)
    Inherits IComparable(Of IAuthData)

    ' Gets the display name of the WebService
    ' Used to show name to the user
    ReadOnly Property DisplayName() As String

    ' Indicates readiness to start auth testing
    ReadOnly Property ReadyToTest() As Boolean

    ''' <summary>
    ''' AuthMethod is read-only here, so it cannot be set through this interface.
    ''' </summary>
    ReadOnly Property AuthMethod() As Helpers.HttpAuthenticationMethod

    Property ServiceUrl() As String

    Property TestedUrl() As String

    Property Name() As String

    Property ConnectionString() As String

    Property Cached() As Boolean

    Property HasChanges() As Boolean

    Property LastUpdate() As Date

    Function GetParams(ByVal encrypted As Boolean) As IDictionary(Of String, Object)

    Sub SetParams(ByVal values As IDictionary(Of String, Object))

    ''' <summary>
    ''' The url is passed ByRef, so the method can hand back a changed url.
    ''' </summary>
    Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean

    Function SetRequestAuth(ByVal request As Net.HttpWebRequest, ByRef message As String) As Boolean

    Function UpdateCookie(ByVal url As String, ByVal cookie As String, ByRef message As String) As Boolean

    Function RenewAuth(ByVal url As String, ByVal location As String, ByVal authenticate As String, ByVal statusCode As Integer, ByVal interactive As Boolean, ByRef message As String) As Boolean

End Interface

Friend Interface IWebAuthSerializer

    Function ReadObject(ByVal data As String) As IAuthData

    Function WriteObject(ByVal authData As IAuthData) As String

End Interface
End Namespace
