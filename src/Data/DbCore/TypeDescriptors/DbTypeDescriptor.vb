' SKELETON: to be written
Namespace Data.DbCore
    Friend Class DbTypeDescriptor
        Friend Overridable Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor
            Return Me
        End Function
        Protected Overridable Function GetNetUpdateCastFormat(maxLength As Long?, scale As Integer?, precision As Integer?) As String
            Return Nothing
        End Function
    End Class
End Namespace
