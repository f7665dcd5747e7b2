Option Strict On
Option Explicit On
Imports Galtario.Data.DbRemote
Imports Galtario.Data.DbJson
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO
Imports Galtario.Data.DbTypeTuple

Namespace Data.DbCore
    ''' <summary>
    ''' Maps reader columns to output columns and builds the result array; RowNumColumn and
    ''' EditLinkColumn are -1 when the service column is absent.
    ''' </summary>
    Friend Class DataContainer

        'received from command
        Friend Property Provider As DbProvider

        ' service columns
        Friend Const _RowNum As String = "_RowNum"
        Friend Const _EditLink As String = "_EditLink"

        '[optional] if output is assigned with a command passed to ExecuteReader
        ' assure reader's properties are copied to the container
        ' that script generator doesn't add RowNum or EditLink into the reader
        Friend DataReaderFunctions As DbDataReaderAdaptiveFunctions
        ' -> Selector.SelectResults and Data.AssignReaderProperties

        ' initial data
        Friend Arr(,) As Object 'for arrays - result of reading as well as the output for data passed as array
        Friend IsSameObject As Boolean 'Arr variable and output expression belong to the same variable (can only be in case of append)
        'initialized from data container provided outside of command 
        Friend FormatLoaded As Boolean 'ColumnNames, ColumnIndexes and DataTypes
        Friend AddRowNum As Boolean
        Friend AddEditLink As Boolean
        ' next 2 properties are initialized by command but could be redefined by data container
        Friend AddHeaders? As Boolean = Nothing 'inside of data, is used in ConvertValuesToArray; output from the command, always has value
        Friend HasHeaders As Boolean = True 'even when value is preset in command this value has to be reaffirmed after container's properties are set BEFORE data is put into container
        Friend RowColArray As Boolean 'inside of data, is used in ConvertValuesToArray: for arrays to decide if should be filled in by rows or by columns
        Friend RowNumColumn As Integer 'RowNum line column index in actual HowRead() call
        Friend EditLinkColumn As Integer 'actual EditLink column index
        Friend HeadersQuoted As Boolean
        Friend ValuesQuoted As Boolean

        'next 4 properties are taken from DataReader and provided optionally by a custom reader populating data container manually
        Friend DataReaderColumnNames As IList(Of String) 'from reader
        Friend DataReaderColumnTypeNames As IList(Of String) 'from reader
        Friend DataReaderColumnTypes As IList(Of Type) 'typed columns from reader - actualized when reader is provided
        Friend DataReaderColumnContexts() As DbReaderColumnContext

        'next 3 sets of columns is the output columns - the actual set for the actual HowRead() call
        Friend ColumnNames As IList(Of String) 'actual column names
        Friend ColumnIndexes As IDictionary(Of String, Integer) 'form ColumnNames in function UpdateColumnIndexes
        Friend DataTypes As IList(Of Type) 'actual column types

        Friend JsonFormColumns(,) As Object 'two dimensions, first one is a list of columns (the only one in most cases) and the second c onsists of ("path", "label", "type", expression), "label" and "type"
        Friend HasValues() As Boolean 'indicates if the correspondent column has values (updated only after complete data array is prepared)

        Friend AllowAbsentDesiredColumns As Boolean = True ' initialized as the default vbNullChar for columns passed via array or always True for data & jdata and not loaded from a file or DataReader
        Friend DesiredColumnNames As IList(Of String) ' originally from command line, { "LINES" } or { "HEAD:<COLUMN LIST>" } or { "SCHEMA" }

        'command's properties, used within of data container only
        Friend DesiredColumnsLoaded As Boolean
        Friend FormulaColumns As ISet(Of String) 'from cmd.FormulaColumns
        Friend FieldTypes As IDictionary(Of String, DbTypeEx) 'from cmd.FieldTypes
        Friend ReaderMappings As IList(Of Tuple(Of Integer, Integer)) 'refer to reader's column index and indicate from which columns to fill this fields
        Friend AppliedFormulaColumns As ISet(Of String) ' cmd.AppliedFormulaColumns
        Friend EditLinkFormat As String ' cmd.EditLinkFormat
        Friend Keys As IList(Of String) ' cmd.Keys
        Friend KeyFunctions As IList(Of Func(Of Object, Object)) ' cmd.KeyFunctions


        ''' <summary>
        ''' Case-insensitive lookup; with duplicate names the later index wins, e.g. lowerBound 1
        ''' and {"A","B"} give A=1, B=2.
        ''' </summary>
        Friend Sub UpdateColumnIndexes(lowerBound As Integer)
            ColumnIndexes = New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
            For i As Integer = 0 To ColumnNames.Count - 1
                ColumnIndexes(ColumnNames(i)) = lowerBound + i
            Next
        End Sub

        Friend Sub UpdateHasValues()
            If Arr Is Nothing Then
                Return
            End If
            Dim RowBound As Integer = Arr.GetLowerBound(1)
            Dim RowUbound As Integer = Arr.GetUpperBound(1)
            ReDim HasValues(RowUbound - RowBound)
            DataTypes = New List(Of Type)
            Dim ColumnIndexes As New List(Of Integer)
            For col As Integer = RowBound To RowUbound
                ColumnIndexes.Add(col)
                DataTypes.Add(Nothing)
            Next
            For row As Integer = Arr.GetLowerBound(0) + If(HasHeaders, 1, 0) To Arr.GetUpperBound(0)
                ' Walks the pending columns backwards so that RemoveAt does not shift entries not
                ' yet visited in this row.
                For ColIndex As Integer = ColumnIndexes.Count - 1 To 0 Step -1
                    Dim col As Integer = ColumnIndexes(ColIndex)
                    ' The first non-null value found in a column decides its type; later rows
                    ' never change it.
                    If Arr(row, col) IsNot Nothing Then
                        Dim i As Integer = col - RowBound
                        HasValues(i) = True
                        DataTypes(i) = Arr(row, col).GetType()
                        ColumnIndexes.RemoveAt(ColIndex)
                    End If
                Next
                ' Stops scanning once every column has a value, so the cost ends at the row where
                ' the last column is first filled.
                If ColumnIndexes.Count = 0 Then
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Must run after DataReaderColumnNames, DataReaderColumnTypes and the Add flags are set,
        ''' and before ConvertValuesToArray.
        ''' </summary>
        Friend Shared Sub SetContainerProperties(data As DataContainer)

            data.RowNumColumn = -1
            data.EditLinkColumn = -1
            data.DesiredColumnsLoaded = False
            data.ColumnNames = New List(Of String)
            data.DataTypes = New List(Of Type)
            data.ReaderMappings = New List(Of Tuple(Of Integer, Integer))
            Dim ServiceColumnCount As Integer = (If(data.AddRowNum, 1, 0)) + (If(data.AddEditLink, 1, 0))
            If data.DesiredColumnNames IsNot Nothing Then
                ' if there are the correct number of desired columns they can be processed, otherwise it has to be loaded as a whole and desired columns applied after JSON->ARRAY conversion
                If data.DesiredColumnNames.Count >= data.DataReaderColumnNames.Count + ServiceColumnCount Then
                    'check if desired column names could be extracted from headers, otherwise it must be read fully and converted to array 
                    Dim ReaderColumnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To data.DataReaderColumnNames.Count - 1
                        ReaderColumnIndexes(data.DataReaderColumnNames(i)) = i
                    Next
                    For i As Integer = 0 To data.DesiredColumnNames.Count - 1
                        Dim ColumnName As String = data.DesiredColumnNames(i)
                        Dim ReaderColumnIndex As Integer
                        If ReaderColumnIndexes.TryGetValue(ColumnName, ReaderColumnIndex) Then
                            data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(ReaderColumnIndex, data.ColumnNames.Count))
                            data.ColumnNames.Add(data.DataReaderColumnNames(ReaderColumnIndex))
                            data.DataTypes.Add(data.DataReaderColumnTypes(ReaderColumnIndex))
                            ' Removing the name makes a repeated desired name miss the lookup, and
                            ' any name left over signals an unused reader column.
                            ReaderColumnIndexes.Remove(ColumnName)
                        Else
                            If Not data.AllowAbsentDesiredColumns Then
                                'desired column cannot be populated from reader
                                data.ReaderMappings.Clear()
                                Exit For
                            End If
                            ' Only _RowNum, _EditLink (exact case) or a formula column may be
                            ' absent from the reader; they become empty columns, and -1 marks them
                            ' as unmapped.
                            If Not (ColumnName <> _RowNum AndAlso ColumnName <> _EditLink) OrElse data.FormulaColumns.Contains(ColumnName) Then
                                'desired column would be null or formula column would be overrode
                                ReaderColumnIndex = -1
                                data.ColumnNames.Add(ColumnName)
                                data.DataTypes.Add(Nothing)
                            Else
                                data.ReaderMappings.Clear()
                                Exit For
                            End If
                        End If
                        If ColumnName.Equals(_RowNum, StringComparison.OrdinalIgnoreCase) Then
                            data.RowNumColumn = i
                            ' Service column types override whatever type the reader reported.
                            data.DataTypes(data.DataTypes.Count - 1) = GetType(Integer)
                            ' A reader column named _RowNum loses its mapping because the row
                            ' number is generated.
                            If ReaderColumnIndex >= 0 Then
                                data.ReaderMappings.RemoveAt(data.ReaderMappings.Count - 1)
                            End If
                        ElseIf ColumnName.Equals(_EditLink, StringComparison.OrdinalIgnoreCase) Then
                            data.EditLinkColumn = i
                            data.DataTypes(data.DataTypes.Count - 1) = GetType(String)
                        End If
                    Next
                    ' Falls back to the full reader layout when nothing mapped, any reader column
                    ' was left unused, or the presence of _RowNum or _EditLink differs from
                    ' AddRowNum or AddEditLink.
                    If (data.ReaderMappings.Count = 0 OrElse
                        ReaderColumnIndexes.Count > 0 OrElse
                        (data.RowNumColumn >= 0) <> data.AddRowNum) _
                        OrElse
                        (data.EditLinkColumn >= 0) <> data.AddEditLink _
                    Then
                        'desired columns couldn't be extracted from a reader string, extract them from a JSON
                        data.ReaderMappings.Clear()
                        data.ColumnNames.Clear()
                        data.DataTypes.Clear()
                        data.RowNumColumn = -1
                        data.EditLinkColumn = -1
                    Else
                        data.DesiredColumnsLoaded = True
                    End If
                End If
            End If
            ' Default layout: _RowNum, then _EditLink, then reader columns in order, e.g. reader
            ' {Id, Name} with both flags gives {_RowNum, _EditLink, Id, Name} and mappings (0,2),
            ' (1,3).
            If Not data.DesiredColumnsLoaded Then
                If data.AddRowNum Then
                    data.RowNumColumn = 0 'may be changed when EditLink added
                    data.ColumnNames.Add(_RowNum)
                    data.DataTypes.Add(GetType(Integer))
                End If
                If data.AddEditLink Then
                    'at this point EditLinkColumn always equals RowNumColumn + 1
                    Dim i As Integer = If(data.AddRowNum, 1, 0)
                    data.EditLinkColumn = i
                    data.ColumnNames.Insert(i, _EditLink)
                    data.DataTypes.Insert(i, GetType(String))
                End If
                For i As Integer = 0 To data.DataReaderColumnNames.Count - 1
                    Dim ColumnName As String = data.DataReaderColumnNames(i)
                    ' The reader's own _RowNum is dropped; the generated number takes its place.
                    If String.Equals(ColumnName, _RowNum, StringComparison.OrdinalIgnoreCase) Then
                        'service column name excluded from reader
                        Continue For
                    End If
                    ' With a service EditLink column the reader's _EditLink fills it; without one
                    ' it stays an ordinary column, and no link is generated since AddEditLink is
                    ' False.
                    If String.Equals(ColumnName, _EditLink, StringComparison.OrdinalIgnoreCase) Then
                        If data.EditLinkColumn >= 0 Then
                            'replace additional EditLink column in reader with service column
                            data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(i, data.EditLinkColumn))
                            Continue For
                        Else
                            data.EditLinkColumn = data.ColumnNames.Count
                        End If
                    End If
                    data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(i, data.ColumnNames.Count))
                    data.ColumnNames.Add(ColumnName)
                    data.DataTypes.Add(data.DataReaderColumnTypes(i))
                Next
            End If
            'all columns of the 1st row are resulting columns are marked as nonempty to detect formula columns
            ReDim data.HasValues(data.ColumnNames.Count - 1)
            If data.RowNumColumn >= 0 Then
                'RowNum column is always by default nonempty
                data.HasValues(data.RowNumColumn) = True
            End If
            If data.EditLinkColumn >= 0 AndAlso data.AddEditLink Then
                'EditLink column with a format is always nonempty
                data.HasValues(data.EditLinkColumn) = True
            End If
            ' A set AddHeaders wins; otherwise headers are written only when desired columns were
            ' not taken straight from the reader.
            data.HasHeaders = If(data.AddHeaders, Not data.DesiredColumnsLoaded)
            data.UpdateColumnIndexes(0)
        End Sub

        Friend Sub SetEmptyArray()
            ' No desired columns leaves Arr and ColumnNames unchanged.
            If DesiredColumnNames Is Nothing OrElse DesiredColumnNames.Count = 0 Then
                Return
            End If
            ColumnNames = New List(Of String)(DesiredColumnNames)
            Arr = GetEmptyArray(RowColArray, DesiredColumnNames)
        End Sub

        ''' <summary>
        ''' Returns a header-only array, 1 by n when rowCol is True, otherwise n by 1; Nothing for a
        ''' null or empty list.
        ''' </summary>
        Friend Shared Function GetEmptyArray(rowCol As Boolean, columns As IList(Of String)) As Object(,)
            If columns Is Nothing OrElse columns.Count = 0 Then
                Return Nothing
            End If
            Dim Arr(,) As Object
            If rowCol Then
                ReDim Arr(0, columns.Count - 1)
                For i As Integer = 0 To columns.Count - 1
                    Arr(0, i) = columns(i)
                Next
            Else
                ReDim Arr(columns.Count - 1, 0)
                For i As Integer = 0 To columns.Count - 1
                    Arr(i, 0) = columns(i)
                Next
            End If
            Return Arr
        End Function

        ''' <summary>'
        ''' Converts list of list data to data.Arr
        ''' </summary>
        ''' <param name="data"></param>
        ''' <param name="list">List of data</param>
        Friend Shared Sub ConvertValuesToArray(data As DataContainer, list As IList(Of IList(Of Object)))
            Dim RowColArray As Boolean = data.RowColArray
            ' Pre-incremented per row, so the first data row lands at 1 with headers and at 0
            ' without.
            Dim CurrentRow As Integer = If(data.HasHeaders, 0, -1)

            Dim RowNumColumn As Integer = data.RowNumColumn
            Dim IsRowNum As Boolean = RowNumColumn >= 0
            Dim ReaderMappings As IList(Of Tuple(Of Integer, Integer)) = data.ReaderMappings
            Dim EditLinkColumn As Integer = data.EditLinkColumn
            Dim IsEditLink As Boolean = data.AddEditLink AndAlso EditLinkColumn >= 0
            Dim EditLinkFormat As String = data.EditLinkFormat
            Dim Keys As IList(Of String) = data.Keys
            Dim KeyFunctions As IList(Of Func(Of Object, Object)) = data.KeyFunctions
            ' Keys and KeyFunctions must be non-null whenever edit links are requested.
            Dim KeyColumns() As Integer = If(IsEditLink, New Integer(Keys.Count - 1) {}, Nothing)
            Dim KeyValues() As Object = If(IsEditLink, New Object(Keys.Count - 1) {}, Nothing)
            ' KeyCount is the upper bound, not the count, so the loops below run 0 To KeyCount
            ' inclusive; with an empty Keys list it is -1 and no key is evaluated.
            Dim KeyCount As Integer = If(KeyValues Is Nothing, 0, KeyValues.GetUpperBound(0))

            If IsEditLink Then
                For k As Integer = 0 To Keys.Count - 1
                    Dim ColNum As Integer
                    ' Key names resolve against ColumnIndexes, so UpdateColumnIndexes must have
                    ' run; one missing key disables edit links for the whole result.
                    If data.ColumnIndexes.TryGetValue(Keys(k), ColNum) Then
                        KeyColumns(k) = ColNum
                    Else
                        IsEditLink = False
                        Exit For
                    End If
                Next
            End If
            Dim Arr(,) As Object
            If RowColArray Then
                ' Upper bound list.Count + CurrentRow gives one extra row for headers, e.g. 3 list
                ' rows with headers make 4 rows.
                ReDim Arr(list.Count + CurrentRow, data.ColumnNames.Count - 1)
            Else
                ReDim Arr(data.ColumnNames.Count - 1, list.Count + CurrentRow)
            End If

            If data.HasHeaders Then
                If RowColArray Then
                    For i As Integer = 0 To data.ColumnNames.Count - 1
                        Arr(0, i) = data.ColumnNames(i)
                    Next
                Else
                    For i As Integer = 0 To data.ColumnNames.Count - 1
                        Arr(i, 0) = data.ColumnNames(i)
                    Next
                End If
            End If

            ' Indexed by reader column index, so it must cover every Item1 in ReaderMappings.
            Dim TypedColumns() As DbReaderColumnContext = data.DataReaderColumnContexts

            For Row = 0 To list.Count - 1
                CurrentRow = CurrentRow + 1
                Dim Current As IList(Of Object) = list(Row)
                If RowColArray Then
                    If IsRowNum Then
                        ' The row number is the zero-based index into the list, not the array row.
                        Arr(CurrentRow, RowNumColumn) = Row
                    End If
                    For Each cm As Tuple(Of Integer, Integer) In ReaderMappings
                        Dim dc As Integer = cm.Item1
                        ' Short rows leave their missing trailing cells Nothing.
                        If dc < Current.Count Then
                            Dim Value As Object = Current(dc)
                            ' Nothing and DBNull leave the cell Nothing and do not mark the column
                            ' as having values.
                            If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then
                                data.HasValues(cm.Item2) = True
                                Arr(CurrentRow, cm.Item2) = TypedColumns(dc).GetValue(Value, TypedColumns(dc))
                            Else
                                ' the most of InvokeGetValue methods checks for Nothing and DbNull, sorry for that
                            End If
                        End If
                    Next
                    If IsEditLink Then
                        ' A link is built only when the cell is still empty, so a value mapped
                        ' from the reader's own _EditLink column is kept.
                        If Arr(CurrentRow, EditLinkColumn) Is Nothing Then
                            For k As Integer = 0 To KeyCount
                                ' Key functions receive the converted output cell, which may be
                                ' Nothing for a null or missing value.
                                KeyValues(k) = KeyFunctions(k).Invoke(Arr(CurrentRow, KeyColumns(k)))
                            Next
                            ' Placeholders {0}, {1}... follow the order of Keys, and String.Format
                            ' throws if the format refers past the last key value.
                            Arr(CurrentRow, EditLinkColumn) = String.Format(CultureInfo.InvariantCulture, EditLinkFormat, KeyValues)
                        End If
                    End If
                Else
                    If IsRowNum Then
                        Arr(RowNumColumn, CurrentRow) = Row
                    End If
                    For Each cm As Tuple(Of Integer, Integer) In ReaderMappings
                        Dim dc As Integer = cm.Item1
                        If dc < Current.Count Then
                            Dim Value As Object = Current(dc)
                            If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then
                                data.HasValues(cm.Item2) = True
                                Arr(cm.Item2, CurrentRow) = TypedColumns(dc).GetValue(Value, TypedColumns(dc))
                            Else
                                ' the most of InvokeGetValue methods checks for Nothing and DbNull, sorry for that
                            End If
                        End If
                    Next
                    If IsEditLink Then
                        If Arr(EditLinkColumn, CurrentRow) Is Nothing Then
                            For k As Integer = 0 To KeyCount
                                KeyValues(k) = KeyFunctions(k).Invoke(Arr(KeyColumns(k), CurrentRow))
                            Next
                            Arr(EditLinkColumn, CurrentRow) = String.Format(CultureInfo.InvariantCulture, EditLinkFormat, KeyValues)
                        End If
                    End If
                End If
            Next
            ' Assigned only after the whole array is built, so an exception leaves the previous
            ' Arr in place.
            data.Arr = Arr
        End Sub

    End Class
End Namespace
