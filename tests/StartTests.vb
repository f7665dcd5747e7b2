Imports System.IO

Public Class StartTests

    <Fact>
    Public Sub HelpListsModesWithVersion()
        Dim r = Gsql.Run(Gsql.NewFolder(), "help")
        Assert.Equal(1, r.ExitCode)
        Assert.Contains("Unregistered", r.Output)
        Assert.Contains("make-fmt+", r.Output)
    End Sub

End Class
