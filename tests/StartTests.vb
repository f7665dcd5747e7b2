Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports Res = Galtario.My.Resources.Resources

''' <summary>
''' Starts the built program as a child process in a fresh folder, then checks what it prints and
''' its exit code.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub HelpFormsExitWithOne()
        Dim dir = Gsql.NewFolder()
        ' With no arguments the program prints its default help, which includes the registration
        ' state, and exits with 1.
        Dim plain = Gsql.Run(dir)
        Assert.Equal(1, plain.ExitCode)
        Assert.Contains("Unregistered", plain.Output)
        Dim full = Gsql.Run(dir, "help")
        Assert.Equal(1, full.ExitCode)
        Assert.Contains("make-fmt+", full.Output)
        Dim brief = Gsql.Run(dir, "/?")
        Assert.Equal(1, brief.ExitCode)
        ' Three levels of help: /? the shortest, no arguments the default, help the full text.
        Assert.True(brief.Output.Length < plain.Output.Length AndAlso plain.Output.Length < full.Output.Length)
        Dim chm = Gsql.Run(dir, "help", "chm")
        Assert.Equal(1, chm.ExitCode)
        ' The help file is not found from the fresh working folder, so the chm form reports that
        ' and still exits with 1.
        Assert.Contains("gsqlcmd.chm not found", chm.Output)
    End Sub

    <Fact>
    Public Sub VersionComparesWithTheRunningOne()
        Dim dir = Gsql.NewFolder()
        Dim label = Gsql.Run(dir, "version")
        Assert.Equal(0, label.ExitCode)
        ' With no version argument the program prints its own version, beginning with major and
        ' minor numbers.
        Assert.Matches("^\d+\.\d+", label.Output)
        ' The exit code carries the comparison: 0 when an older version is given (0.5), 3 for a
        ' newer one (99.0), and 2 when the argument is no version at all.
        Assert.Equal(0, Gsql.Run(dir, "version", "0.5").ExitCode)
        Assert.Equal(3, Gsql.Run(dir, "version", "99.0").ExitCode)
        Dim bad = Gsql.Run(dir, "version", "abc")
        Assert.Equal(2, bad.ExitCode)
        Assert.Contains(String.Format(Res.IncorrectVersion, "abc"), bad.Output)
    End Sub

    <Fact>
    Public Sub StampPrintsNowOrAFileTime()
        Dim dir = Gsql.NewFolder()
        File.WriteAllText(Path.Combine(dir, "old.txt"), "x")
        ' Setting the write time explicitly makes the expected stamps fixed, whenever the test
        ' runs.
        File.SetLastWriteTime(Path.Combine(dir, "old.txt"), New Date(2020, 1, 2, 3, 4, 5))
        ' Without a file the current time is printed as eight digits, a dash and six digits, i.e.
        ' yyyyMMdd-HHmmss.
        Assert.Matches("^\d{8}-\d{6}\s*$", Gsql.Run(dir, "stamp").Output)
        ' With a file, its last write time is printed in the same default form.
        Assert.Equal("20200102-030405", Gsql.Run(dir, "stamp", "old.txt").Output.Trim)
        ' A format first and the file second, or the file first and the format second.
        Assert.Equal("2020-01-02", Gsql.Run(dir, "stamp", "yyyy-MM-dd", "old.txt").Output.Trim)
        Assert.Equal("03:04", Gsql.Run(dir, "stamp", "old.txt", "HH:mm").Output.Trim)
    End Sub

    <Fact>
    Public Sub SleepWaitsMillisecondsOrUntilAClockTime()
        Dim dir = Gsql.NewFolder()
        ' A clock time a few seconds ahead must not wrap past midnight.
        If Now.AddSeconds(5).Date <> Today Then Threading.Thread.Sleep(6000)
        Dim watch = Stopwatch.StartNew()
        Assert.Equal(0, Gsql.Run(dir, "sleep", "1000").ExitCode)
        ' The stopwatch also spans process start-up, so only a lower bound can be checked.
        Assert.True(watch.ElapsedMilliseconds >= 1000)

        Dim target = Now.AddSeconds(3)
        ' The invariant culture keeps colons as the time separators on any test machine.
        Assert.Equal(0, Gsql.Run(dir, "sleep", target.ToString("HH:mm:ss", CultureInfo.InvariantCulture)).ExitCode)
        ' The command line drops the target's milliseconds, and 100 ms more are allowed. For
        ' example, a target of 12:00:03.700 is met from 12:00:02.900 on.
        Assert.True(Now >= target.AddMilliseconds(-target.Millisecond - 100))

        ' A time already past returns at once.
        watch.Restart()
        ' A midnight that is already past must not make the program wait for the next day. The
        ' 10-second bound leaves room for process start-up.
        Assert.Equal(0, Gsql.Run(dir, "sleep", "00:00:00").ExitCode)
        Assert.True(watch.ElapsedMilliseconds < 10000)
    End Sub

    ''' <summary>
    ''' Builds folder "f": two files whose content starts like HTML (a.htm with a doctype, c.txt
    ''' with an upper-case tag), a CSV, an empty file, a whitespace-only file, and 120 bytes of
    ''' spaces.
    ''' </summary>
    Private Shared Function MakeFiles(dir As String) As String
        Dim f = Path.Combine(dir, "f")
        Directory.CreateDirectory(f)
        File.WriteAllText(Path.Combine(f, "a.htm"), "<!DOCTYPE html><p>x</p>")
        File.WriteAllText(Path.Combine(f, "b.csv"), "x,y" & vbLf & "1,2" & vbLf)
        File.WriteAllText(Path.Combine(f, "c.txt"), "<HTML><body>")
        File.WriteAllText(Path.Combine(f, "e.txt"), "")
        File.WriteAllText(Path.Combine(f, "w.txt"), "  " & vbLf & vbTab & " ")
        File.WriteAllText(Path.Combine(f, "big.txt"), New String(" "c, 120))
        Return f
    End Function

    Private Shared Function Names(folder As String) As String
        ' Sorting ordinally and joining with spaces lets a whole folder be compared as one string.
        Dim list = Directory.GetFiles(folder).Select(Function(n) Path.GetFileName(n)).ToList()
        list.Sort(StringComparer.Ordinal)
        Return String.Join(" ", list)
    End Function

    <Fact>
    Public Sub DelIfHtmlDeletesHtmlFilesOfAFolder()
        Dim dir = Gsql.NewFolder()
        Dim f = MakeFiles(dir)
        ' Both HTML files are deleted and the exit code equals their count; c.txt is caught by its
        ' content despite its extension. The folder is named with a trailing slash here and
        ' without one in the second run.
        Assert.Equal(2, Gsql.Run(dir, "del-if-html", "f/").ExitCode)
        Assert.Equal("b.csv big.txt e.txt w.txt", Names(f))
        ' Nothing left to delete.
        Assert.Equal(0, Gsql.Run(dir, "del-if-html", "f").ExitCode)
    End Sub

    <Fact>
    Public Sub DelIfEmptyDeletesBlankFilesOfAMask()
        Dim dir = Gsql.NewFolder()
        Dim f = MakeFiles(dir)
        ' The mask limits the run to .txt files: the empty e.txt and the whitespace-only w.txt go,
        ' giving exit code 2, while c.txt has text.
        Assert.Equal(2, Gsql.Run(dir, "del-if-empty", "f/*.txt").ExitCode)
        ' Files of 100 bytes or more are kept unread.
        Assert.Equal("a.htm b.csv big.txt c.txt", Names(f))
        ' Run from inside the folder with a bare file name: b.csv has data, so nothing is deleted
        ' and the exit code is 0.
        Assert.Equal(0, Gsql.Run(f, "del-if-empty", "b.csv").ExitCode)
    End Sub

    <Fact>
    Public Sub UsageErrorsExitWithTwo()
        Dim dir = Gsql.NewFolder()
        ' The internal mode ExecDefault is no mode word either.
        For Each word In {"x", "execdefault"}
            ' A word naming no mode exits with 2 and prints the UnknownMode message with the word
            ' as typed.
            Dim mode = Gsql.Run(dir, word)
            Assert.Equal(2, mode.ExitCode)
            Assert.Contains(String.Format(Res.UnknownMode, word), mode.Output)
        Next
        Dim opt = Gsql.Run(dir, "stamp", "/bogus")
        Assert.Equal(2, opt.ExitCode)
        ' An unknown option also exits with 2, and the whole output is that message, naming the
        ' option without its "/".
        Assert.Equal(String.Format(Res.UnknownOption, "bogus"), opt.Output.Trim)
        Dim extra = Gsql.Run(dir, "stamp", "a", "b", "c")
        Assert.Equal(2, extra.ExitCode)
        ' Stamp accepts at most two arguments after the mode, so "c" is refused. Its reported
        ' position, 5, counts the program name as the first token.
        Assert.Equal(String.Format(Res.ParameterIsNotAllowed, 5, "c"), extra.Output.Trim)
    End Sub

    <Fact>
    Public Sub EchoPrintsTheCommandLineFirst()
        Dim r = Gsql.Run(Gsql.NewFolder(), "/echo", "stamp", "yyyy MM")
        Assert.Equal(0, r.ExitCode)
        ' /echo first prints "> ", the program name and the arguments, with an argument that
        ' contains a space in double quotes; the mode's own output follows.
        Assert.StartsWith("> gsqlcmd /echo stamp ""yyyy MM""" & Environment.NewLine, r.Output)
        Assert.EndsWith(Now.ToString("yyyy MM", CultureInfo.InvariantCulture) & Environment.NewLine, r.Output)
    End Sub

    <Fact>
    Public Sub WindowModesRunWithoutAConsoleWindow()
        Dim dir = Gsql.NewFolder()
        ' These modes need no console window: with redirected output each exits 0 and prints
        ' nothing.
        For Each mode In {"show-window", "hide-window", "minimize-window", "restore-window"}
            Dim r = Gsql.Run(dir, mode)
            Assert.Equal(0, r.ExitCode)
            Assert.Equal("", r.Output)
        Next
    End Sub

End Class
