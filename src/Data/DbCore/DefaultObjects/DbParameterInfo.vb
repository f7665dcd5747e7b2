' Base field info with IsField cleared, so Name drops a leading "@".
Namespace Data.DbCore.DefaultObjects
    Friend Class DbParameterInfo
        Inherits DbFieldBaseInfo

        Public Sub New()
            MyBase.New
            Me.IsField = False
        End Sub

    End Class
End Namespace
