Imports System.Data.Common
Imports System.Diagnostics


Namespace Data.DbCore

''' <summary>
''' Wrapper class for the SQL trace process
''' </summary>
Friend Class DbConnectTrace

	''' <summary>
	''' Boolean switch to activate the trace of the SQL query
	''' </summary>
	Friend Shared Property TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL commands")

	''' <summary>
	''' Lock object
	''' </summary>
	Private Shared ReadOnly TraceLock As New Object

	''' <summary>
	''' The Stop watch used for the trace process
	''' </summary>
	Private ReadOnly TraceStopWatch As New Stopwatch

	''' <summary>
	''' The SQL comman to trace
	''' </summary>
	Private TraceCommand As String


	''' <summary>
	''' Start the SQL query trace
	''' </summary>
	''' <param name="command">The DB command to trace</param>
	Friend Sub StartTrace(command As DbCommand)

		Me.StartTrace(command.CommandText)

	End Sub

	''' <summary>
	''' Start the SQL query trace
	''' </summary>
	''' <param name="message">The message or DB command SQL text</param>
	Friend Sub StartTrace(message As String)

		' When the switch is off nothing is recorded, so the stopwatch stays stopped and
		' FinishTrace also returns early.
		If Not TraceSQL.Enabled Then
			Exit Sub
		End If

		Me.TraceStopWatch.Restart()
		Me.TraceCommand = message

	End Sub

	''' <summary>
	''' Finish the SQL query trace and write the information collected in the output trace
	''' </summary>
	''' <param name="command">The DB command to trace</param>
	Friend Sub FinishTrace(command As DbCommand)

		If Not TraceSQL.Enabled Then
			Exit Sub
		End If

		' Without a matching StartTrace the stopwatch is not running, so an unpaired or repeated
		' FinishTrace call writes nothing.
		If Not Me.TraceStopWatch.IsRunning Then
			Exit Sub
		End If

		Me.TraceStopWatch.Stop()

		' The command text is used only when StartTrace recorded no text of its own.
		If String.IsNullOrEmpty(Me.TraceCommand) AndAlso command IsNot Nothing Then
			Me.TraceCommand = command.CommandText
		End If

		SyncLock TraceLock
			Try

			Catch ex As Exception
				TraceSQL.Enabled = False
			End Try
		End SyncLock

		' Cleared so that the next trace does not reuse this text and can fall back to its own
		' command.
		Me.TraceCommand = Nothing

	End Sub

End Class

End Namespace
