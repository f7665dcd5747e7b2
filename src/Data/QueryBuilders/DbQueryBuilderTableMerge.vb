' Builds a merge script for one table from two DbQueryBuilderTableBase builders. For each source
' row, the update half goes to UpdateBuilder and the insert half to InsertBuilder, and Close puts
' the insert script after the update script. Initialize decides from the fields whether rows can
' be matched. With no usable where fields the builder writes plain inserts and has no update
' builder. Settings are forwarded to the builders, and after Close, Query, Commands and Dispose
' follow the combined output. Row text is filled from DbQueryBuilderRowTable templates that
' Initialize builds once.
Imports System.Text
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace Data.QueryBuilders
    Partial Class DbQueryBuilderTableMerge
        Implements IDbQueryBuilderTable

#Region "Data elements"

        Private Server As DbServer
        Private QueryObject As String
        Private Culture As System.Globalization.CultureInfo
        Private Closed As Boolean

        ''' <summary>
        ''' True when no usable where field exists; rows then become plain inserts, and deletes keep
        ''' TOP(1).
        ''' </summary>
        Private PureInsert As Boolean = False
        ''' <summary>
        ''' These templates are built once in Initialize and filled for each row. An empty
        ''' InsertCommandFormat makes every row produce nothing.
        ''' </summary>
        Private InsertCommandFormat As String
        Private UpdateCommandFormat As String
        Private DeleteCommandFormat As String
        Private ReadOnly Fields As New List(Of DbQueryBuilderField)

        ''' <summary>
        ''' Exists only when there are both where fields and update fields; after Close it holds the
        ''' whole script.
        ''' </summary>
        Private UpdateBuilder As DbQueryBuilderTableBase
        ''' <summary>
        ''' Always created by Initialize, with group size 1000 and identity insert as worked out
        ''' there.
        ''' </summary>
        Private InsertBuilder As DbQueryBuilderTableBase

        Property GetQuerySupported As Boolean = True Implements IDbQueryBuilderTable.GetQuerySupported

#End Region

#Region "Construction"

        Public Sub New(server As DbServer, queryObject As String, tableFields As IEnumerable(Of IDbQueryBuilderField), fieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object), insertIdentity As Boolean, culture As System.Globalization.CultureInfo)
            If (tableFields Is Nothing) Then Throw New ArgumentNullException(NameOf(tableFields))
            If (fieldColumns Is Nothing) Then Throw New ArgumentNullException(NameOf(fieldColumns))

            Dim schema As String = Nothing
            Dim objectName As String = Nothing
            ' Splits the object name into schema and name before the shared initialization.
            SqlHelper.NameParser.ParseQueryObject(queryObject, schema, objectName)
            Me.Initialize(server, schema, objectName, tableFields, fieldColumns, values, insertIdentity, culture)
        End Sub

        Public Sub New(server As DbServer, objectSchema As String, objectName As String, tableFields As IEnumerable(Of IDbQueryBuilderField), fieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object), insertIdentity As Boolean, culture As System.Globalization.CultureInfo)
            If (tableFields Is Nothing) Then Throw New ArgumentNullException(NameOf(tableFields))
            If (fieldColumns Is Nothing) Then Throw New ArgumentNullException(NameOf(fieldColumns))

            Me.Initialize(server, objectSchema, objectName, tableFields, fieldColumns, values, insertIdentity, culture)
        End Sub

        Private Sub Initialize(server As DbServer, objectSchema As String, objectName As String, tableFields As IEnumerable(Of IDbQueryBuilderField), fieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object), insertIdentity As Boolean, culture As System.Globalization.CultureInfo)
            ' Initializing date values
            If (Not values Is Nothing) Then
                ' When either date key is missing, it is added to the caller's dictionary, and
                ' both keys share one timestamp. Values the caller already supplied are kept.
                Dim now As Date = Date.Now
                If Not values.ContainsKey("mergedate") Then values("mergedate") = now
                If Not values.ContainsKey("merge_date") Then values("merge_date") = now
            End If

            Me.Server = server
            Me.QueryObject = server.GetCanonicObject(objectSchema, objectName)
            Me.Culture = culture
            DbQueryBuilderRowTable.InitializeFields(server, tableFields, fieldColumns, Nothing, values, insertIdentity, Me.Fields)

            Dim hasInsertIdentity As Boolean = False
            ' Identity insert is switched on only when the first identity field found is also an
            ' insert field.
            If insertIdentity Then
                For Each fld As DbQueryBuilderField In Me.Fields
                    If (fld.IsIdentity) Then
                        hasInsertIdentity = fld.IsInsertField
                        Exit For
                    End If
                Next
            End If

            ' Stays Nothing until a where field is seen, and False is sticky. A where field that
            ' is also a skip field, or a primary key not marked as where, sets it to False, and no
            ' later field sets it back. Example: A is a where field and B is a primary key that is
            ' not a where field. A gives True, then B gives False, so rows become plain inserts.
            Dim hasWhereField As Boolean? = Nothing
            Dim hasUpdateField As Boolean = False
            For Each fld As DbQueryBuilderField In Me.Fields
                If (fld.IsWhereField) Then
                    If (hasWhereField Is Nothing) Then hasWhereField = True
                    If (fld.IsSkipField) Then hasWhereField = False
                ElseIf (fld.IsPrimaryKey) Then
                    hasWhereField = False
                End If
                If (fld.IsUpdateField) Then hasUpdateField = True
            Next
            ' No where field at all also means plain insert.
            If (hasWhereField Is Nothing) Then hasWhereField = False

            ' Default where
            If Not hasWhereField Then
                ' This runs after the flags are settled, so the plain-insert decision stands.
                For Each fld As DbQueryBuilderField In Me.Fields
                    If fld.IsInsertField Then fld.IsWhereField = True
                Next
            End If

            ' Initialization of inner structures
            Me.InsertBuilder = New DbQueryBuilderTableBase(server, Me.QueryObject, 1000, culture) With {.HasInsertIdentity = hasInsertIdentity}
            ' The update half is only written when rows can be matched and there is something to
            ' set.
            If (hasWhereField AndAlso hasUpdateField) Then
                Me.UpdateBuilder = New DbQueryBuilderTableBase(server, Me.QueryObject, 1000, culture)
                ' The insert text is later appended into the update builder's script, which
                ' already starts with the preamble, so the preamble is dropped here to avoid
                ' writing it twice.
                Me.InsertBuilder.QueryPreamble = Nothing
            End If

            If Not hasWhereField Then
                ' Pure insert
                Me.InsertCommandFormat = DbServer.FormatBatchCommand(server.InsertRowFormat)
                Me.PureInsert = True
            Else
                ' hasWhereField.Value is always True on this branch. If there are where fields but
                ' no update field, there is no update builder, and GetQueries drops any update
                ' command built here.
                DbQueryBuilderRowTable.GenerateSqlMergeTemplates(server, Me.QueryObject, Me.Fields, hasWhereField.Value, Me.InsertCommandFormat, Me.UpdateCommandFormat)
            End If

            ' Deletes match on the where fields. Where fields of a merge are its whole key, which
            ' finds one row, so TOP(1) is dropped; the default where (every inserted column) keeps it.
            Me.DeleteCommandFormat = DbServer.FormatBatchCommand(server.DeleteRowFormat)
            If Not Me.PureInsert Then Me.DeleteCommandFormat = Me.DeleteCommandFormat.Replace(" TOP(1)", "")
        End Sub

#End Region

#Region "Output"

        ''' <summary>
        ''' Close adds the insert count into the update builder, so after Close the insert builder
        ''' is left out to avoid counting it twice. Example: with 3 commands in the update builder
        ''' and 5 in the insert builder, the result is 5 + 3 = 8 before Close and 0 + 8 after.
        ''' </summary>
        Public Property TotalCount As Integer Implements IDbQueryBuilderTable.TotalCount
            Get
                Return If(Me.Closed AndAlso Not Me.UpdateBuilder Is Nothing, 0, If(Me.InsertBuilder?.TotalCount, 0)) + If(Me.UpdateBuilder?.TotalCount, 0)
            End Get
            Set
                ' The count is derived from the builders and cannot be set.
                Throw New NotSupportedException()
            End Set
        End Property

        Public ReadOnly Property Length As Long Implements IDbQueryBuilderTable.Length
            Get
                Return If(Me.InsertBuilder?.Length, 0L) + If(Me.UpdateBuilder?.Length, 0L)
            End Get
        End Property

        Public Property FileName As String Implements IDbQueryBuilderTable.FileName
            Get
                ' Reads prefer the update builder, which holds the final script after Close.
                If (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.FileName
                ElseIf (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.FileName
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                ' With an update builder, the insert builder never shares its file: it keeps its
                ' own name or gets a new temporary file, because Close copies the insert file into
                ' the update file. Nothing clears the name on both builders.
                If (Not Me.UpdateBuilder Is Nothing) Then
                    Me.UpdateBuilder.FileName = value
                    If (Not Me.InsertBuilder Is Nothing) Then
                        Me.InsertBuilder.FileName = If(value Is Nothing, Nothing, If(Me.InsertBuilder.FileName, System.IO.Path.GetTempFileName))
                    End If
                ElseIf (Not Me.InsertBuilder Is Nothing) Then
                    Me.InsertBuilder.FileName = value
                End If
            End Set
        End Property

        Public Property Encoding As Encoding Implements IDbQueryBuilderTable.Encoding
            Get
                If (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.Encoding
                ElseIf (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.Encoding
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Encoding)
                If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.Encoding = value
                If (Not Me.InsertBuilder Is Nothing) Then
                    ' When there is an update builder and UTF-8 (code page 65001) is set, the
                    ' insert builder gets UTF-8 without a byte order mark. Its bytes can then be
                    ' copied onto the end of the update file without leaving a mark in the middle.
                    If (Not Me.UpdateBuilder Is Nothing AndAlso Not value Is Nothing AndAlso value.CodePage = 65001) Then
                        Me.InsertBuilder.Encoding = New Text.UTF8Encoding(False)
                    Else
                        Me.InsertBuilder.Encoding = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' InverseArray, GroupSize, MaxMemoryLines and BuildCommands are all written to both
        ''' builders and read from the insert builder first.
        ''' </summary>
        Public Property InverseArray As Boolean Implements IDbQueryBuilderTable.InverseArray
            Get
                If (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.InverseArray
                ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.InverseArray
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If (Not Me.InsertBuilder Is Nothing) Then Me.InsertBuilder.InverseArray = value
                If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.InverseArray = value
            End Set
        End Property

        Public Property GroupSize As Integer Implements IDbQueryBuilderTable.GroupSize
            Get
                If (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.GroupSize
                ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.GroupSize
                Else
                    ' Nothing here converts to 0.
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If (Not Me.InsertBuilder Is Nothing) Then Me.InsertBuilder.GroupSize = value
                If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.GroupSize = value
            End Set
        End Property

        Public Property MaxMemoryLines As Integer Implements IDbQueryBuilderTable.MaxMemoryLines
            Get
                If (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.MaxMemoryLines
                ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.MaxMemoryLines
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If (Not Me.InsertBuilder Is Nothing) Then Me.InsertBuilder.MaxMemoryLines = value
                If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.MaxMemoryLines = value
            End Set
        End Property

        Public Sub Close() Implements IDbQueryBuilderTable.Close
            If (Me.Closed) Then Return
            Me.Closed = True

            ' The identity-off statement is written first, so the total directive comes after it
            ' in the insert script.
            Me.InsertBuilder.CloseIdentityInsert()

            If (Not String.IsNullOrEmpty(Me.Server.PrintTotalFormat)) Then
                ' Every "total" in the server's format becomes {1}, which is filled with "merge",
                ' while {0} takes the insert count. Example: a format of PRINT '{0} total rows'
                ' gives PRINT '42 merge rows' for 42 inserts. As a directive it is not counted.
                Me.InsertBuilder.AppendDirective(String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.Server.PrintTotalFormat.Replace("total", "{1}"), Me.InsertBuilder.TotalCount, "merge"))
            End If
            Me.InsertBuilder.Close()


            ' Without an update builder, the insert builder alone holds the script.
            If (Me.UpdateBuilder Is Nothing) Then
                Return
            ElseIf (String.IsNullOrEmpty(Me.InsertBuilder.FileName)) Then
                ' The insert script is in memory here. Its text is appended to the update script
                ' as an uncounted directive, and the count is added afterwards. The update builder
                ' closes last, so its terminator follows the inserts. InsertBuilder.Query returns
                ' an empty string when no insert was counted, so the total directive is dropped in
                ' that case.
                Me.UpdateBuilder.AppendDirective(Me.InsertBuilder.Query)
                Me.UpdateBuilder.TotalCount += Me.InsertBuilder.TotalCount
                Me.UpdateBuilder.Close()
            ElseIf (String.IsNullOrEmpty(Me.UpdateBuilder.FileName)) Then
                Me.UpdateBuilder.Close()
                Me.UpdateBuilder.TotalCount += Me.InsertBuilder.TotalCount
                ' The insert script is in a file and the updates are in memory. The update builder
                ' takes over the insert file, and the insert builder forgets the name so its
                ' Dispose does not delete that file.
                Me.UpdateBuilder.FileName = Me.InsertBuilder.FileName
                Me.UpdateBuilder.Encoding = Me.InsertBuilder.Encoding
                Me.InsertBuilder.FileName = Nothing
            Else
                ' Both scripts are in files. The insert file's bytes are appended unchanged to the
                ' update file, which is why the Encoding setter gives the insert builder no byte
                ' order mark.
                Me.UpdateBuilder.Close()
                Me.UpdateBuilder.TotalCount += Me.InsertBuilder.TotalCount
                Using fs = New IO.FileStream(Me.UpdateBuilder.FileName, IO.FileMode.Append)
                    Using fs_read = New IO.FileStream(Me.InsertBuilder.FileName, IO.FileMode.Open)
                        fs_read.CopyTo(fs)
                    End Using
                End Using
            End If
        End Sub

        Public Function Query() As String Implements IDbQueryBuilderTable.Query
            Me.Close()
            ' This text is returned whenever no insert template exists, without reading either
            ' builder.
            If (String.IsNullOrEmpty(Me.InsertCommandFormat)) Then
                Return "-- There are no common columns in source and database tables"
            End If

            ' After Close, the update builder, when present, holds the combined script.
            Return If(Me.UpdateBuilder?.Query, Me.InsertBuilder.Query)
        End Function

        ''' <summary>
        ''' Answers from the insert builder whenever it exists.
        ''' </summary>
        Public Function HasData() As Boolean Implements IDbQueryBuilderTable.HasData
            If (Not Me.InsertBuilder Is Nothing) Then
                Return Me.InsertBuilder.HasData
            ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                Return Me.UpdateBuilder.HasData
            Else
                Return False
            End If
        End Function

        Friend Sub AppendDirective(value As String) Implements IDbQueryBuilderTable.AppendDirective
            If String.IsNullOrEmpty(value) Then Return

            ' Directives are written into the insert part of the script.
            If (Not Me.InsertBuilder Is Nothing) Then
                Me.InsertBuilder.AppendDirective(value)
            ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                Me.UpdateBuilder.AppendDirective(value)
            End If
        End Sub

        Public Property BuildCommands As Boolean Implements IDbQueryBuilderTable.BuildCommands
            Get
                If (Not Me.InsertBuilder Is Nothing) Then
                    Return Me.InsertBuilder.BuildCommands
                ElseIf (Not Me.UpdateBuilder Is Nothing) Then
                    Return Me.UpdateBuilder.BuildCommands
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If (Not Me.InsertBuilder Is Nothing) Then Me.InsertBuilder.BuildCommands = value
                If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.BuildCommands = value
            End Set
        End Property

        Public ReadOnly Property Commands As IList(Of IList(Of String)) Implements IDbQueryBuilderTable.Commands
            Get
                If (Me.UpdateBuilder Is Nothing) Then
                    Return Me.InsertBuilder.Commands
                Else
                    ' A new two-element list is built on each read: update commands first, then
                    ' insert commands. The inner lists are the builders' own lists.
                    Return New IList(Of String)() {Me.UpdateBuilder.Commands(0), Me.InsertBuilder.Commands(0)}
                End If
            End Get
        End Property


#End Region

#Region "Queries"

        Private Sub GetQueries(tableData(,) As Object, tableRow As Integer, ByRef insertCommand As String, ByRef updateCommand As String)
            If (tableData Is Nothing) Then Throw New ArgumentNullException(NameOf(tableData))
            ' With no insert template, both outputs are left as the caller passed them.
            If (String.IsNullOrEmpty(Me.InsertCommandFormat)) Then
                Return
            End If

            If (Me.PureInsert) Then
                ' Plain-insert tables fill only insertCommand. Otherwise one call builds both
                ' halves from the same row.
                insertCommand = DbQueryBuilderRowTable.BuildInsertQuery(tableData, tableRow, Me.InverseArray, Me.Culture, Me.QueryObject, Me.Fields, Me.InsertCommandFormat, False)
            Else
                DbQueryBuilderRowTable.BuildMergeQueries(tableData, tableRow, Me.InverseArray, Me.Culture, Me.Fields, Me.InsertCommandFormat, Me.UpdateCommandFormat, insertCommand, updateCommand)
            End If
            ' No update builder means no update field, so the update would have an empty SET list.
            If (Me.UpdateBuilder Is Nothing) Then updateCommand = Nothing
        End Sub

        Overridable Function GetInsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetInsertQuery
            Dim insertCommand As String = Nothing
            Dim updateCommand As String = Nothing

            Me.GetQueries(tableData, tableRow, insertCommand, updateCommand)
            ' Example: when both halves exist, the result is the update text, a line break and
            ' then the insert text; otherwise it is whichever half is non-empty.
            If (String.IsNullOrEmpty(insertCommand)) Then
                Return updateCommand
            ElseIf (String.IsNullOrEmpty(updateCommand)) Then
                Return insertCommand
            Else
                Return updateCommand & Environment.NewLine & insertCommand
            End If
        End Function

        Public Sub InsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.InsertQuery
            Dim insertCommand As String = Nothing
            Dim updateCommand As String = Nothing

            ' Each half is counted in its own builder, so one merged row adds to both counts.
            Me.GetQueries(tableData, tableRow, insertCommand, updateCommand)
            ' Without an update builder the update half is already Nothing, so only the insert is
            ' written.
            Me.UpdateBuilder?.AppendCommand(updateCommand)
            Me.InsertBuilder.AppendCommand(insertCommand)
        End Sub

        Public Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            Me.UpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Sub

        Public Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Return Me.GetUpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Function

        ''' <summary>
        ''' Returns only the UPDATE half of the row's merge, or Nothing when there is none. A merge
        ''' matches on the row's own where values, so the loaded data is not used.
        ''' </summary>
        Public Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Dim insertCommand As String = Nothing
            Dim updateCommand As String = Nothing

            Me.GetQueries(tableData, tableRow, insertCommand, updateCommand)
            Return updateCommand
        End Function

        Public Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            ' Without an update builder no update is written.
            Me.UpdateBuilder?.AppendCommand(Me.GetUpdateQuery(tableData, tableRow, loadedData, loadedRow, row))
        End Sub

        ''' <summary>
        ''' The row to delete is read at the source columns of the where fields, like a row to
        ''' merge.
        ''' </summary>
        Public Function GetDeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetDeleteQuery
            Return DbQueryBuilderRowTable.BuildDeleteQuery(loadedData, loadedRow, True, Me.InverseArray, Me.Culture, Me.QueryObject, Me.Fields, Me.DeleteCommandFormat)
        End Function

        ''' <summary>
        ''' Deletes go with the updates, which come before the inserts in the script.
        ''' </summary>
        Public Sub DeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.DeleteQuery
            ' Without an update builder, deletes go into the insert script in call order.
            Dim builder As DbQueryBuilderTableBase = If(Me.UpdateBuilder, Me.InsertBuilder)
            builder.AppendCommand(Me.GetDeleteQuery(loadedData, loadedRow, row))
        End Sub

#End Region

#Region "Dispose"

        Sub Dispose() Implements IDisposable.Dispose
            ' Each builder deletes the file it names. After Close hands the insert file to the
            ' update builder, only the update builder still names it.
            If (Not Me.UpdateBuilder Is Nothing) Then Me.UpdateBuilder.Dispose()
            If (Not Me.InsertBuilder Is Nothing) Then Me.InsertBuilder.Dispose()
        End Sub

#End Region

    End Class
End Namespace
