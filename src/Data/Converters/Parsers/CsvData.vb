' Wraps a parsed table and the parser that produced it. The table is a column-by-row array whose
' row 0 holds the header names. Header names and a case-insensitive name-to-index map are built
' lazily on first access. ApplyFormatFile can replace those names from a format file and mark
' columns to skip. The parser-dependent properties report the CSV separator or the fixed-length
' column layout.
Namespace Data.Converters.Parsers

    Friend Class CsvData

        Friend Property Data As Object(,)

        Friend ReadOnly Property Parser As IParser

        Friend ReadOnly Property ColumnSeparator As String
            Get
                Dim parserCsv As ParserCsv = TryCast(Parser, ParserCsv)
                If parserCsv IsNot Nothing Then
                    Return parserCsv.ColumnSeparator

                Else
                    ' A CsvData built straight from an array has no parser, so it also gets
                    ' Chr(0).
                    Return Chr(0) ' not empty in order to force a mandatory quoted for every output value

                End If

            End Get
        End Property

        Private ReadOnly _FieldNames As New List(Of String)

        Friend ReadOnly Property FieldNames As IList(Of String)
            Get
                ' Built from the header row only while the list is empty; once filled here or by
                ' ApplyFormatFile it is not rebuilt from Data.
                If _FieldNames.Count = 0 Then
                    For c As Integer = 0 To Data.GetLength(0) - 1
                        _FieldNames.Add(CStr(Data(c, 0)))
                    Next

                End If

                Return _FieldNames

            End Get
        End Property

        Friend ReadOnly Property IsFixedLength As Boolean
            Get
                Return TypeOf (Parser) Is ParserText
            End Get
        End Property

        Friend ReadOnly Property FixedLengthColumns As IList(Of TextColumn)
            Get
                Dim parserText As ParserText = TryCast(Parser, ParserText)
                If parserText IsNot Nothing Then
                    Return parserText.Columns

                Else
                    Return Nothing

                End If

            End Get
        End Property

        Friend ReadOnly Property SkippedColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _FieldColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Friend ReadOnly Property FieldColumns As IDictionary(Of String, Integer)
            Get
                If _FieldColumns.Count = 0 Then
                    For c As Integer = 0 To FieldNames.Count - 1
                        ' Names are compared ignoring case, and on duplicate names the later
                        ' column index wins.
                        _FieldColumns(FieldNames(c)) = c
                    Next

                End If

                Return _FieldColumns

            End Get
        End Property

        Friend Sub New(text As String, parserParameters As IDictionary(Of String, Object))
            If parserParameters Is Nothing Then
                parserParameters = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

            End If

            ' Parser has no setter, so its backing field is passed, together with Data, for
            ' GetTextData to fill.
            InputConverter.GetTextData(text, parserParameters, Data, _Parser, False)

        End Sub

        Friend Sub New(data As Object(,))
            Me.Data = data

        End Sub

        Friend Function ApplyFormatFile(fmtFileName As String, inputEncoding As Text.Encoding) As Boolean
            If String.IsNullOrEmpty(fmtFileName) Then
                Return True

            End If

            Dim fmtReader As New FmtReader(fmtFileName, inputEncoding)
            If fmtReader.Fields.Count = 0 Then
                Return True

            End If

            _FieldNames.Clear()
            _FieldColumns.Clear()
            For Each fld As FmtField In fmtReader.Fields
                ' A size of "0" drops the field entirely, so it gets no name. An order of "0"
                ' keeps the name but lists it in SkippedColumns.
                If fld.Size = "0" Then
                    ' skip field
                    Continue For

                End If

                Dim fldName As String = FmtField.GetUnquotedValue(fld.Name)
                _FieldNames.Add(fldName)
                If fld.Order = "0" Then
                    ' do not import this column
                    SkippedColumns.Add(fldName)

                End If

            Next

            ' Succeeds when there is no data yet or when the column count matches the kept names.
            ' For example, four format fields with one of size "0" need three data columns.
            If Data Is Nothing Then
                Return True

            ElseIf Data.GetLength(0) <> _FieldNames.Count Then
                Return False

            Else
                Return True

            End If

        End Function

    End Class

End Namespace
