' Creates an empty SQLite database file by deleting any existing file and then opening and closing
' a provider connection, reporting failures through message.
Imports System.IO
Imports System.Data.Common

Namespace Data.DbCore

    ''' <summary>
    ''' Helper class for creating and dropping SQLite databases.
    ''' </summary>
    Friend NotInheritable Class DbSQLiteHelper

        Private Sub New()
        End Sub

#Region "Create database"

        Public Shared Function CreateDatabase(ByVal providerName As String, ByVal connectionString As String, ByRef message As String) As Boolean

            ' Removes the first ";FailIfMissing=True" (any case) so that opening creates the file;
            ' e.g. "Data Source=a.db;FailIfMissing=True" becomes "Data Source=a.db".
            Dim pos = connectionString.IndexOf(";FailIfMissing=True", StringComparison.OrdinalIgnoreCase)
            If pos >= 0 Then connectionString = connectionString.Remove(pos, ";FailIfMissing=True".Length)


            ' The target path comes from Server, or from Database when Server is empty.
            Dim servername = DbConnectionStrings.Server(connectionString)
            If String.IsNullOrEmpty(servername) Then
                servername = DbConnectionStrings.Database(connectionString)
            End If

            Dim password = DbConnectionStrings.Password(connectionString)

            If String.IsNullOrEmpty(password) Then
                ' create unencrypted file 
                Try

                    Dim factory As DbProviderFactory = Galtario.Data.DbCore.DynamicAssemblyLoader.GetFactory(providerName, message)
                    If factory Is Nothing Then Return False

                    Dim conn = factory.CreateConnection()
                    conn.ConnectionString = connectionString

                    ' Deleting first makes the open create a fresh, empty database; a failed
                    ' delete lands in the Catch.
                    If File.Exists(servername) Then File.Delete(servername)

                    conn.Open()
                    conn.Close()

                    Return True

                Catch ex As Exception
                    message = ex.Message
                    Return False
                End Try
            End If

            ' With a password set, nothing is created, yet True is returned.
            Return True

        End Function

#End Region

    End Class

End Namespace
