' Holds one piece of command text and a whitespace flag; the debugger shows its value.
Imports System.Diagnostics

Namespace Data.SqlHelper.Core
    <DebuggerDisplay("{Value}")>
    Friend Class CommandTextToken
        Friend Value As String
        Friend WhiteSpaced As Boolean

        Friend Sub New(value As String)
            Me.Value = value
        End Sub
    End Class
End Namespace
