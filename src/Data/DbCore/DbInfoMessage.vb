' Turns the provider-specific info and notice events of a database connection into one event
' carrying a plain Message string. AddInfoMessageHandler wraps the caller's handler in a
' DbInfoMessageHandler and binds that object's InfoMessageHandler method, by reflection, to the
' connection's InfoMessage event or, failing that, to its Notice event. When the provider raises
' the event, InfoMessageHandler builds a DbInfoMessageEventArgs from the raw arguments and passes
' it on. InternalInfoMessageHandler sends text produced by this code through the same handler.
Imports System.Data.Common
Imports System.Text
Imports Microsoft.VisualBasic.CompilerServices


Namespace Data.DbCore

''' <summary>
''' SQL server info message class to capture information from the connection
''' </summary>
Friend Class DbInfoMessageEventArgs
	Inherits EventArgs

	Public ReadOnly Property Message As String

	Public Sub New(ByVal message As String)
		Me.Message = message
	End Sub

	''' <summary>
	''' Reads the text by reflection, choosing the members by the argument's full type name, so no
	''' provider assembly has to be referenced. A Nothing argument leaves Message as Nothing, and a
	''' missing or mismatched member is swallowed, keeping whatever was set before the failure.
	''' </summary>
	Public Sub New(ByVal eventArgs As EventArgs)
		If eventArgs Is Nothing Then
			Exit Sub
		End If
		Try
			Dim typeName = eventArgs.GetType().ToString()
			Select Case typeName
				Case "MySql.Data.MySqlClient.MySqlInfoMessageEventArgs", "MySqlConnector.MySqlInfoMessageEventArgs"
					' MySQL reports its messages as entries of an errors array (a list in
					' MySqlConnector); each entry becomes one line.
					Dim errors = DirectCast(CallByName(eventArgs, "errors", CallType.Get), IEnumerable)
					Dim builder As New StringBuilder()
					For Each e As Object In errors
						builder.AppendLine(CStr(CallByName(e, "Message", CallType.Get)))
					Next
					Me.Message = builder.ToString()
				Case "Npgsql.NpgsqlNoticeEventArgs"
					Dim Notice = CallByName(eventArgs, "Notice", CallType.Get)
					If (Notice IsNot Nothing) Then
						Me.Message = CStr(CallByName(Notice, "MessageText", CallType.Get))
					End If
				Case Else
					Me.Message = CStr(CallByName(eventArgs, "Message", CallType.Get))
					' The listed driver prefixes are removed only when the marker is found after
					' the first character. For example, "[Microsoft][ODBC Driver 17 for SQL
					' Server][SQL Server]Changed database context." becomes "Changed database
					' context.".
					If Me.Message.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then
						Dim providerPrefix As String() = {
							"[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]",
							"[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]",
							"[Microsoft][ODBC SQL Server Driver][SQL Server]",
							"[Microsoft][SQL Server Native Client 11.0][SQL Server]",
							"[Microsoft][SQL Server Native Client 10.0][SQL Server]"
						}
						For Each item As String In providerPrefix
							Me.Message = Me.Message.Replace(item, "")
						Next
					End If
			End Select
		Catch ex As ArgumentException
		Catch ex As MissingMemberException
		End Try
	End Sub

End Class

''' <summary>
''' Initialization of the info event handler of the connection
''' </summary>
Friend Class DbInfoMessageHandler

	Private ReadOnly _InfoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)


	Public Sub New(ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs))
		Me._InfoMessageHandler = infoMessageHandler
	End Sub

	''' <summary>
	''' It is declared Public with an (Object, EventArgs) signature so that GetMethod finds it by
	''' name and CreateDelegate can bind it to provider event delegates whose argument types derive
	''' from EventArgs.
	''' </summary>
	Public Sub InfoMessageHandler(ByVal sender As Object, ByVal e As EventArgs)

		If Me._InfoMessageHandler Is Nothing Then
			Exit Sub
		End If

		Me._InfoMessageHandler(sender, New DbInfoMessageEventArgs(e))

	End Sub

	Public Sub InternalInfoMessageHandler(ByVal message As String)

		If Me._InfoMessageHandler Is Nothing Then
			Exit Sub
		End If

		Me._InfoMessageHandler(Me, New DbInfoMessageEventArgs(message))

	End Sub

	''' <summary>
	''' Returns Nothing only when no handler is given. Otherwise the wrapper is returned even if
	''' neither event could be attached, so a non-Nothing result does not prove a subscription.
	''' </summary>
	Friend Shared Function AddInfoMessageHandler(ByVal connection As DbConnection, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As DbInfoMessageHandler
		If infoMessageHandler Is Nothing Then
			Return Nothing
		End If

		Dim dbHandler As New DbInfoMessageHandler(infoMessageHandler)

		' The empty branches only set the order: the Notice event is tried only when attaching to
		' InfoMessage fails.
		If DbInfoMessageHandler.AttachInfoMessageHandler(connection, dbHandler) Then
		ElseIf DbInfoMessageHandler.AttachPostgreSqlInfoMessageHandler(connection, dbHandler) Then
		End If

		Return dbHandler
	End Function

	Friend Shared Function AttachInfoMessageHandler(ByVal connection As DbConnection, ByVal dbHandler As DbInfoMessageHandler) As Boolean
		Try
			' Find the event InfoMessage in the connection
			Dim eventInfo As System.Reflection.EventInfo = connection.GetType().GetEvent("InfoMessage")
			If eventInfo Is Nothing Then
				Return False
			End If

			' Get the event handler type
			Dim eventHandlerOwnerType As Type = eventInfo.EventHandlerType

			' Find the event handler creator
			Dim methodInfo As System.Reflection.MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
			If methodInfo Is Nothing Then
				Return False
			End If

			' Creates the delegate with the event handler
			Dim eventDelegate As [Delegate] = System.Delegate.CreateDelegate(eventHandlerOwnerType, dbHandler, methodInfo)

			' Attach the event handler to the connection
			eventInfo.RemoveEventHandler(connection, eventDelegate)
			' The removal just before this means that attaching the same wrapper twice leaves one
			' subscription, since delegates on the same target and method compare equal.
			eventInfo.AddEventHandler(connection, eventDelegate)

			Return True
		Catch ex As ArgumentException
			' CreateDelegate throws ArgumentException when InfoMessageHandler cannot bind to the
			' event's delegate type. This and each other listed failure return False, so the
			' caller moves on to the next event.
			Return False
		Catch ex2 As MemberAccessException
			Return False
		Catch ex3 As System.Reflection.AmbiguousMatchException
			Return False
		Catch ex4 As System.Security.SecurityException
			Return False
		End Try

		Return False
	End Function

	''' <summary>
	''' Follows the same steps as AttachInfoMessageHandler, applied to an event named Notice, whose
	''' arguments are the ones the Npgsql case of DbInfoMessageEventArgs reads.
	''' </summary>
	Friend Shared Function AttachPostgreSqlInfoMessageHandler(connection As DbConnection, dbHandler As DbInfoMessageHandler) As Boolean
		Try
			' Find the event Notice in the connection
			Dim eventInfo As System.Reflection.EventInfo = connection.GetType().GetEvent("Notice")
			If eventInfo Is Nothing Then
				Return False
			End If

			' Get the event handler type
			Dim eventHandlerOwnerType As Type = eventInfo.EventHandlerType

			' Find the event handler creator
			Dim methodInfo As System.Reflection.MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
			If methodInfo Is Nothing Then
				Return False
			End If

			' Creates the delegate with the event handler
			Dim eventDelegate As [Delegate] = System.Delegate.CreateDelegate(eventHandlerOwnerType, dbHandler, methodInfo)

			' Attach the event handler to the connection
			eventInfo.RemoveEventHandler(connection, eventDelegate)
			eventInfo.AddEventHandler(connection, eventDelegate)

			Return True
		Catch ex As ArgumentException
			Return False
		Catch ex2 As MemberAccessException
			Return False
		Catch ex3 As System.Reflection.AmbiguousMatchException
			Return False
		Catch ex4 As System.Security.SecurityException
			Return False
		End Try

		Return False
	End Function

End Class

End Namespace
