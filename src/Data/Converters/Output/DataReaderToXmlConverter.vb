' Renders the records of an IDataSource as an HTML table or as XML elements named after the
' columns, and appends the markup to the inherited Result. DoConvertDataReader chooses the tags
' and the escaping function for the mode and lets the base class settle columns and formats. It
' then skips Offset records and writes one row per record up to Limit. GetStringValue and
' GetBinaryValue use the escaping function set there, so they rely on DoConvertDataReader having
' run first. The shared MakeHtml and SetHtmlCharset merge finished text into a template.
Imports System.Net
Imports System.Security
Imports System.Xml

Namespace Data.Converters.Output

  Friend Class DataReaderToXmlConverter
    Inherits DataReaderConverterBase

    ''' <summary>
    ''' XML output gets ISO 8601-style date and time formats, while HTML keeps the base defaults.
    ''' </summary>
    Friend Sub New(ByVal isHtml As Boolean)
      _IsHtml = isHtml
      If Not isHtml Then
        DefaultDateTimeFormat = "yyyy'-'MM'-'dd'T'HH':'mm':'ss"
        DefaultDateFormat = "yyyy'-'MM'-'dd"
        DefaultTimeFormat = "HH':'mm':'ss"
      End If
    End Sub

    Public ReadOnly Property IsHtml As Boolean

    Public Property TableTag As String = "table"
    Public Property TrTag As String = "tr"
    Public Property ThTag As String = "th"
    Public Property TdTag As String = "td"

    Public Property XmlRoot As String = "table"
    Public Property XmlRow As String = "row"
    Private StringFunction As Func(Of String, String)

    Private Protected Overrides Sub DoConvertDataReader(ByVal reader As IDataSource)
      Dim tableStartTag As String, tableEndTag As String
      Dim rowStartTag As String, rowEndTag As String
      If IsHtml Then
        StringFunction = AddressOf GetHtmlStringValue
        tableStartTag = "<" & TableTag & ">" & NewLine
        tableEndTag = "</" & TableTag & ">" & NewLine
        rowStartTag = "<" & TrTag & ">"
        rowEndTag = "</" & TrTag & ">"
      Else
        StringFunction = AddressOf GetXmlStringValue
        ' An empty XmlRoot or XmlRow leaves the tag Nothing, which StringBuilder.Append adds as
        ' nothing, so the output has no root or row wrapper.
        If String.IsNullOrEmpty(XmlRoot) Then
          tableStartTag = Nothing
          tableEndTag = Nothing
        Else
          tableStartTag = "<" & XmlRoot & ">" & NewLine
          tableEndTag = "</" & XmlRoot & ">" & NewLine
        End If
        If String.IsNullOrEmpty(XmlRow) Then
          rowStartTag = Nothing
          rowEndTag = Nothing
        Else
          rowStartTag = "<" & XmlRow & ">"
          rowEndTag = "</" & XmlRow & ">"
        End If
      End If

      CalculateOutputColumns(reader)
      CalculateOutputFormats(reader, Nothing)

      Dim columns As Integer = OutputColumns.Count
      Dim defaultTdStartTag As String = "<" & TdTag & ">"
      Dim defaultTdEndTag As String = "</" & TdTag & ">"
      Dim defaultHtmlStartTag As String = If(IsHtml, "<" & TdTag & " class=""r"">", Nothing)
      Dim startTag As String = defaultTdStartTag, endTag As String = defaultTdEndTag

      ' In XML the encoded row-number name becomes the element name of the row-number cell, while
      ' HTML writes that cell with plain td tags.
      If Not String.IsNullOrEmpty(RowNumName) Then RowNumName = If(IsHtml, WebUtility.HtmlEncode(RowNumName), XmlConvert.EncodeName(RowNumName))
      If Not IsHtml Then
        startTag = "<" & RowNumName & ">"
        endTag = "</" & RowNumName & ">"
      End If

      Dim value As Object = Nothing, stringValue As String = Nothing
      Dim starts As String() = New String(columns - 1) {}, ends As String() = New String(columns - 1) {}

      If IsHtml Then
        For i As Integer = 0 To columns - 1
          starts(i) = defaultTdStartTag : ends(i) = defaultTdEndTag
        Next
      Else
        ' XmlConvert.EncodeName turns aliases with spaces or other disallowed characters into
        ' legal element names.
        For i As Integer = 0 To columns - 1
          Dim s = XmlConvert.EncodeName(OutputColumns(i).AliasColumnName)
          starts(i) = "<" & s & ">" : ends(i) = "</" & s & ">"
        Next
      End If

      Dim sb As New Text.StringBuilder
      Dim doColumnIsHtml As Boolean
      sb.Append(tableStartTag)
      ' Only HTML gets a header row, because in XML the column names are already the element
      ' names.
      If IsHtml AndAlso Not SkipHeaderOutput Then
        sb.Append(rowStartTag)
        Dim headerTdStartTag As String = "<" & ThTag & ">", headerTdEndTag As String = "</" & ThTag & ">"
        For i As Integer = 0 To columns - 1
          sb.Append(headerTdStartTag)
          sb.Append(WebUtility.HtmlEncode(OutputColumns(i).AliasColumnName))
          sb.Append(headerTdEndTag)
        Next
        sb.Append(rowEndTag) : sb.Append(NewLine)
      End If
      ' RowNumber is incremented before the check, so exactly Limit records are written. With
      ' Limit 2, records 1 and 2 are output and the third ends the loop.
      Dim lastRow As Integer = If(Limit > 0, Limit + 1, Integer.MaxValue - 1)
      RowNumber = 0
      For i As Integer = 0 To Offset - 1
        If Not reader.Read Then Exit For
      Next
      While reader.Read()
        RowNumber += 1
        If RowNumber = lastRow Then Exit While

        sb.Append(rowStartTag)
        If Not SkipRowNumber Then sb.Append(startTag) : sb.Append(RowNumber) : sb.Append(endTag)
        For i As Integer = 0 To columns - 1
          Dim column = OutputColumns(i)
          value = GetReaderValue(reader, column)

          ' A column's format type is settled from its first non-null value.
          If value IsNot Nothing AndAlso Not column.FormatDetected Then
            column.FormatDetected = True
            If DetectDatesInStrings Then column.FormatType = DetectActualStringFormat(value, column.FormatType)
          End If

          stringValue = GetValue(value, column, doColumnIsHtml)
          sb.Append(If(doColumnIsHtml AndAlso IsHtml, defaultHtmlStartTag, starts(i)))
          sb.Append(stringValue)
          sb.Append(ends(i))
        Next
        sb.Append(rowEndTag) : sb.Append(NewLine)
      End While
      sb.Append(tableEndTag)

      ' A result with one record and one column whose value is Nothing adds nothing to Result. A
      ' string starting with ? or < after leading whitespace, such as stored XML, is appended raw
      ' in place of the table.
      If columns = 1 AndAlso RowNumber = 1 Then
        ' -- skip output only one quoted string (simulating scalar data)
        If value Is Nothing Then Exit Sub
        Dim text = TryCast(value, String)
        If text IsNot Nothing AndAlso (text.TrimStart.StartsWith("?", StringComparison.Ordinal) OrElse text.TrimStart.StartsWith("<", StringComparison.Ordinal)) Then
          Result &= text
          Exit Sub
        End If
      End If

      Result &= sb.ToString
    End Sub

    Private Function GetHtmlStringValue(ByVal value As String) As String
      ' Text with two or more line feeds gets each break turned into <br>, with CRLF collapsed
      ' first. With a single line feed, IndexOf equals LastIndexOf, so only encoding happens.
      If value.IndexOf(ControlChars.Lf) <> value.LastIndexOf(ControlChars.Lf) Then Return WebUtility.HtmlEncode(value).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
      Return WebUtility.HtmlEncode(value)
    End Function

    Private Function GetXmlStringValue(ByVal value As String) As String
      Return SecurityElement.Escape(value)
    End Function

    Private Protected Overrides Function GetStringValue(ByVal value As String) As String
      Return StringFunction.Invoke(value)
    End Function

    ''' <summary>
    ''' Hex forms become 0x: \xABCD gives 0xABCD, and X'ABCD' drops X' and the closing quote to give
    ''' 0xABCD. Values shorter than three characters pass unchanged, and anything else is escaped as
    ''' text.
    ''' </summary>
    Private Protected Overrides Function GetBinaryValue(ByVal value As String) As String
      If String.IsNullOrEmpty(value) OrElse value.Length < 3 Then Return value
      Select Case value.Substring(0, 2)
        Case "0x" : Return value
        Case "\x" : Return "0" & value.Substring(1)
        Case "X'" : Return "0x" & value.Substring(2, value.Length - 3)
        Case Else : Return StringFunction.Invoke(value)
      End Select
    End Function

    ''' <summary>
    ''' Only the first {title} and the first placeholder are replaced, both matched ignoring case,
    ''' and {title} is removed even when title is empty. A placeholder without a leading brace is
    ''' wrapped, so data becomes {data}. Without the placeholder, text goes before &lt;/body&gt; or
    ''' at the end, untrimmed.
    ''' </summary>
    Public Shared Function MakeHtml(ByVal template As String, ByVal title As String, ByVal placeHolder As String, ByVal text As String) As String
      If String.IsNullOrEmpty(template) Then Return text
      Dim result = template
      Dim index As Integer = result.IndexOf("{title}", StringComparison.OrdinalIgnoreCase)

      If index >= 0 Then
        result = result.Remove(index, "{title}".Length)
        If Not String.IsNullOrEmpty(title) Then result = result.Insert(index, title)
      End If

      If String.IsNullOrEmpty(placeHolder) Then
        placeHolder = "{table}"
      ElseIf Not placeHolder.StartsWith("{", StringComparison.OrdinalIgnoreCase) Then
        placeHolder = "{" & placeHolder & "}"
      End If
      index = result.IndexOf(placeHolder, StringComparison.OrdinalIgnoreCase)
      If index >= 0 Then
        result = result.Remove(index, placeHolder.Length)
        If Not String.IsNullOrEmpty(text) Then result = result.Insert(index, text.TrimEnd)
      ElseIf Not String.IsNullOrEmpty(text) Then
        index = result.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
        If index >= 0 Then result = result.Insert(index, text) Else result &= text
      End If

      Return result
    End Function

    ''' <summary>
    ''' The first pattern rewrites a meta charset value, quoted or not. The second rewrites a
    ''' double-quoted encoding value. Every match is replaced.
    ''' </summary>
    Public Shared Function SetHtmlCharset(ByVal text As String, ByVal charset As String) As String
      If String.IsNullOrEmpty(text) Then Return text
      text = System.Text.RegularExpressions.Regex.Replace(text, "(<meta [^<]*?charset=[""']?)([^""']+)", "$1" & charset)
      text = System.Text.RegularExpressions.Regex.Replace(text, "(<?xml [^<]*?encoding="")([^""]+)", "$1" & charset)
      Return text
    End Function

  End Class

End Namespace
