' Loads a small table from a file or standard input and gives row and column access to it. Load
' tests the text to choose a CSV or fixed-text parser. It parses into a column-by-row array whose
' row 0 is the header, then maps header names to column indexes. The indexers take zero-based data
' rows and add one to step over the header row. InputColumn is a separate holder for a column's
' name, index, type and culture settings.
Imports Galtario.Data.Converters.Parsers
Imports Microsoft.VisualBasic.FileIO

Namespace Data.Converters.Parsers

    Friend Class InputColumn
        Public Property ColumnName As String
        Public Property DataIndex As Integer

        Public Property DataType As DataType
        Public Property Culture As Globalization.CultureInfo
        Public Property DateFormat As Tuple(Of Globalization.CultureInfo, String)

        Public Overrides Function ToString() As String
            Return ColumnName
        End Function

    End Class

    Friend Class TaskFile

        Private Data(0, 0) As Object

        Friend ReadOnly Property FileName As String
        Friend ReadOnly Property Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Friend ReadOnly Property RowCount As Integer
            Get
                ' The second dimension counts rows including the header, so a header-only table
                ' gives 0.
                Return Data.GetLength(1) - 1

            End Get
        End Property

        Default Friend ReadOnly Property Value(row As Integer, columnName As String) As Object
            Get
                Dim col As Integer
                If Not _Columns.TryGetValue(columnName, col) Then
                    ' Unknown names give Nothing rather than an exception; numeric indexes outside
                    ' the array still throw.
                    Return Nothing

                Else
                    Return Data(col, row + 1)

                End If

            End Get
        End Property

        Default Friend ReadOnly Property Value(row As Integer, col As Integer) As Object
            Get
                Return Data(col, row + 1)

            End Get
        End Property

        Friend ReadOnly Property StringValue(row As Integer, col As Integer) As String
            Get
                Return CStr(Data(col, row + 1))

            End Get
        End Property

        Friend ReadOnly Property IntegerValue(row As Integer, col As Integer) As Integer
            Get
                If Data(col, row + 1) Is Nothing Then
                    Return 0

                ElseIf TypeOf Data(col, row + 1) Is Double OrElse TypeOf Data(col, row + 1) Is Integer Then
                    ' CInt rounds Doubles to even at halves, so 2.5 gives 2 and 3.5 gives 4.
                    Return CInt(Data(col, row + 1))

                Else
                    Dim num As Integer
                    ' Other values are parsed as plain integers with the invariant culture: "42"
                    ' gives 42, while "4.2" or "abc" give 0.
                    If Integer.TryParse(Data(col, row + 1).ToString(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, num) Then
                        Return num

                    Else
                        Return 0

                    End If

                End If

            End Get
        End Property

        Friend Sub New(fileName As String, inputEncoding As Text.Encoding)
            _FileName = fileName
            Load(GetContent(fileName, inputEncoding))

        End Sub

        Friend Sub New(fileName As String, text As String)
            _FileName = fileName
            Load(text)

        End Sub

        Private Sub Load(text As String)
            Data = New Object(0, 0) {}
            ' A placeholder that remains a one-column table named "No data" if parsing leaves Data
            ' unchanged.
            Data(0, 0) = "No data"

            Dim parser As IParser
            If ParserCsv.IsCSV(text, Nothing) Then
                parser = New ParserCsv(Nothing)

            Else
                parser = New ParserText(Nothing)

            End If

            Dim parserEx As String = Nothing
            parser.ParseText(text, Data, parserEx)
            For c As Integer = 0 To Data.GetLength(0) - 1
                ' Later duplicate header names overwrite earlier ones in the map.
                _Columns(CStr(Data(c, 0))) = c
            Next

        End Sub

        Friend Shared Function GetContent(fileName As String, inputEncoding As Text.Encoding) As String
            If String.IsNullOrEmpty(fileName) Then
                ' An empty file name reads all of standard input instead.
                Return Console.In.ReadToEnd()
            Else
                If Not IO.File.Exists(fileName) Then
                    Return Nothing

                Else
                    ' Text.Encoding.Default is used when no encoding is given; a missing file
                    ' yields Nothing above.
                    Return IO.File.ReadAllText(fileName, If(inputEncoding, Text.Encoding.Default))

                End If

            End If

        End Function

    End Class

End Namespace
