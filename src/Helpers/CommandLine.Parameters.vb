' Gives indexed, trimmed access to the positional parameters and lets callers drop or pad the
' leading one.
Namespace Helpers
Partial Friend Class CommandLine

    Default Friend ReadOnly Property Item(index As Integer) As String
        Get
            If index < 0 OrElse _Parameters.Count <= index Then Return Nothing
            Return _Parameters(index)?.Trim
        End Get
    End Property
    Friend ReadOnly Property [FileNameParameter](index As Integer) As String
        Get
            If index < 0 OrElse _Parameters.Count <= index OrElse _Parameters(index) Is Nothing Then Return Nothing
            Return CommandLine.GetSafeFileMask(_Parameters(index).Trim)
        End Get
    End Property

    ''' <summary>
    ''' Removing or inserting at index 0 shifts every later index by one. After UnshiftParameters,
    ''' Item(0) returns Nothing.
    ''' </summary>
    Friend Sub ShiftParameters()
        If _Parameters.Count > 0 Then _Parameters.RemoveAt(0)
    End Sub
    Friend Sub UnshiftParameters()
        _Parameters.Insert(0, Nothing)
    End Sub

End Class
End Namespace
