' Shared helpers for file and console I/O: deleting a file beside the assembly, sanitising file
' masks, building output names from templates, finding localised help files and starting
' processes. Read and write methods fall back to the console when the file name is empty, read
' gzip input by extension, and pick an encoding through DetectFileEncoding when none is given.
' That detection checks byte-order marks first and then XML or HTML declarations in the text.
' Writes stamp the file with a modification time rounded to whole seconds, and GetEncoding
' switches the byte-order mark of Unicode encodings on or off.
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Helpers

Partial Friend Class CommandLine

#Region "Log and trace files"
    Friend Shared Sub DeleteLogFile(fileName As String)
        ' Any failure, such as a bad path or a locked file, is ignored silently.
        On Error Resume Next
        Dim folder = IO.Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly.CodeBase).LocalPath)
        Dim logFileName = IO.Path.Combine(folder, fileName)
        If IO.File.Exists(logFileName) Then
            IO.File.Delete(logFileName)
        End If
    End Sub
#End Region

#Region "File Search"
    Friend Shared Function FileExists(fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        ' Invalid path characters return False instead of being handed to File.Exists.
        If fileName.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then Return False
        Return IO.File.Exists(fileName)
    End Function

    ''' <summary>
    ''' Keeps the directory and replaces invalid file-name characters in the last segment with "_",
    ''' leaving the wildcards "*" and "?" in place. Example: "C:\d\a|b*.txt" becomes
    ''' "C:\d\a_b*.txt".
    ''' </summary>
    Friend Shared Function GetSafeFileMask(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return fileName
        Dim folder = IO.Path.GetDirectoryName(fileName)
        ' Cuts off the directory plus its separator. A root such as "C:\" already ends in "\", so
        ' no extra character is removed.
        If Not String.IsNullOrEmpty(folder) Then fileName = fileName.Substring(folder.Length + If(folder.EndsWith("\", StringComparison.Ordinal), 0, 1))
        For Each c In IO.Path.GetInvalidFileNameChars
            Select Case c
                Case "*"c, "?"c
                Case Else
                    fileName = fileName.Replace(CStr(c), "_")
            End Select
        Next
        Return IO.Path.Combine(folder, fileName)
    End Function

    Friend Shared Function GetOutputFileName(inputFileName As String, outputFileName As String) As String
        If String.IsNullOrEmpty(outputFileName) Then Return outputFileName
        If String.IsNullOrEmpty(inputFileName) Then Return outputFileName

        ' Literal braces are doubled so they survive String.Format.
        outputFileName = outputFileName.Replace("{", "{{").Replace("}", "}}")
        If outputFileName.IndexOf("*"c) >= 0 Then
            If outputFileName.IndexOf("*"c) = outputFileName.LastIndexOf("*"c) Then
                ' For input "data.txt": "out\*" gives "out\data.txt", "x.*" gives "x.txt", and
                ' "out\*.csv" gives "out\data.csv".
                If IO.Path.GetExtension(outputFileName) = "" Then
                    outputFileName = outputFileName.Replace("*", "{0}.{1}")
                ElseIf IO.Path.GetExtension(outputFileName) = ".*" Then
                    outputFileName = outputFileName.Replace("*", "{1}")
                Else
                    outputFileName = outputFileName.Replace("*", "{0}")
                End If
            Else
                ' With two or more stars, the first becomes the base name and the rest become the
                ' extension, so "*_new.*" gives "data_new.txt".
                outputFileName = outputFileName.Insert(outputFileName.IndexOf("*"c) + 1, "{0}").Remove(outputFileName.IndexOf("*"c), 1).Replace("*", "{1}")
            End If
        End If

        Dim baseName = IO.Path.GetFileNameWithoutExtension(inputFileName)
        Dim extension = IO.Path.GetExtension(inputFileName)
        If Not String.IsNullOrEmpty(extension) Then
            extension = extension.Substring(1)
        ElseIf outputFileName.EndsWith(".{1}", StringComparison.Ordinal) Then
            outputFileName = outputFileName.Replace(".{1}", "")
        End If

        Return String.Format(Globalization.CultureInfo.InvariantCulture, outputFileName, baseName, extension, DateTime.Now).Replace("{{", "{").Replace("}}", "}")
    End Function

    Friend Shared Function FindHelpFile(path As String, baseFileName As String, cultureInfo As Globalization.CultureInfo) As String
        ' Search order: "<path>\help" first, then path. In each folder the suffixes are tried in
        ' turn: "-xx" and "_xx" for a non-English language, then "-en", "_en" and none. With a
        ' German culture, help\name-de.chm is tried first and path\name.chm last.
        If cultureInfo Is Nothing Then cultureInfo = New Globalization.CultureInfo("en-US")

        Dim suffixes As New List(Of String)
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then suffixes.AddRange({"-" & cultureInfo.TwoLetterISOLanguageName, "_" & cultureInfo.TwoLetterISOLanguageName})
        suffixes.AddRange({"-en", "_en", ""})

        For Each folder In {path & "\help", path}
            For Each suffix In suffixes
                If IO.File.Exists(folder & "\" & baseFileName & suffix & ".chm") Then Return folder & "\" & baseFileName & suffix & ".chm"
            Next
        Next
        Return Nothing
    End Function

    Friend Shared Sub StartProcess(fileName As String, arguments As String)
        Dim info = New System.Diagnostics.ProcessStartInfo With {
            .UseShellExecute = True,
            .WorkingDirectory = Environment.CurrentDirectory,
            .FileName = fileName,
            .Arguments = arguments
            }
        ' Launch failures are swallowed, so the caller is not told.
        Try
            System.Diagnostics.Process.Start(info)
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "File I/O"
    Friend Shared Function ReadAllConsoleText() As String
        Dim s As New StringBuilder
        Dim line = Console.ReadLine
        Do While (line IsNot Nothing)
            ' Reads until end of input. AppendLine puts Environment.NewLine after every line,
            ' including the last.
            s.AppendLine(line)
            line = Console.ReadLine
        Loop
        Return s.ToString
    End Function

    Friend Shared Function ReadAllConsoleAllLines() As String()
        Dim s As New List(Of String)
        Dim line = Console.ReadLine
        Do While (line IsNot Nothing)
            s.Add(line)
            line = Console.ReadLine
        Loop
        Return s.ToArray
    End Function

    Friend Shared Function ReadAllText(fileName As String, fileEncoding As Encoding) As String
        If String.IsNullOrEmpty(fileName) Then
            Return ReadAllConsoleText()
        ElseIf String.Equals(IO.Path.GetExtension(fileName), ".gz", StringComparison.OrdinalIgnoreCase) Then
            Using stm = IO.File.OpenRead(fileName)
                Using z As New IO.Compression.GZipStream(stm, IO.Compression.CompressionMode.Decompress)
                    If fileEncoding Is Nothing Then
                        Using reader = New IO.StreamReader(z, True)
                            Return reader.ReadToEnd
                        End Using
                    Else
                        Using reader = New IO.StreamReader(z, fileEncoding, True)
                            Return reader.ReadToEnd
                        End Using
                    End If
                End Using
            End Using
        Else
            ' For plain files, the encoding comes from the BOM or a markup declaration, falling
            ' back to Encoding.Default.
            If fileEncoding Is Nothing Then fileEncoding = DetectFileEncoding(fileName, Text.Encoding.Default)
            Return IO.File.ReadAllText(fileName, fileEncoding)
        End If
    End Function

    ''' <summary>
    ''' Same source and encoding rules as ReadAllText, returning the text split into lines.
    ''' </summary>
    Friend Shared Function ReadAllLines(fileName As String, fileEncoding As Encoding) As IList(Of String)
        If String.IsNullOrEmpty(fileName) Then
            Return ReadAllConsoleAllLines()
        ElseIf String.Equals(IO.Path.GetExtension(fileName), ".gz", StringComparison.OrdinalIgnoreCase) Then
            Dim lines As New List(Of String)
            Using stm = IO.File.OpenRead(fileName)
                Using z As New IO.Compression.GZipStream(stm, IO.Compression.CompressionMode.Decompress)
                    If fileEncoding Is Nothing Then
                        Using reader = New IO.StreamReader(z, True)
                            Do While Not reader.EndOfStream
                                lines.Add(reader.ReadLine)
                            Loop
                        End Using
                    Else
                        Using reader = New IO.StreamReader(z, fileEncoding, True)
                            Do While Not reader.EndOfStream
                                lines.Add(reader.ReadLine)
                            Loop
                        End Using
                    End If
                End Using
            End Using
            Return lines
        Else
            If fileEncoding Is Nothing Then fileEncoding = DetectFileEncoding(fileName, Text.Encoding.Default)
            Return IO.File.ReadAllLines(fileName, fileEncoding)
        End If
    End Function

    Friend Shared Sub SetRoundedFileTime(fileName As String)
        If String.IsNullOrEmpty(fileName) Then Exit Sub
        ' Round file time to seconds, so it will equal the time saved into a CSV file.
        Dim writeFileTime = DateTime.Now
        ' Drops the sub-second ticks, so 12:00:05.730 becomes 12:00:05.000. The stamp is the
        ' current time, not the moment of the write.
        writeFileTime = writeFileTime.AddTicks(-writeFileTime.Ticks Mod TimeSpan.TicksPerSecond)
        IO.File.SetLastWriteTime(fileName, writeFileTime)
    End Sub

    Friend Shared Sub WriteAllText(fileName As String, text As String, outputEncoding As Encoding)
        If String.IsNullOrEmpty(fileName) Then
            CommandLine.WriteAllTextToConsole(text, outputEncoding)
            Exit Sub
        End If

        If outputEncoding Is Nothing Then
            ' DO NOT ASSUEM System.Text.Encoding.Default IS ANSI OR IT WILL UNICODE ANSI TEXT!!!
            IO.File.WriteAllText(fileName, text)
        Else
            IO.File.WriteAllText(fileName, text, outputEncoding)
        End If
        SetRoundedFileTime(fileName)
    End Sub

    Friend Shared Sub AppendAllText(fileName As String, text As String, outputEncoding As Encoding)
        If String.IsNullOrEmpty(fileName) Then
            CommandLine.WriteAllTextToConsole(text, outputEncoding)
            Exit Sub
        End If
        If outputEncoding Is Nothing Then
            ' DO NOT ASSUEM System.Text.Encoding.Default IS ANSI OR IT WILL UNICODE ANSI TEXT!!!
            IO.File.AppendAllText(fileName, text)
        Else
            IO.File.AppendAllText(fileName, text, outputEncoding)
        End If
        SetRoundedFileTime(fileName)
    End Sub

    Friend Shared Sub WriteAllTextToConsole(text As String, outputEncoding As Encoding)
        ' The console encoding is changed only when a different code page is requested.
        If outputEncoding Is Nothing OrElse Console.OutputEncoding.CodePage = outputEncoding.CodePage Then
            Console.Write(text)
            Exit Sub
        End If

        Dim orgEncoding = Console.OutputEncoding
        Console.OutputEncoding = outputEncoding
        Try
            Console.Write(text)
        Finally
            ' Restoring the encoding in Finally keeps it intact even if Write throws.
            Console.OutputEncoding = orgEncoding
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default for a missing file. Otherwise it reads at most the first 1000 bytes;
    ''' files shorter than 4 bytes also get the default.
    ''' </summary>
    Friend Shared Function DetectFileEncoding(fileName As String, defaultEncoding As Encoding) As Encoding
        If Not IO.File.Exists(fileName) Then Return defaultEncoding

        Dim bomBytes As Byte()
        Dim bomLen As Integer

        Dim fst = New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            bomLen = CInt(If(fst.Length > 1000, 1000, fst.Length))
            If bomLen < 4 Then Return defaultEncoding

            If fst.CanSeek Then
                ReDim bomBytes(bomLen - 1)
                fst.Read(bomBytes, 0, bomLen)
            Else
                Return defaultEncoding
            End If
        Finally
            fst.Close()
        End Try

        If bomBytes(0) = &HEF AndAlso
           bomBytes(1) = &HBB AndAlso
           bomBytes(2) = &HBF Then Return Encoding.UTF8

        ' The UTF-32 little-endian mark begins with the UTF-16 little-endian mark, so it must be
        ' tested first or it would be reported as Unicode.
        If bomBytes(0) = &HFF AndAlso
           bomBytes(1) = &HFE AndAlso
           bomBytes(2) = 0 AndAlso
           bomBytes(3) = 0 Then Return Encoding.UTF32

        If bomBytes(0) = &HFF AndAlso
           bomBytes(1) = &HFE Then Return Encoding.Unicode

        If bomBytes(0) = &HFE AndAlso
           bomBytes(1) = &HFF Then Return Encoding.BigEndianUnicode

        If bomBytes(0) = 0 AndAlso
           bomBytes(1) = 0 AndAlso
           bomBytes(2) = &HFE AndAlso
           bomBytes(3) = &HFF Then Return New Text.UTF32Encoding(bigEndian:=True, byteOrderMark:=True)

        ' With no BOM, the sample is decoded as UTF-8 and searched for a declared encoding.
        Dim s = Encoding.UTF8.GetString(bomBytes, 0, bomLen)
        Return DetectTextEncoding(s, defaultEncoding)
    End Function

    Friend Shared Function DetectTextEncoding(text As String, defaultEncoding As Encoding) As Encoding
        If String.IsNullOrEmpty(text) Then Return defaultEncoding
        ' Declarations are looked for only when the first non-whitespace character is "<". Any
        ' other start returns the default.
        For i = 0 To text.Length - 1
            If text(i) = "<"c Then Exit For
            If Char.IsWhiteSpace(text(i)) Then Continue For
            Return defaultEncoding
        Next
        ' An XML declaration takes priority over an HTML meta charset.
        Dim enc = DetectXmlEncoding(text)
        If enc Is Nothing Then enc = DetectHtmlEncoding(text)
        If enc Is Nothing Then enc = defaultEncoding
        Return enc
    End Function

    Private Shared Function DetectXmlEncoding(text As String) As Encoding
        If String.IsNullOrEmpty(text) Then Return Nothing
        Dim regEx = New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim m = regEx.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            ' Encoding names the platform does not know return Nothing, so the caller falls back.
            If m.Success Then Return Encoding.GetEncoding(m.Groups(1).Value)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As NotSupportedException
            Return Nothing
        End Try
        Return Nothing
    End Function


    Private Shared Function DetectHtmlEncoding(text As String) As Encoding
        If String.IsNullOrEmpty(text) Then Return Nothing
        ' Reads the charset value of a meta tag within the first 1000 characters. The value may be
        ' quoted or unquoted.
        Dim regEx = New Regex("<meta [^<]*?charset=[""']?([^""']+)")
        Dim m = regEx.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            If m.Success Then Return Encoding.GetEncoding(m.Groups(1).Value)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As NotSupportedException
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an encoding whose byte-order mark matches writeBOM. If it already matches, the same
    ''' instance is returned. Otherwise UTF-8, UTF-16 (both byte orders) and little-endian UTF-32
    ''' are recreated with the requested setting, for example UTF8 with writeBOM False becomes New
    ''' UTF8Encoding(False). Other code pages come back unchanged.
    ''' </summary>
    Friend Shared Function GetEncoding(encoding As Encoding, writeBOM As Boolean) As Encoding
        If encoding Is Nothing Then Return encoding
        ' Use Preamble to know abot BOM. Not work for old .NET Framework with "Default"
        If writeBOM AndAlso encoding.GetPreamble.Length > 0 Then Return encoding
        If Not writeBOM AndAlso encoding.GetPreamble.Length = 0 Then Return encoding

        Dim z = encoding.CodePage

        If z = Encoding.UTF8.CodePage Then Return New Text.UTF8Encoding(writeBOM)
        If z = Encoding.Unicode.CodePage Then Return New Text.UnicodeEncoding(bigEndian:=False, byteOrderMark:=writeBOM)
        If z = Encoding.BigEndianUnicode.CodePage Then Return New Text.UnicodeEncoding(bigEndian:=True, byteOrderMark:=writeBOM)
        If z = Encoding.UTF32.CodePage Then Return New Text.UTF32Encoding(bigEndian:=False, byteOrderMark:=writeBOM)
        Return encoding
    End Function

#End Region

End Class
End Namespace
