Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Runs the built program (gsqlcmd.dll beside the tests) as a user does, in a working folder of
''' the test's own.
''' </summary>
Friend NotInheritable Class Gsql

    Friend Class Result
        Friend Output As String
        Friend ExitCode As Integer
    End Class

    Friend Shared Function Run(workDir As String, ParamArray args As String()) As Result
        Return RunWith(Nothing, workDir, args)
    End Function

    ''' <summary>
    ''' Runs the program with these environment variables set as well.
    ''' </summary>
    Friend Shared Function RunWith(environment As IDictionary(Of String, String), workDir As String, ParamArray args As String()) As Result
        Dim info As New ProcessStartInfo("dotnet") With {
            .WorkingDirectory = workDir,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .UseShellExecute = False}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "gsqlcmd.dll"))
        For Each a In args
            info.ArgumentList.Add(a)
        Next
        If environment IsNot Nothing Then
            For Each v In environment
                info.Environment(v.Key) = v.Value
            Next
        End If
        Using proc = Process.Start(info)
            proc.StandardInput.Close()
            Dim errTask = proc.StandardError.ReadToEndAsync()
            Dim out = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return New Result With {.Output = out & errTask.Result, .ExitCode = proc.ExitCode}
        End Using
    End Function

    Friend Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "gsqlcmd-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

End Class

''' <summary>
''' Test files in a new folder, and the lines of the program's output.
''' </summary>
Friend Module TestFiles

    Friend Function Folder(ParamArray files As String()) As String
        Dim dir = Gsql.NewFolder()
        For i As Integer = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(dir, files(i)), files(i + 1))
        Next
        Return dir
    End Function

    Friend Function Lines(text As String) As String()
        Return text.Replace(vbCr, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

End Module
