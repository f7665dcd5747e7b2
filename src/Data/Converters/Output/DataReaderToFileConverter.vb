Imports System.IO
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.Converters.Output

    ''' <summary>
    ''' Class to convert data reader to text files.
    ''' </summary>
    ''' <seealso cref="IDataReaderConverter" />
    Friend Class DataReaderToFileConverter
        Implements IDataReaderConverter

        ''' <summary>
        '''  Initializes a new instance of the <see cref="DataReaderToFileConverter" /> class.
        ''' </summary>
        Public Sub New()
            ColumnTypes = New Dictionary(Of String, DbTypeEx)(4)
        End Sub

#Region "Implement IDataReaderConverter"

        ''' <summary>
        ''' Gets or sets DB server type.
        ''' </summary>
        Public Property ServerType As DbServerType Implements IDataReaderConverter.ServerType

        Friend Property Directory As String

        Friend Property FileNameField As String

        Friend Property FileExtension As String

        Friend Property OutputEncoding As Encoding

        Friend Property Limit As Integer

        ''' <summary>
        ''' Gets the result as a string.
        ''' </summary>
        ''' <remarks>
        ''' This value is valid for non-file based outputs.
        ''' For file outputs - empty.
        ''' </remarks>
        Public Property Result As String Implements IDataReaderConverter.Result

        ''' <summary>
        ''' Gets or sets a value how to detect date or time in a string.
        ''' </summary>
        ''' <value>The DetectDatesInStrings value.</value>
        Public Property DetectDatesInStrings As Boolean Implements IDataReaderConverter.DetectDatesInStrings

        ''' <summary>
        ''' Gets or sets the column types.
        ''' </summary>
        Public Property ColumnTypes As IDictionary(Of String, DbTypeEx) Implements IDataReaderConverter.ColumnTypes

#Region "Implement IDataReaderConverter Obsolete"

        ''' <summary>
        ''' Has no effect for file output, because the columns come from the reader itself.
        ''' </summary>
        Public Sub SetOutputColumns(Columns As IList(Of String), Aliases As IList(Of String)) Implements IDataReaderConverter.SetOutputColumns

        End Sub

        Public Sub AddValues(values As IList(Of KeyValuePair(Of String, Object))) Implements IDataReaderConverter.AddValues

        End Sub

#End Region

        ''' <summary>
        '''  Links data reader with the generated Text.
        ''' </summary>
        ''' <param name="reader">Data reader source.</param>
        Public Sub ConvertDataReader(reader As System.Data.Common.DbDataReader) Implements IDataReaderConverter.ConvertDataReader
            If reader Is Nothing Then
                Return
            End If

            ' Do...Loop While handles the current result set before calling NextResult, so every
            ' result set of the batch is processed.
            Do
                ConvertDataReaderToText(reader)
            Loop While reader.NextResult()

        End Sub

        ''' <summary>
        ''' Writes the files of an array (names in its first row, first column when transposed) as
        ''' it does those of a result set.
        ''' </summary>
        Public Sub ConvertArray(data As Object(,), transposed As Boolean) Implements IDataReaderConverter.ConvertArray
            Dim source As New ArrayDataSource(data, transposed)
            Dim table As New DataTable()
            For i As Integer = 0 To source.FieldCount - 1
                table.Columns.Add(source.GetName(i), GetType(Object))
            Next
            Do While source.Read()
                Dim row As DataRow = table.NewRow()
                For i As Integer = 0 To source.FieldCount - 1
                    row(i) = If(source.GetValue(i), DBNull.Value)
                Next
                table.Rows.Add(row)
            Loop
            ConvertDataReaderToText(table.CreateDataReader())
        End Sub

#End Region

        ''' <summary>
        '''  Links data reader with the generated Text.
        ''' </summary>
        ''' <param name="reader">Data reader to link.</param>
        Private Sub ConvertDataReaderToText(reader As IDataReader)
            If reader Is Nothing OrElse reader.FieldCount = 0 Then
                Return
            End If
            ' Only result sets with exactly two columns, one of them named FileNameField (ignoring
            ' case), produce files. Others are skipped without error. If both columns carry that
            ' name, column 0 is the file name.
            If reader.FieldCount <> 2 Then
                Return
            End If

            Dim fileNameOrdinal, contentOrdinal As Integer
            If String.Equals(reader.GetName(0), FileNameField, StringComparison.OrdinalIgnoreCase) Then
                fileNameOrdinal = 0
                contentOrdinal = 1
            ElseIf String.Equals(reader.GetName(1), FileNameField, StringComparison.OrdinalIgnoreCase) Then
                fileNameOrdinal = 1
                contentOrdinal = 0
            Else
                Return
            End If
            Dim count As Integer = 0
            Do While reader.Read()
                ' Rows with a null file name are skipped and do not count toward Limit.
                If reader.IsDBNull(fileNameOrdinal) Then
                    Continue Do
                End If
                ' FileExtension is appended verbatim, so it needs its own dot: "a" with ".txt"
                ' gives "a.txt", but with "txt" it gives "atxt".
                Dim fileName As String = reader.GetValue(fileNameOrdinal).ToString() & FileExtension
                Dim content As String = If(reader.IsDBNull(contentOrdinal), Nothing, reader.GetValue(contentOrdinal).ToString())

                ' Names that resolve outside Directory, such as "../x", give Nothing, and the row
                ' is skipped.
                fileName = ResolveOutputPath(fileName)
                If fileName Is Nothing Then
                    Continue Do
                End If
                ' An existing file of the same name is overwritten. If a name appears twice in the
                ' data, the file holds the last row's content. No encoding gives UTF-8 without a BOM.
                File.WriteAllText(fileName, content, If(OutputEncoding, New UTF8Encoding(False)))

                count += 1
                ' Limit 0 or less means no limit. Only files actually written are counted.
                If Limit > 0 AndAlso count >= Limit Then
                    Exit Do
                End If
            Loop

        End Sub

        Private Function ResolveOutputPath(fileName As String) As String
            ' An empty Directory means the current directory.
            Dim baseDir As String = Path.GetFullPath(If(String.IsNullOrEmpty(Directory), ".", Directory))
            Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, fileName))
            ' The trailing separator keeps a sibling such as "out2" from passing as inside "out".
            ' The comparison is ordinal, so it is case-sensitive.
            Dim prefix As String = If(Path.EndsInDirectorySeparator(baseDir), baseDir, baseDir & Path.DirectorySeparatorChar)
            If Not fullPath.StartsWith(prefix, StringComparison.Ordinal) Then
                Return Nothing
            End If
            Return fullPath
        End Function


    End Class
End Namespace
