Imports System.Data.Common

Namespace Data.DbCore
''' <summary>
''' Hands out database connections and can share one connection among callers that use the same
''' provider and connection string. It opens connections with retries that adjust the connection
''' settings. Shared connections are tracked in two dictionaries guarded by one lock: one maps the
''' combined key to the connection, the other maps the connection to its key and a reference count.
''' Callers get a connection from CreateDbConnection, open it with OpenConnection and release it
''' with CloseConnection, which closes it only when no other holder remains. While
''' KeepConnectionOpened is true, released connections stay cached at count zero until the property
''' is set back to false.
''' </summary>
Friend NotInheritable Class DbConnectionManager

    Private Shared ReadOnly ConnectionLock As New Object
    Private Shared ReadOnly ConnectionsByStrings As New Dictionary(Of String, DbConnection)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Connections As New Dictionary(Of DbConnection, ConnectionData)

    Private Shared _KeepConnectionOpened As Boolean = False
    Friend Shared Property KeepConnectionOpened() As Boolean
        Get
            Return _KeepConnectionOpened
        End Get
        Set(value As Boolean)
            _KeepConnectionOpened = value
            ' Only switching to False flushes the cache; setting True just stops later releases
            ' from closing.
            If value = False Then
                CloseSharedConnections()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unshared connections are never cached, so CloseConnection finds no entry for them and closes
    ''' them directly.
    ''' </summary>
    Friend Shared Function CreateDbConnection(providerName As String, connectionString As String, connectionTimeout As Integer, canShare As Boolean, ByRef message As String, ByRef status As DbExecuteStatus) As DbConnection
        If canShare = False Then
            Return DbConnectHelper.CreateDbConnection(providerName, connectionString, connectionTimeout, message, status)
        End If

        ' The null character keeps provider "ab" with string "c" distinct from provider "a" with
        ' string "bc"; keys are compared ignoring case.
        Dim id As String = providerName + vbNullChar + connectionString
        Dim connection As DbConnection = Nothing

        SyncLock ConnectionLock

            If ConnectionsByStrings.TryGetValue(id, connection) = False Then
                connection = DbConnectHelper.CreateDbConnection(providerName, connectionString, connectionTimeout, message, status)

                ' A failed creation is not cached; message and status carry the helper's reason.
                If connection Is Nothing Then
                    Return connection
                End If

                ConnectionsByStrings(id) = connection
                Connections(connection) = New ConnectionData(id)
            Else
                Connections(connection).AddCount()
            End If
        End SyncLock

        Return connection
    End Function

    Friend Shared Function OpenConnection(providerType As DbProviderType, connection As DbConnection, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean, ByRef message As String, ByRef status As DbExecuteStatus) As Boolean
        Dim tryEncrypt As Boolean = True
        Dim tryTrustServerCertificate As Boolean = True

        ' Each Catch either returns or adjusts the connection and loops to retry; an already open
        ' connection returns True without calling Open.
        Do While (connection.State <> ConnectionState.Open)

            Try
                connection.Open()
                status = DbExecuteStatus.Ok
                message = Nothing

                Return True

            Catch ex As InvalidOperationException
                message = ex.Message
                status = DbExecuteStatus.ProviderNotInstalled

                ' Resets a connection left in the Connecting state before reporting failure.
                If connection.State = ConnectionState.Connecting Then
                    connection.Close()
                End If

                Return False

            Catch formatEx As FormatException
                ' Only a MySqlConnection whose format error message contains the placeholder GUID
                ' pattern is retried, with an option appended to the connection string; other
                ' format errors are mapped to a status.
                If formatEx.Message.IndexOf("xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx", StringComparison.Ordinal) > 0 AndAlso
                   connection.GetType().Name = "MySqlConnection" Then

                    If connection.State = ConnectionState.Open Then
                        Return True
                    End If

                    connection.ConnectionString += ";old guids=true"

                Else
                    DbSqlException.ProcessException(formatEx, providerType, True, message, status)
                    If status = DbExecuteStatus.UnhandledException Then
                        ' Throw rethrows the original exception, keeping its stack trace, when the
                        ' error could not be mapped to a status.
                        Throw
                    End If

                    Return False
                End If

            Catch ex As Exception
                DbSqlException.ProcessException(ex, providerType, True, message, status)

                ' The ByRef encrypt and trustServerCertificate flags are cleared after a
                ' successful correction, so each adjustment is tried at most once and the caller
                ' learns which setting changed.
                If status = DbExecuteStatus.EncryptionNotSupported Then

                    If encrypt AndAlso DbConnectHelper.CorrectConnectionEncrypt(connection) Then
                        encrypt = False
                        Continue Do
                    End If
                End If

                If status = DbExecuteStatus.CertificateNotTrusted Then

                    If trustServerCertificate AndAlso DbConnectHelper.CorrectConnectionCertificate(connection) Then
                        trustServerCertificate = False
                        Continue Do
                    End If
                End If

                ' These local flags allow one plain retry each when the message contains the given
                ' vendor code, without changing the connection.
                If tryEncrypt AndAlso message?.IndexOf("VendorCode: 390114") > 0 Then
                    tryEncrypt = False
                    Continue Do
                End If

                If tryTrustServerCertificate AndAlso message?.IndexOf("VendorCode: 390111") > 0 Then
                    tryTrustServerCertificate = False
                    Continue Do
                End If

                If status = DbExecuteStatus.UnhandledException Then
                    Throw
                End If

                Return False
            End Try

        Loop

        Return True
    End Function
    Friend Shared Sub CloseConnection(connection As DbConnection)
        If connection Is Nothing Then
            Return
        End If

        Dim data As ConnectionData = Nothing

        SyncLock ConnectionLock
            If Connections.TryGetValue(connection, data) Then

                ' Example: two holders give count 2, and the first release drops it to 1 and
                ' returns. On the second, with KeepConnectionOpened False, the entry is removed
                ' and the connection closed; with it True, the count drops to 0 and the connection
                ' stays cached.
                If KeepConnectionOpened OrElse data.Count > 1 Then
                    Connections(connection).DecCount()
                    Return
                End If

                ConnectionsByStrings.Remove(data.ConnectionStringID)
                Connections.Remove(connection)
            End If
        End SyncLock

        ' Only connections in an open or busy state are closed, and this happens outside the lock.
        Select Case connection.State
            Case ConnectionState.Open, ConnectionState.Executing, ConnectionState.Fetching
                connection.Close()
        End Select
    End Sub

    Private Shared Sub CloseSharedConnections()
        Dim connectionsCopy As New List(Of DbConnection)

        SyncLock ConnectionLock
            ' ToArray snapshots the entries so removing them inside the loop does not break
            ' enumeration; only entries with count 0, held by no caller, are dropped.
            For Each item In Connections.ToArray()

                If item.Value.Count = 0 Then
                    connectionsCopy.Add(item.Key)
                    ConnectionsByStrings.Remove(item.Value.ConnectionStringID)
                    Connections.Remove(item.Key)
                End If
            Next
        End SyncLock

        ' Closing happens after the lock is released, so other threads are not blocked during
        ' Close.
        For i As Integer = 0 To connectionsCopy.Count - 1
            Dim connection As DbConnection = connectionsCopy(i)

            If connection.State <> ConnectionState.Closed Then
                connection.Close()
            End If
        Next

        connectionsCopy.Clear()
    End Sub

    ''' <summary>
    ''' Reference count and cache key for a shared connection; the count starts at 1 for the creator
    ''' and changes only under ConnectionLock.
    ''' </summary>
    Private Class ConnectionData
        Public Property Count As Integer
        Public Property ConnectionStringID As String

        Public Sub New(connectionStringID As String)
            Me.ConnectionStringID = connectionStringID
            Count = 1
        End Sub

        Public Sub AddCount()
            Count += 1
        End Sub

        Public Sub DecCount()
            Count -= 1
        End Sub
    End Class
End Class
End Namespace
