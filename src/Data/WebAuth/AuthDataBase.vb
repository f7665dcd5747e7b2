' Holds the state that every authentication scheme shares: the method, service and tested URLs,
' the name, the cache flag and the last-update time. It also keeps a case-insensitive parameter
' dictionary that subclasses extend. GetParams writes the current properties into that dictionary
' and returns a copy. SetParams rebuilds the dictionary from stored values, reloads the properties
' and clears HasChanges. The request hooks do nothing and report success, and RenewAuth reports
' failure, so a scheme overrides only the steps it needs.
Imports System.Net
Imports System.Globalization

Namespace Data.WebAuth

	Friend MustInherit Class AuthDataBase
		Implements IAuthData

		Friend ReadOnly Property AuthMethod As Helpers.HttpAuthenticationMethod Implements IAuthData.AuthMethod
		Public Overridable ReadOnly Property DisplayName As String Implements IAuthData.DisplayName
			Get
				Return AuthMethod.ToString()
			End Get
		End Property
		Public Overridable ReadOnly Property ReadyToTest As Boolean Implements IAuthData.ReadyToTest
			Get
				Return True
			End Get
		End Property
		Public Property ServiceUrl As String Implements IAuthData.ServiceUrl
		Public Property TestedUrl As String Implements IAuthData.TestedUrl
		Public Property Name As String Implements IAuthData.Name
		Public Property ConnectionString As String Implements IAuthData.ConnectionString
		Public Property Cached As Boolean Implements IAuthData.Cached
		Public Property HasChanges As Boolean Implements IAuthData.HasChanges

		''' <summary>
		''' Setting LastUpdate marks the object changed and clears ConnectionString; SetParams
		''' writes this field directly, so loading does not raise HasChanges.
		''' </summary>
		Private _LastUpdate As Date
		Public Property LastUpdate As Date Implements IAuthData.LastUpdate
			Get
				Return _LastUpdate
			End Get
			Set(value As Date)
				_LastUpdate = value
				HasChanges = True
				ConnectionString = Nothing
			End Set
		End Property

		''' <summary>
		''' Keys compare ignoring case; keys loaded by SetParams that no property reads are kept and
		''' come back out of GetParams.
		''' </summary>
		Protected ReadOnly Parameters As IDictionary(Of String, Object)

		Public Overrides Function ToString() As String
			Return DisplayName
		End Function

		Protected Sub New(authMethod As Helpers.HttpAuthenticationMethod)
			Me.AuthMethod = authMethod
			Parameters = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		End Sub

		Friend Overridable Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object) Implements IAuthData.GetParams
			Parameters("auth_method") = AuthMethod.ToString
			' Empty properties remove their key instead of storing an empty value.
			If String.IsNullOrEmpty(ServiceUrl) Then Parameters.Remove("service_url") Else Parameters("service_url") = ServiceUrl
			If String.IsNullOrEmpty(TestedUrl) Then Parameters.Remove("tested_url") Else Parameters("tested_url") = TestedUrl
			If String.IsNullOrEmpty(Name) Then Parameters.Remove("name") Else Parameters("name") = Name
			If Cached Then Parameters("cached") = Cached Else Parameters.Remove("cached")
			If LastUpdate <> Nothing Then
				' Written as UTC with milliseconds, e.g. local 14:30:05 on a machine at UTC+2 is
				' written with time 12:30:05.000Z.
				Parameters("last_update") = LastUpdate.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", CultureInfo.InvariantCulture)
			Else
				Parameters.Remove("last_update")
			End If
			' A copy is returned so callers, subclasses included, can add keys without touching
			' Parameters.
			Return New Dictionary(Of String, Object)(Parameters, StringComparer.OrdinalIgnoreCase)
		End Function

		Friend Overridable Sub SetParams(values As IDictionary(Of String, Object)) Implements IAuthData.SetParams
			' auth_method is set before values are copied, so a stored auth_method overwrites it;
			' a null dictionary leaves only that key and keeps the current property values and
			' HasChanges.
			Parameters.Clear()
			Parameters("auth_method") = AuthMethod.ToString
			If values Is Nothing Then
				Exit Sub
			End If
			For Each item In values
				Parameters(item.Key) = item.Value
			Next
			Dim value As Object = Nothing
			ServiceUrl = If(Parameters.TryGetValue("service_url", value), CStr(value), Nothing)
			TestedUrl = If(Parameters.TryGetValue("tested_url", value), CStr(value), Nothing)
			Name = If(Parameters.TryGetValue("name", value), CStr(value), Nothing)
			_LastUpdate = Nothing
			' A Date is used as is and a string is parsed with the invariant culture; any other
			' type, or an unparsable string, leaves the value unset.
			If Parameters.TryGetValue("last_update", value) Then
				If TypeOf value Is Date Then
					_LastUpdate = CDate(value)
				ElseIf TypeOf value Is String AndAlso Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, _LastUpdate) Then
				End If
			End If
			Cached = False
			' Accepts a Boolean, a "true"/"false" string, or the Integer 1; anything else leaves
			' Cached False.
			If Parameters.TryGetValue("cached", value) Then
				If TypeOf value Is Boolean Then
					Cached = CBool(value)
				ElseIf TypeOf value Is String AndAlso Boolean.TryParse(CStr(value), Cached) Then
				ElseIf Equals(value, 1) Then
					Cached = True
				End If
			End If
			HasChanges = False
			ConnectionString = Nothing
		End Sub

		Friend Overridable Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean Implements IAuthData.SetUrlAuth
			Return True
		End Function

		Friend Overridable Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean Implements IAuthData.SetRequestAuth
			Return True
		End Function

		Friend Overridable Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean Implements IAuthData.UpdateCookie
			Return True
		End Function

		Friend Overridable Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer, interactive As Boolean, ByRef message As String) As Boolean Implements IAuthData.RenewAuth
			Return False
		End Function

		''' <summary>
		''' Two nulls are equal and a null x sorts first; otherwise x.CompareTo decides, and it puts
		''' a null y last.
		''' </summary>
		Public Function Compare(x As IAuthData, y As IAuthData) As Integer Implements IComparer(Of IAuthData).Compare
			If x Is Nothing AndAlso y Is Nothing Then Return 0
			If x Is Nothing Then Return -1
			Return x.CompareTo(y)
		End Function

		Public Function CompareTo(other As IAuthData) As Integer Implements IComparable(Of IAuthData).CompareTo
			If other Is Nothing Then
				Return 1
			End If
			' Requires other to derive from AuthDataBase; any other IAuthData makes the cast
			' throw.
			Dim rc = AuthMethod.CompareTo(DirectCast(other, AuthDataBase).AuthMethod)
			If rc <> 0 Then Return rc
			rc = DisplayName.CompareTo(other.DisplayName)
			Return rc
		End Function

	End Class

End Namespace
