Option Explicit On
Option Strict On

Imports System.IO
Imports Galtario.Data.SqlHelper
Imports Galtario.Data.Converters.Parsers
Imports System.IO.Compression

Namespace gsqlcmd
Friend NotInheritable Class CmdTaskReader

    Private Sub New()
    End Sub

    '' Reads the file and returns the list of file names.
    '' The file should contain the headers with column names.
    Friend Shared Function ReadOptionTaskFile(ByVal fileName As String) As IList(Of CmdTask)
        Dim text As String = CmdTaskReader.ReadAllText(fileName)
        ' Nothing from a missing file or an empty file both give no tasks.
        If String.IsNullOrEmpty(text) Then
            Return Array.Empty(Of CmdTask)()
        End If
        Return CmdTaskReader.GetTasksWithHeaders(text)
    End Function

    '' Reads the file and returns the list of file names if it is available.
    '' if the file is not available, if treats the name as the file name.
    '' If the file name starts with '@', it expects the file with a list of task.
    Friend Shared Function ReadPositionalTaskFile(ByVal fileName As String) As IList(Of CmdTask)
        ' An empty name gives one empty task rather than an empty list.
        If String.IsNullOrEmpty(fileName) Then
            Return New CmdTask() {New CmdTask()}
        ElseIf Not fileName.StartsWith("@", StringComparison.Ordinal) Then
            Return CmdTaskReader.GetPositionalParameterTask(fileName)
        End If

        ' reading the content of the file,
        fileName = fileName.Substring(1)
        Dim str As String = CmdTaskReader.ReadAllText(fileName)
        If String.IsNullOrEmpty(str) Then
            Return Array.Empty(Of CmdTask)()
        End If

        ' if the file contains simple lists for input file name and output file names,
        ' the first line of the file won't contain the column header.
        Dim firstLine As String = GetFirstLine(str)
        ' The substring test is only a quick filter. The loop then needs an exact URL or FileName
        ' token, so a header like "URLs" falls through to the simple list.
        If (firstLine.IndexOf("URL", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (firstLine.IndexOf("FileName", StringComparison.OrdinalIgnoreCase) >= 0) Then

            ' is THERE option definition?
            Dim values As String() = firstLine.Split(New Char() {" "c, ";"c, ","c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            For Each option1 As String In values
                If String.Equals(option1, "URL", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(option1, "FileName", StringComparison.OrdinalIgnoreCase) Then
                    Return CmdTaskReader.GetTasksWithHeaders(str)
                End If
            Next option1
        End If

        Return CmdTaskReader.GetSimpleTasks(str)
    End Function

    Private Shared Function GetPositionalParameterTask(ByVal fileName As String) As IList(Of CmdTask)

        ' HTTP commands are checked before the path character test, which they could fail.
        If HttpParser.IsHttpCommand(fileName) Then
            Return New CmdTask() {New CmdTask() With {.Url = fileName}}
        End If

        Dim hasInvalidChars As Boolean = (fileName.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
        If hasInvalidChars Then
            ' Not a valid file name. It may contain SELECT statement.
            Return New CmdTask() {New CmdTask()}
        End If

        ' check if it is an SQL statement

        If CmdTask.IsSelect(fileName) Then
            ' Not a valid file name. It is an SQL script.
            Return New CmdTask() {New CmdTask()}
        End If

        Dim isFileName As Boolean
        Dim files As List(Of String) = CmdTaskReader.GetFileList(fileName, isFileName)
        ' One entry with isFileName False means GetFileList returned the name unchanged, so it is
        ' used as typed.
        If ((files.Count = 1) AndAlso (Not isFileName)) Then
            Return New CmdTask() {New CmdTask() With {.InputFileName = fileName}}
        End If

        ' A search that matched nothing keeps a name holding both braces, so it can still be used
        ' as an input name.
        If (files.Count = 0) AndAlso (fileName.IndexOf("{"c) >= 0 AndAlso fileName.IndexOf("}"c) > 0) Then
            Return New CmdTask() {New CmdTask() With {.InputFileName = fileName}}
        End If

        Dim list As List(Of CmdTask) = New List(Of CmdTask)
        For Each fname As String In files

            ' A zip file adds one task per archive entry instead of a task for the zip itself.
            If String.Equals(Path.GetExtension(fname), ".zip", StringComparison.OrdinalIgnoreCase) Then
                CmdTaskReader.AddZipFiles(fname, list)
                Continue For
            End If

            Dim cmdTask1 As CmdTask = New CmdTask() With {.InputFileName = fname}
            list.Add(cmdTask1)
        Next fname

        Return list
    End Function

    Private Shared Sub AddZipFiles(ByVal fileName As String, ByVal list As IList(Of CmdTask))
        Using archive As ZipArchive = ZipFile.OpenRead(fileName)
            For Each e As ZipArchiveEntry In (archive.Entries)
                ' InputFileName is the entry path inside the archive, and ZipFileName keeps the
                ' archive to read it from.
                Dim task As CmdTask = New CmdTask() With {.InputFileName = e.FullName, .ZipFileName = fileName}
                list.Add(task)
            Next e
        End Using
    End Sub

    Friend Shared Function GetFileList(ByVal fileName As String) As List(Of String)
        Dim isFile As Boolean
        Return CmdTaskReader.GetFileList(fileName, isFile)
    End Function

    Private Shared Function GetFileList(ByVal fileName As String, ByRef isFile As Boolean) As List(Of String)

        isFile = False
        ' The list holds one Nothing entry, which stands for keyboard input.
        If String.IsNullOrEmpty(fileName) Then
            ' If the file name is empty, assume that 
            ' the input will be the keyboard input.
            Return New List(Of String)(New String(0) {})
        End If

        Dim hasInvalidChars As Boolean = (fileName.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
        If hasInvalidChars Then
            ' Not a valid file name. It may contain SELECT statement.
            Return New List(Of String)(New String() {fileName})
        End If

        Dim dir As String
        Dim spec As String
        ' Only a trailing backslash marks a folder. A missing folder returns the name unchanged.
        If fileName.EndsWith("\") Then

            dir = fileName.Substring(0, fileName.Length - 1)
            spec = "*.*"
            If Not Directory.Exists(dir) Then
                Return New List(Of String)(New String() {fileName})
            End If

        Else
            If File.Exists(fileName) Then

                ' If this is a valid file name, then 
                ' assume that is the only file name
                isFile = True
                Return New List(Of String)(New String() {fileName})

            Else

                If Directory.Exists(fileName) Then

                    dir = fileName
                    spec = "*.*"

                Else
                    ' A name without wildcards is returned even if no such file exists.
                    If fileName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then

                        ' The file name is not valid, but don't have wildcards.
                        ' returing non-file input. When the file does not exists,
                        ' treat input as it is entered. It should not check if the 
                        ' file is available in the given path.
                        isFile = True
                        Return New List(Of String)(New String() {fileName})
                    End If

                    ' Have a wildcard in some place.
                    dir = Path.GetDirectoryName(fileName)
                    spec = Path.GetFileName(fileName)

                    ' Patterns like "*.csv", "a*.txt" or "data.*" go on to the folder search.
                    ' Otherwise an extension longer than 4 characters, such as ".html" in
                    ' "rep?.html", makes the name return unchanged with isFile still False.
                    If spec.IndexOf("*.", StringComparison.Ordinal) > 0 OrElse spec.StartsWith("*", StringComparison.Ordinal) OrElse spec.EndsWith(".*", StringComparison.Ordinal) Then
                    ElseIf Not String.IsNullOrEmpty(Path.GetExtension(spec)) AndAlso Path.GetExtension(spec).Length > 4 Then
                        Return New List(Of String)(New String() {fileName})
                    End If


                    If String.IsNullOrEmpty(dir) Then
                        dir = Environment.CurrentDirectory
                    End If
                End If
            End If
        End If

        ' Search results set isFile True, so a single match is still looped over and a zip match
        ' is opened.
        isFile = True
        Dim folder As New DirectoryInfo(dir)
        Dim list As List(Of String) = New List(Of String)()

        For Each fi As FileInfo In folder.GetFiles(spec)
            Dim attr As FileAttributes = fi.Attributes
            ' Hidden and system files are skipped.
            If (attr And FileAttributes.Hidden) = FileAttributes.Hidden Then
                Continue For
            End If
            If (attr And FileAttributes.System) = FileAttributes.System Then
                Continue For
            End If
            list.Add(fi.FullName)
        Next fi

        ' Sorted with the default string comparer so tasks follow name order.
        list.Sort()
        Return list
    End Function

    Private Shared Function GetTasksWithHeaders(ByVal text As String) As IList(Of CmdTask)

        Dim reader As TaskFile = New TaskFile(Nothing, text)
        Dim urlIdx As Integer
        If Not reader.Columns.TryGetValue("URL", urlIdx) Then urlIdx = -1
        Dim fileIdx As Integer
        If Not reader.Columns.TryGetValue("filename", fileIdx) Then fileIdx = -1
        Dim csvFileIdx As Integer
        If Not reader.Columns.TryGetValue("csvfilename", csvFileIdx) Then csvFileIdx = -1
        Dim postDataIdx As Integer
        If Not reader.Columns.TryGetValue("postData", postDataIdx) Then postDataIdx = -1
        Dim addIdx As Integer
        If Not reader.Columns.TryGetValue("add", addIdx) Then addIdx = -1
        Dim pagesIdx As Integer
        If Not reader.Columns.TryGetValue("pages", pagesIdx) Then pagesIdx = -1

        ' collect the dynamic commands.
        Dim valueColumns As List(Of KeyValuePair(Of String, Integer)) = New List(Of KeyValuePair(Of String, Integer))

        For Each p As KeyValuePair(Of String, Integer) In reader.Columns
            ' postData is not excluded here, so its value also goes into CommandValues.
            If (p.Value = urlIdx) OrElse (p.Value = fileIdx) OrElse (p.Value = csvFileIdx) OrElse (p.Value = addIdx) OrElse (p.Value = pagesIdx) Then
                Continue For
            End If
            valueColumns.Add(New KeyValuePair(Of String, Integer)(p.Key, p.Value))
        Next p

        Dim results As List(Of CmdTask) = New List(Of CmdTask)

        For i As Integer = 0 To reader.RowCount - 1

            Dim task As CmdTask = New CmdTask()

            For Each p As KeyValuePair(Of String, Integer) In valueColumns
                ' Extra columns keep the raw cell value, keyed by column name.
                task.CommandValues(p.Key) = reader(i, p.Value)
            Next p

            If urlIdx >= 0 Then
                task.Url = reader.StringValue(i, urlIdx)
            End If

            If fileIdx >= 0 Then
                ' A filename column is the output file only when a URL column exists and there is
                ' no csvfilename column. Otherwise it is the input file.
                If (csvFileIdx < 0) AndAlso (urlIdx >= 0) Then
                    task.OutputFileName = reader.StringValue(i, fileIdx)
                Else

                    task.InputFileName = reader.StringValue(i, fileIdx)
                End If
            End If

            If csvFileIdx >= 0 Then
                task.OutputFileName = reader.StringValue(i, csvFileIdx)
            End If

            If postDataIdx >= 0 Then
                task.PostData = reader.StringValue(i, postDataIdx)
            End If

            If addIdx >= 0 Then
                task.Add = reader.StringValue(i, addIdx)
            End If

            If pagesIdx >= 0 Then
                ' Pages is read as an integer, unlike the other string columns.
                task.Pages = reader.IntegerValue(i, pagesIdx)
            End If

            results.Add(task)
        Next

        Return results
    End Function

    Private Shared Function GetSimpleTasks(ByVal text As String) As IList(Of CmdTask)

        Dim k As Char() = {" "c, vbTab(0)}
        Dim index As Integer = text.IndexOfAny(New Char() {vbCr(0), vbLf(0)})

        Dim sep As String = vbCrLf
        ' The separator is chosen once from the first line break and used for the whole text. For
        ' "a\r\nb" the index is 1 and LF follows CR, so CRLF stays. A break at position 0 is
        ' handled the same way.
        If index >= 0 Then

            If text(index) = vbLf(0) Then
                sep = vbLf ' Linux style
            ElseIf index + 1 >= text.Length OrElse Not text.Substring(index + 1, 1) = vbLf Then
                sep = vbCr ' Mac OS style
            End If
        End If

        Dim list As List(Of CmdTask) = New List(Of CmdTask)()
        Dim startIndex As Integer = 0

        Do

            If index < 0 Then
                index = text.Length
            End If

            Dim line As String = text.Substring(startIndex, index - startIndex)
            If Not String.IsNullOrEmpty(line) Then

                Dim parts As String() = line.Split(k, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length > 0 Then

                    Dim taskItem As CmdTask = New CmdTask()

                    ' With a URL first, 2 parts give URL and output, and 3 parts give URL, input
                    ' and output. With 4 or more parts only the URL is set.
                    If HttpParser.StartsAsUrl(parts(0)) Then

                        taskItem.Url = parts(0)
                        If (parts.Length = 2) Then
                            taskItem.OutputFileName = parts(1)
                        ElseIf (parts.Length = 3) Then
                            taskItem.InputFileName = parts(1)
                            taskItem.OutputFileName = parts(2)
                        End If

                    Else
                        taskItem.InputFileName = parts(0)
                        If (parts.Length > 1) Then
                            taskItem.OutputFileName = parts(1)
                        End If
                    End If

                    list.Add(taskItem)
                End If
            End If

            ' Moves past the separator, so each step skips 1 or 2 characters. Empty lines between
            ' separators give an empty line and add no task.
            startIndex = index + sep.Length
            If startIndex >= text.Length Then
                Exit Do
            End If
            index = text.IndexOf(sep, startIndex, StringComparison.Ordinal)
        Loop

        Return list
    End Function

    Private Shared Function ReadAllText(ByVal fileName As String) As String
        ' An empty name reads standard input to its end.
        If String.IsNullOrEmpty(fileName) Then
            Return Console.In.ReadToEnd()
        ElseIf Not File.Exists(fileName) Then
            ' A missing file prints a message, sets exit code 3 and returns Nothing, so callers
            ' return no tasks.
            Console.WriteLine(My.Resources.NotFound, fileName)
            Environment.ExitCode = 3
            Return Nothing
        End If
        Return File.ReadAllText(fileName)
    End Function

    Private Shared Function GetFirstLine(ByVal text As String) As String
        ' Callers pass only non-empty text, so Nothing is not reached from them.
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If
        Dim index As Integer = text.IndexOfAny(New Char() {vbCr(0), vbLf(0)})
        If index < 0 Then
            Return text
        End If
        Return text.Substring(0, index)
    End Function
End Class
End Namespace
