' Creates and configures the converter for the requested output format, then writes finished text
' to a file or the console. GetConverter builds the converter, applies shared settings and
' attaches extra values. WriteOutputText merges text into a template through
' DataReaderToXmlConverter.MakeHtml and appends it with AppendAllText. A template comes from the
' given file, then a Resources folder beside the assembly, then embedded resources. Files written
' here get their last-write time rounded down to a whole second.
Imports System.IO
Imports System.Text

Namespace Data.Converters.Output

  Friend Class OutputConverter

    ''' <summary>
    ''' Headers are also skipped when appending to an existing non-empty file, so a repeated run
    ''' adds only rows.
    ''' </summary>
    Private Shared Sub SetConverterParameters(ByVal c As DataReaderConverterBase, ByVal outputFileName As String, ByVal params As OutputParameters, ByVal newLine As String)
      c.SkipHeaderOutput = params.NoHeaders OrElse (params.Append AndAlso File.Exists(outputFileName) AndAlso New FileInfo(outputFileName).Length > 0)
      c.SkipRowNumber = Not params.AddRowNum
      c.NoRound = params.NoRound
      c.Limit = params.Limit
      c.Offset = params.Offset
      c.OutputCulture = params.OutputCultureInfo
      c.NewLine = newLine
      c.IsSingleTask = params.IsSingleTask
      c.SetDateTimeFormat(params.DateTimeFormat)
      c.SetDateFormat(params.DateFormat)
      c.SetTimeFormat(params.TimeFormat)
    End Sub

    Friend Shared Function GetConverter(ByVal inputFileName As String, ByVal outputFileName As String, ByVal params As OutputParameters) As IDataReaderConverter
      Dim newLine As String = Environment.NewLine
      ' Generated text reuses the template's line endings.
      If Not String.IsNullOrEmpty(params.Template) AndAlso File.Exists(params.Template) Then newLine = DetectNewLine(File.ReadAllText(params.Template))

      '----- Choose converter, depending on output format
      Dim c As IDataReaderConverter
      Select Case params.OutputDataFormat
        Case OutputDataFormat.Auto, OutputDataFormat.TXT
          Dim dr = New DataReaderToTxtConverter
          SetConverterParameters(dr, outputFileName, params, newLine)
          c = dr

        Case OutputDataFormat.CSV
          ' Options not given (Nothing) keep the converter's defaults.
          Dim dr = New DataReaderToCsvConverter With {.QuotedColumns = params.QuotedColumns}
          If params.OutputSeparator IsNot Nothing Then dr.Separator = params.OutputSeparator
          If params.QuoteChar IsNot Nothing Then dr.QuoteChar = params.QuoteChar
          If params.EscapeChar IsNot Nothing Then dr.EscapeChar = params.EscapeChar
          SetConverterParameters(dr, outputFileName, params, newLine)
          c = dr

        Case OutputDataFormat.HTM, OutputDataFormat.XML
          Dim dr = New DataReaderToXmlConverter(params.OutputDataFormat = OutputDataFormat.HTM)
          If params.XmlRoot IsNot Nothing Then dr.XmlRoot = params.XmlRoot
          If params.XmlRow IsNot Nothing Then dr.XmlRow = params.XmlRow
          SetConverterParameters(dr, outputFileName, params, newLine)
          c = dr

        Case OutputDataFormat.JSON
          Dim dr = New DataReaderToJsonConverter
          SetConverterParameters(dr, outputFileName, params, newLine)
          c = dr

        ' "out\Id.txt" gives Directory "out", FileNameField "Id" and extension ".txt". Without an
        ' output name, no converter is returned. Of the shared parameters only the limit applies.
        Case OutputDataFormat.ToFiles
          If String.IsNullOrEmpty(outputFileName) Then Return Nothing
          Dim dr = New DataReaderToFileConverter With {.Directory = Path.GetDirectoryName(outputFileName),
                                                       .FileNameField = Path.GetFileNameWithoutExtension(outputFileName),
                                                       .FileExtension = Path.GetExtension(outputFileName),
                                                       .OutputEncoding = params.OutputEncoding,
                                                       .Limit = params.Limit}
          c = dr

        Case Else
          Throw New NotImplementedException()

      End Select
      ' Extra values named by params.Add are attached to every converter. When Add mentions
      ' FileName, a string with %2F after its first character and no slash or backslash is
      ' unescaped, so a%2Fb.txt becomes a/b.txt.
      Dim l = CommandLineFunctions.GetParameterValues(params.Add, inputFileName, params.InputEncoding)
      If Not String.IsNullOrEmpty(params.Add) AndAlso params.Add.IndexOf("FileName", StringComparison.OrdinalIgnoreCase) >= 0 Then
        For i As Integer = 0 To l.Count - 1
          Dim item = l(i)
          Dim s = TryCast(item.Value, String)
          If s IsNot Nothing AndAlso s.IndexOf("%2F") > 0 AndAlso s.IndexOfAny(New Char() {"\"c, "/"c}) < 0 Then
            l(i) = New KeyValuePair(Of String, Object)(item.Key, Uri.UnescapeDataString(s))
          End If
        Next
      End If
      c.AddValues(l)
      Return c
    End Function

    Friend Shared Sub WriteOutputText(ByVal fileName As String, ByVal params As OutputParameters, ByVal text As String)
      ' ToFiles writes nothing here, and unlisted formats exit too.
      Select Case params.OutputDataFormat
        Case OutputDataFormat.ToFiles
          Exit Sub
        Case OutputDataFormat.Auto, OutputDataFormat.TXT, OutputDataFormat.CSV, OutputDataFormat.JSON
          ' TXT and CSV are templated only with an explicit placeholder; JSON defaults to table.
          Dim placeHolder = If(params.PlaceHolder, If(params.OutputDataFormat = OutputDataFormat.JSON, "table", Nothing))
          If Not String.IsNullOrEmpty(params.Template) AndAlso File.Exists(params.Template) AndAlso Not String.IsNullOrEmpty(placeHolder) AndAlso Not params.NoTemplate Then
            Dim template As String
            If params.OutputEncoding Is Nothing Then
              template = File.ReadAllText(params.Template)
            Else
              ' With an encoding, the template is read in it and its charset declarations are set
              ' to its WebName.
              template = File.ReadAllText(params.Template, params.OutputEncoding)
              template = DataReaderToXmlConverter.SetHtmlCharset(template, params.OutputEncoding.WebName)
            End If
            text = DataReaderToXmlConverter.MakeHtml(template, params.Title, placeHolder, text)
          End If

        Case OutputDataFormat.HTM, OutputDataFormat.XML
          Dim template As String
          ' An existing output file becomes the template and is deleted, so new rows merge into
          ' the previous output. NoTemplate passes Nothing, which makes MakeHtml return the text
          ' unchanged.
          If Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName) Then
            If params.OutputEncoding Is Nothing Then
              template = File.ReadAllText(fileName)
            Else
              template = File.ReadAllText(fileName, params.OutputEncoding)
            End If
            File.Delete(fileName)
          ElseIf params.NoTemplate Then
            template = Nothing
          Else
            template = GetTemplate(params.Template, params.OutputDataFormat)
            If params.OutputEncoding IsNot Nothing Then template = DataReaderToXmlConverter.SetHtmlCharset(template, params.OutputEncoding.WebName)
          End If
          text = DataReaderToXmlConverter.MakeHtml(template, params.Title, params.PlaceHolder, text)

        Case Else
          Exit Sub

      End Select

      ' Creates a missing output directory before appending.
      If Not String.IsNullOrEmpty(fileName) Then
        Dim dirName = Path.GetDirectoryName(Path.GetFullPath(fileName))
        If Not String.IsNullOrEmpty(dirName) AndAlso Not Directory.Exists(dirName) Then Directory.CreateDirectory(dirName)
      End If

      AppendAllText(fileName, text, params.OutputEncoding)

    End Sub

    ''' <summary>
    ''' Any CRLF wins over a bare LF, so a mix of both gives CRLF. CR alone gives CR, and content
    ''' without breaks falls back to Environment.NewLine.
    ''' </summary>
    Private Shared Function DetectNewLine(ByVal content As String) As String
      Dim index As Integer = content.IndexOf(ControlChars.Lf)
      If index >= 0 Then
        Return If(content.IndexOf(vbCrLf, StringComparison.Ordinal) >= 0, vbCrLf, vbLf)
      ElseIf content.IndexOf(ControlChars.Cr) >= 0 Then
        Return vbCr
      End If
      Return Environment.NewLine
    End Function

    ''' <summary>
    ''' The name must equal a full manifest resource name, ignoring case. When nothing matches, the
    ''' result is Nothing.
    ''' </summary>
    Private Shared Function GetResource(ByVal resourceName As String) As String
      Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
      Dim names = asm.GetManifestResourceNames
      Dim resName As String = Nothing
      For i As Integer = 0 To names.Length - 1
        If String.Compare(resourceName, names(i), StringComparison.OrdinalIgnoreCase) = 0 Then resName = names(i) : Exit For
      Next
      If resName Is Nothing Then Return Nothing
      Using r As StreamReader = New StreamReader(asm.GetManifestResourceStream(resName))
        If (r IsNot Nothing) Then Return r.ReadToEnd()

      End Using
      Return Nothing
    End Function

    ''' <summary>
    ''' An embedded default is used when no file is found or the file is empty. Every format except
    ''' XML uses the htm template.
    ''' </summary>
    Private Shared Function GetTemplate(ByVal templateFileName As String, ByVal outputDataFormat As OutputDataFormat) As String
      If String.IsNullOrEmpty(templateFileName) OrElse Not File.Exists(templateFileName) Then templateFileName = GetTemplateFileName(outputDataFormat)
      Dim template As String = Nothing
      If Not String.IsNullOrEmpty(templateFileName) Then template = File.ReadAllText(templateFileName)
      If String.IsNullOrEmpty(template) Then
        If outputDataFormat = OutputDataFormat.XML Then template = GetResource("DefaultTemplate.xml") Else template = GetResource("DefaultTemplate.htm")
      End If

      Return template
    End Function

    Private Shared Function GetTemplateFileName(ByVal outputDataFormat As OutputDataFormat) As String
      Dim folder As String = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath)
      Dim resPath As String = folder & "\Resources\"
      Dim ex = If(outputDataFormat = OutputDataFormat.XML, "xml", "htm")

      Dim res As String = Path.Combine(resPath, "TableTemplate." & ex)
      If File.Exists(res) Then Return res
      res = Path.Combine(resPath, "table-template." & ex)
      If File.Exists(res) Then Return res
      Return Nothing
    End Function

    ''' <summary>
    ''' Subtracting the ticks past the second turns 12:00:05.734 into 12:00:05.000.
    ''' </summary>
    Friend Shared Sub SetRoundedFileTime(ByVal fileName As String)
      If String.IsNullOrEmpty(fileName) Then Exit Sub
      Dim fileTime = DateTime.Now
      fileTime = fileTime.AddTicks(-fileTime.Ticks Mod TimeSpan.TicksPerSecond)
      File.SetLastWriteTime(fileName, fileTime)
    End Sub

    Friend Shared Sub WriteAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As Encoding)

      If String.IsNullOrEmpty(fileName) Then
        WriteAllTextToConsole(text, outputEncoding)
      Else
        If outputEncoding Is Nothing Then
          File.WriteAllText(fileName, text)
          SetRoundedFileTime(fileName)
        Else
          File.WriteAllText(fileName, text, outputEncoding)
          SetRoundedFileTime(fileName)
        End If
      End If
    End Sub

    Friend Shared Sub AppendAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As Encoding)

      ' Output goes to the console when fileName is empty, holds invalid path characters, or its
      ' name part holds invalid file-name characters.
      If Not (Not String.IsNullOrEmpty(fileName) AndAlso fileName.IndexOfAny(Path.GetInvalidPathChars) < 0) OrElse
         Not Path.GetFileName(fileName).IndexOfAny(Path.GetInvalidFileNameChars) < 0 Then

        WriteAllTextToConsole(text, outputEncoding)
      Else
        If outputEncoding Is Nothing Then
          File.AppendAllText(fileName, text)
          SetRoundedFileTime(fileName)
        Else
          File.AppendAllText(fileName, text, outputEncoding)
          SetRoundedFileTime(fileName)
        End If
      End If
    End Sub

    ''' <summary>
    ''' The console encoding is switched only when code pages differ. Finally restores it even if
    ''' Write throws.
    ''' </summary>
    Friend Shared Sub WriteAllTextToConsole(ByVal text As String, ByVal outputEncoding As Encoding)
      If outputEncoding Is Nothing OrElse Console.OutputEncoding.CodePage = outputEncoding.CodePage Then
        Console.Write(text)
      Else
        Dim savedEncoding = Console.OutputEncoding
        Console.OutputEncoding = outputEncoding
        Try
          Console.Write(text)
        Finally
          Console.OutputEncoding = savedEncoding
        End Try
      End If
    End Sub

  End Class

End Namespace
