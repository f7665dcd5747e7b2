' Holds the output options for a conversion run, plus two helpers that read column headers.
' Assigning RequiredColumns splits it by OutputSeparator. CheckRequiredColumns later tests the
' header row of a column-by-row array against that list. SetOutputColumnsFromFile reads the first
' line of an existing output file into CurrentOutputColumns through GetCsvHeaders. When called
' again with the same file name, it reuses the earlier result.
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers

Namespace Data.Converters.Output

    Friend Class OutputParameters

        ' user parameters, they are similar to cmdline options names
        Public Property OutputDataFormat As OutputDataFormat
        Public Property InputEncoding As Text.Encoding
        Public Property OutputEncoding As Text.Encoding
        Public Property OutputCultureInfo As Globalization.CultureInfo
        Public Property DateTimeFormat As String
        Public Property DateFormat As String
        Public Property TimeFormat As String
        Public Property OutputSeparator As String
        Public Property QuoteChar As String
        Public Property EscapeChar As String
        Public Property Add As String
        Public Property Append As Boolean
        Public Property AddRowNum As Boolean
        Public Property NoHeaders As Boolean
        Public Property NoRound As Boolean
        Public Property Limit As Integer
        Public Property Offset As Integer
        Public Property Title As String
        Public Property PlaceHolder As String
        Public Property Template As String
        Public Property NoTemplate As Boolean
        Public Property XmlRoot As String
        Public Property XmlRow As String
        Public Property HasRowNumber As Boolean
        Public Property IsSingleTask As Boolean

        Friend QuotedColumns As IList(Of String)

        ''' <summary>
        ''' Derived from RequiredColumns by its setter and rebuilt only when that property is
        ''' assigned.
        ''' </summary>
        Private ReadOnly RequiredColumnList As New List(Of String)
        Private _RequiredColumns As String
        Public Property RequiredColumns As String
            Get
                Return _RequiredColumns
            End Get
            Set(value As String)
                _RequiredColumns = value
                RequiredColumnList.Clear()
                If Not String.IsNullOrEmpty(value) Then
                    ' OutputSeparator is read at assignment time, so it must be set before
                    ' RequiredColumns. With separator "," the value "Id,,Name" gives Id and Name,
                    ' because empty entries are dropped.
                    RequiredColumnList.AddRange(value.Split({OutputSeparator}, StringSplitOptions.RemoveEmptyEntries))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Expects the array indexed as (column, row) with row 0 holding the headers. Returns True
        ''' when no columns are required. Otherwise returns True only when every required name is
        ''' among the headers, ignoring case, so required "id" matches header "ID".
        ''' </summary>
        Friend Function CheckRequiredColumns(arr As Object(,)) As Boolean
            If RequiredColumnList.Count > 0 Then
                Dim hs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For c As Integer = 0 To arr.GetLength(0) - 1
                    hs.Add(CStr(arr(c, 0)))
                Next

                For Each str As String In RequiredColumnList
                    If Not hs.Contains(str) Then
                        Return False

                    End If
                Next

            End If

            Return True

        End Function

        ' used to quickly return the already loaded columns from the file if have been already loaded and is the same file
        Private CurrentFileName As String
        ''' <summary>
        ''' Header names of the output file last passed to SetOutputColumnsFromFile; empty when that
        ''' file was missing or zero length.
        ''' </summary>
        Friend ReadOnly CurrentOutputColumns As New List(Of String)
        Friend Sub SetOutputColumnsFromFile(fileName As String, fileEncoding As Text.Encoding, separator As String, quoteChar As String, escapeChar As String)
            Dim fileFound As Boolean = IO.File.Exists(fileName) AndAlso (New IO.FileInfo(fileName).Length > 0)
            If Not fileFound Then
                CurrentOutputColumns.Clear()

            Else
                ' Only the name, compared ignoring case, decides reuse; the encoding, separator
                ' and quote arguments are not compared.
                If String.Equals(fileName, CurrentFileName, StringComparison.OrdinalIgnoreCase) Then
                    ' columns already loaded

                Else
                    GetCsvHeaders(fileName, fileEncoding, separator, quoteChar, escapeChar, CurrentOutputColumns)

                End If

            End If

            CurrentFileName = fileName

        End Sub

        Private Shared Sub GetCsvHeaders(fileName As String, fileEncoding As Text.Encoding, separator As String, quoteChar As String, escapeChar As String, columns As IList(Of String))
            ' An empty quote character falls back to the double quote.
            If String.IsNullOrEmpty(quoteChar) Then
                quoteChar = """"

            End If

            ' Cleared before opening, so any failure below leaves the list empty rather than
            ' holding the previous file's headers.
            columns.Clear()

            Dim sr As IO.StreamReader = Nothing

            Try
                If fileEncoding Is Nothing Then
                    sr = New IO.StreamReader(fileName)

                Else
                    sr = New IO.StreamReader(fileName, fileEncoding)

                End If

                Dim line As String = sr.ReadLine
                If Not String.IsNullOrEmpty(line) Then
                    ' Only the first line is split, and empty fields are dropped, so "a,,b" yields
                    ' two headers.
                    Dim headers As String() = line.Split({separator}, StringSplitOptions.RemoveEmptyEntries)
                    For Each hdr As String In headers
                        If Not String.IsNullOrEmpty(quoteChar) Then
                            If hdr.Length > 1 AndAlso hdr.StartsWith(quoteChar, StringComparison.Ordinal) AndAlso hdr.EndsWith(quoteChar, StringComparison.Ordinal) Then
                                ' Strips one character from each end, so "Name" in quotes becomes
                                ' Name.
                                hdr = hdr.Substring(1, hdr.Length - 2)

                            End If

                            ' Escaped quotes inside the name are collapsed: with escape \ the text
                            ' a\"b becomes a"b.
                            hdr = hdr.Replace(escapeChar & quoteChar, quoteChar)

                        End If

                        columns.Add(hdr)

                    Next
                End If

            Catch ex As Exception
                ' file not found, file access denied, file unreachable, ...

            Finally
                ' Closes the reader whether reading succeeded or an exception was swallowed.
                If sr IsNot Nothing Then sr.Close()

            End Try

        End Sub

    End Class

End Namespace
