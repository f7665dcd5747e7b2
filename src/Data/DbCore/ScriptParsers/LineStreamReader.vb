Imports System.IO

Namespace Data.DbCore.ScriptParsers

    ''' <summary>
    ''' Reads a script one line at a time: MoveNext reads the next line and ReadLine returns it.
    ''' </summary>
    Friend NotInheritable Class LineStreamReader

        Public Sub New(reader As StreamReader)
            Me.Reader = reader
        End Sub

        Public Function MoveNext() As Boolean
            Line = Reader.ReadLine()
            Return Line IsNot Nothing
        End Function

        Public Function ReadLine() As String
            Return Line
        End Function

        Private ReadOnly Reader As StreamReader
        Private Line As String

    End Class
End Namespace
