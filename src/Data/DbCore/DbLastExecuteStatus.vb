' Keeps the status and message of the most recent database execution in Shared fields, so every
' caller in the process sees one value and each new write replaces the last. Public code reads
' them, and only this assembly sets them. For example, SetFromHttpStatusCode maps a web response
' code onto a status and a message. SimplifyMessage shortens error text that consists of a
' repeated block.
Imports System.Globalization
Imports Galtario.Data.DataServices

#If Not NETFRAMEWORK Then
Imports Galtario.Data.Providers.WebService
#End If


Namespace Data.DbCore

Friend NotInheritable Class DbLastExecuteStatus

	Private Shared _LastMessage As String

	Private Shared _LastStatus As DbExecuteStatus = DbExecuteStatus.NotInitialized

	Private Sub New()
	End Sub

	Public Shared Property LastStatus As DbExecuteStatus
		Get
			Return _LastStatus
		End Get
		Friend Set(value As DbExecuteStatus)
			_LastStatus = value
		End Set
	End Property

	Public Shared Property LastMessage As String
		Get
			Return _LastMessage
		End Get
		Friend Set(value As String)
			_LastMessage = value
		End Set
	End Property

	Friend Shared Function IsQueryRelated(status As DbExecuteStatus) As Boolean
		Return (status = DbExecuteStatus.SqlError) OrElse (status = DbExecuteStatus.NoPermission)
	End Function

	''' <summary>
	''' Counts back-to-back copies of the leading block, which runs up to the next reappearance of
	''' the first line. Example: "Err A\nErr A\nErr A\nTail" gives t = "Err A\n", i = 3 and
	''' secondIndex = 18, and returns "Err A (3)\nTail". A single copy returns s unchanged.
	''' </summary>
	Friend Shared Function SimplifyMessage(s As String) As String

		If String.IsNullOrEmpty(s) Then
			Return s
		End If

		' Find the first EOL or get out if it is one line
		Dim startIndex As Integer = s.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
		If startIndex < 0 Then
			Return s
		End If

		' Find the next occurrence of the first line
		Dim secondIndex As Integer = s.IndexOf(s.Substring(0, startIndex + 1), startIndex + 1, StringComparison.Ordinal)
		If secondIndex < 0 Then
			Return s
		End If

		' Find the minimum repeated portion of the message (t)
		Dim t As String = s.Substring(0, secondIndex)

		' Check if the message contains repetitions of t and count them
		Dim i As Integer = 1
		While (secondIndex < s.Length) AndAlso s.Substring(secondIndex).StartsWith(t, StringComparison.Ordinal)
			i += 1
			' Copies start at index 0, so the next copy must begin at i times the block length.
			secondIndex = i * t.Length
		End While

		If i = 1 Then
			Return s
		End If

		' Format the message output
		Dim u As String = t.TrimEnd()
		t = String.Format(CultureInfo.InvariantCulture, "{0} ({1}){2}", u, i, If(u.Length < t.Length, t.Substring(u.Length), ""))

		' Concats the rest of the message
		If secondIndex < s.Length Then
			Return t & s.Substring(secondIndex)
		End If

		Return t

	End Function

	Friend Shared Sub SetFromHttpStatusCode(statusCode As Integer)

		DbLastExecuteStatus.LastMessage = GetWebErrorMessage(statusCode)
		Select Case statusCode
			Case 200 ' Fine
				DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
			Case 404 ' Not found
				DbLastExecuteStatus.LastStatus = DbExecuteStatus.ServerNotFound
			Case 400, 401, 403 ' No permission to acces
				DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission
			Case Else
				DbLastExecuteStatus.LastStatus = DbExecuteStatus.GeneralError
		End Select

	End Sub

	''' <summary>
	''' Prefers the HttpStatusCode name, then the WebExceptionStatus name, then the bare number. For
	''' example, 404 gives "NotFound" and 999 gives "999".
	''' </summary>
	Friend Shared Function GetWebErrorMessage(statusCode As Integer) As String
		Dim message As String
		If [Enum].IsDefined(GetType(System.Net.HttpStatusCode), statusCode) Then
			message = CType(statusCode, System.Net.HttpStatusCode).ToString()
		ElseIf [Enum].IsDefined(GetType(System.Net.WebExceptionStatus), statusCode) Then
			message = CType(statusCode, System.Net.WebExceptionStatus).ToString()
		Else
			message = statusCode.ToString(CultureInfo.InvariantCulture)
		End If
		Return message
	End Function


End Class


End Namespace
