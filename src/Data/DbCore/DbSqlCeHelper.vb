' Runs a SQL Server Compact engine method chosen by name without a compile-time reference to the
' provider. It finds the engine type in the provider factory's assembly, builds it from the
' connection string and calls the method late-bound, returning False with an error text in message
' on failure.
Option Strict On
Option Explicit On

Imports System
Imports System.Data.Common
Imports System.Reflection

Namespace Data.DbCore
Friend NotInheritable Class DbSqlCeHelper
    Private Sub New()

    End Sub
    Public Shared Function CreateDatabase(providerName As String, connectionString As String, ByRef message As String) As Boolean
        Return ExecuteEngineCommand(providerName, connectionString, "CreateDatabase", message)
    End Function
    Public Shared Function ExecuteEngineCommand(providerName As String, connectionString As String, command As String, ByRef message As String) As Boolean
        Dim factory As DbProviderFactory
        Dim engineType As Type
        Try
            factory = DynamicAssemblyLoader.GetFactory(providerName, message)
            If factory Is Nothing Then Return False

            Dim providerAssembly As Assembly = Assembly.Load(factory.[GetType]().Assembly.FullName)
            ' A missing type leaves engineType Nothing, so CreateInstance below throws
            ' ArgumentNullException, which the SystemException handler turns into False.
            engineType = providerAssembly.GetType("System.Data.SqlServerCe.SqlCeEngine")
        Catch ex As Exception
            message = ex.Message
            Return False
        End Try

        Dim engine As Object = Nothing
        Try
            engine = Activator.CreateInstance(engineType, New Object() {connectionString})
            ' Compact and Repair get extra arguments; any other name is called with none.
            Select Case command
                Case "Compact"
                    Call CallByName(engine, command, CallType.Method, String.Empty)
                    Exit Select
                Case "Repair"
                    Call CallByName(engine, command, CallType.Method, String.Empty, 2)
                    Exit Select
                Case Else
                    Call CallByName(engine, command, CallType.Method)
                    Exit Select
            End Select
            Return True
        Catch ex As SystemException
            message = ex.Message
            Return False
        Finally
            ' Runs even when a non-SystemException escapes, so an engine that was created is still
            ' disposed.
            If engine IsNot Nothing Then Call CallByName(engine, "Dispose", CallType.Method)
        End Try
    End Function
End Class
End Namespace
