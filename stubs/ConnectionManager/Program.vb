' A stand-in for the real connection manager, which is not rebuilt here. The program starts it
' beside itself as gConnectionManager.exe with the configuration file to edit; this stand-in only
' prints that file name.
Friend Module Program

    Friend Sub Main(args As String())
        Console.WriteLine("Connection manager: " & String.Join(" ", args))
    End Sub

End Module
