' Column metadata that extends the shared base with a formula-column flag.
Namespace Data.DbCore.DefaultObjects
    Friend Class DbFieldInfo
        Inherits DbFieldBaseInfo

        Public Sub New()
            MyBase.New
        End Sub

        Public Property IsFormulaColumn As Boolean

    End Class

End Namespace
