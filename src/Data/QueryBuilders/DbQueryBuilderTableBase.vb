' Collects the SQL script for one table, command by command, either in a StringBuilder or in a
' file written through a StreamWriter, and picks between the two on the first write. Every command
' passes through AppendCommand. It calls CheckOutput to open the output and write the preamble and
' identity-insert-on text, then IncrementCommandCount to count the command and place group
' terminators, then Append to write it. Close writes the closing text or, with BuildCommands,
' moves the last buffered text into Commands. Query calls Close itself, and Dispose deletes the
' file named by FileName.
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders
    Partial Class DbQueryBuilderTableBase
        Implements IDbQueryBuilderTable

#Region "Data elements"
        Private Protected Property Server As DbServer
        Private Protected Property QueryObject As String
        ''' <summary>
        ''' When True and the server has the formats, CheckOutput writes the identity-insert-on
        ''' statement for QueryObject before the first command, and CloseIdentityInsert writes the
        ''' off statement once at the end.
        ''' </summary>
        Property HasInsertIdentity As Boolean
        ''' <summary>
        ''' CheckOutput splits this on CR and LF, drops blank lines and writes each line with
        ''' Environment.NewLine.
        ''' </summary>
        Property QueryPreamble As String
        ''' <summary>
        ''' Written between command groups and at Close, except while BuildCommands is set.
        ''' </summary>
        Property ScriptGroupTerminator As String

        ReadOnly Property Culture As System.Globalization.CultureInfo

        Private TotalQuery As StringBuilder
        Private OutputStream As IO.StreamWriter

        Private _Closed As Boolean
        Friend Property Closed As Boolean
            Get
                Return Me._Closed
            End Get
            Private Set(value As Boolean)
                Me._Closed = value
            End Set
        End Property

        Property TotalCount As Integer Implements IDbQueryBuilderTable.TotalCount
        ''' <summary>
        ''' In memory mode this counts characters of the buffer; in file mode it counts bytes of the
        ''' file.
        ''' </summary>
        Public ReadOnly Property Length As Long Implements IDbQueryBuilderTable.Length
            Get
                If (Me.TotalQuery IsNot Nothing) Then
                    Return TotalQuery.Length
                ElseIf (Me.OutputStream IsNot Nothing) Then
                    Return CType(Me.OutputStream.BaseStream, IO.FileStream).Length
                Else
                    Return 0
                End If
            End Get
        End Property
        Property FileName As String Implements IDbQueryBuilderTable.FileName
        Property Encoding As Text.Encoding Implements IDbQueryBuilderTable.Encoding
        Overridable Property InverseArray As Boolean Implements IDbQueryBuilderTable.InverseArray
        ''' <summary>
        ''' A value of 0 or below writes no terminators, and 1 puts one before each command after
        ''' the first. A value n above 1 starts a new group at commands n+1, 2n+1 and so on.
        ''' </summary>
        Property GroupSize As Integer Implements IDbQueryBuilderTable.GroupSize
        ''' <summary>
        ''' 0 writes to a file from the first command. A positive n keeps the script in memory until
        ''' the call that appends command n+1. The constructors' -1 never converts, because
        ''' TotalCount starts at 0 and only grows.
        ''' </summary>
        Property MaxMemoryLines As Integer Implements IDbQueryBuilderTable.MaxMemoryLines
        Property GetQuerySupported As Boolean Implements IDbQueryBuilderTable.GetQuerySupported

#End Region

#Region "Construction"

        ''' <summary>
        ''' With MaxMemoryLines at -1, output stays in memory unless FileName is set before the
        ''' first command.
        ''' </summary>
        Public Sub New(server As DbServer, queryObject As String, culture As System.Globalization.CultureInfo)
            If server Is Nothing Then
                Throw New ArgumentNullException(NameOf(server))
            End If
            Me.Server = server
            Me.QueryObject = queryObject
            Me.QueryPreamble = DbServer.FormatBatchCommand(server.GetSessionPreamble())
            Me.ScriptGroupTerminator = server.ScriptGroupTerminator
            Me._Culture = culture
            Me.MaxMemoryLines = -1
        End Sub

        Public Sub New(server As DbServer, queryObject As String, queryPreamble As String, scriptGroupTerminator As String, culture As System.Globalization.CultureInfo)
            If server Is Nothing Then
                Throw New ArgumentNullException(NameOf(server))
            End If
            Me.Server = server
            Me.QueryObject = queryObject
            Me.QueryPreamble = DbServer.FormatBatchCommand(queryPreamble)
            Me.ScriptGroupTerminator = scriptGroupTerminator
            Me._Culture = culture
            Me.MaxMemoryLines = -1
        End Sub

        ''' <summary>
        ''' With groupSize 1000, a terminator is written before commands 1001, 2001 and so on.
        ''' </summary>
        Public Sub New(server As DbServer, queryObject As String, groupSize As Integer, culture As System.Globalization.CultureInfo)
            If server Is Nothing Then
                Throw New ArgumentNullException(NameOf(server))
            End If
            Me.Server = server
            Me.QueryObject = queryObject
            Me.QueryPreamble = DbServer.FormatBatchCommand(server.GetSessionPreamble())
            Me.ScriptGroupTerminator = server.ScriptGroupTerminator
            Me.GroupSize = groupSize
            Me._Culture = culture
            Me.MaxMemoryLines = -1
        End Sub

#End Region

#Region "Output"

        ''' <summary>
        ''' Opens FileName for appending. When no name is set it creates a temporary file, and when
        ''' no encoding is set it uses UTF-8 without a byte order mark. A file named by the caller
        ''' keeps its content, and the script follows it.
        ''' </summary>
        Private Sub CreateOutputStream()
            If String.IsNullOrEmpty(Me.FileName) Then
                Me.FileName = System.IO.Path.GetTempFileName
            End If
            If (Me.Encoding Is Nothing) Then
                Me.Encoding = New System.Text.UTF8Encoding(False)
            End If

            Dim fs As IO.FileStream = Nothing

            Try
                fs = New IO.FileStream(Me.FileName, IO.FileMode.Append)
                Me.OutputStream = New IO.StreamWriter(fs, Me.Encoding)
                ' Once the writer owns the FileStream the local is cleared, so Finally disposes
                ' the stream only when the StreamWriter constructor threw.
                fs = Nothing
            Finally
                fs?.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Moves memory output to a file. After Close it writes the finished text over the file in
        ''' one call. Before Close it opens the append stream and writes the buffer, so later
        ''' commands follow it. In both cases TotalQuery is dropped.
        ''' </summary>
        Friend Sub ConvertToStream()
            If Me.Closed Then
                If (Me.TotalQuery Is Nothing) Then
                    Return
                End If
                If String.IsNullOrEmpty(Me.FileName) Then
                    Me.FileName = System.IO.Path.GetTempFileName
                End If
                If (Me.Encoding Is Nothing) Then
                    Me.Encoding = New System.Text.UTF8Encoding(False)
                End If
                IO.File.WriteAllText(Me.FileName, Me.TotalQuery.ToString, Me.Encoding)
                Me.TotalQuery = Nothing
            Else
                If (Me.OutputStream IsNot Nothing) Then
                    Return
                End If
                Me.CreateOutputStream()
                Me.OutputStream.Write(Me.TotalQuery.ToString)
                Me.TotalQuery = Nothing
            End If
        End Sub

        Overridable Function HasData() As Boolean Implements IDbQueryBuilderTable.HasData
            Return (Me.TotalCount > 0)
        End Function

        ''' <summary>
        ''' Returns an empty string when no command was counted, even if a preamble or directive was
        ''' written. The file is read in preference to the buffer whenever FileName and Encoding are
        ''' both set.
        ''' </summary>
        Overridable Function Query() As String Implements IDbQueryBuilderTable.Query
            Me.Close()
            If (Me.TotalCount = 0) Then
                Return String.Empty
            ElseIf (Not String.IsNullOrEmpty(Me.FileName) AndAlso Not Me.Encoding Is Nothing) Then
                Return IO.File.ReadAllText(Me.FileName, Me.Encoding)
            ElseIf (Not Me.TotalQuery Is Nothing) Then
                Return Me.TotalQuery.ToString
            Else
                Return String.Empty
            End If
        End Function

        Private IdentityInsertClosed As Boolean
        ''' <summary>
        ''' Runs once per builder, and only when some output was opened, so a builder that was never
        ''' written to stays empty.
        ''' </summary>
        Public Sub CloseIdentityInsert()
            If Me.IdentityInsertClosed Then Return
            Me.IdentityInsertClosed = True

            If (Me.HasInsertIdentity AndAlso Not String.IsNullOrEmpty(Me.QueryObject) AndAlso Not String.IsNullOrEmpty(Me.Server.InsertIdentityOffFormat) AndAlso (Not Me.OutputStream Is Nothing OrElse Not Me.TotalQuery Is Nothing)) Then
                Me.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.Server.InsertIdentityOffFormat, Me.QueryObject))
            End If
        End Sub

        Overridable Sub Close() Implements IDbQueryBuilderTable.Close
            If Me.Closed Then Return
            Me.Closed = True

            If Me.TotalQuery Is Nothing AndAlso Me.OutputStream Is Nothing Then Return

            Me.CloseIdentityInsert()

            ' With BuildCommands no terminator is written; the leftover buffer becomes the last
            ' entry of Commands(0) instead.
            If Not Me.BuildCommands Then
                Me.Append(Me.ScriptGroupTerminator)
            End If

            If BuildCommands AndAlso Me.TotalQuery IsNot Nothing AndAlso TotalQuery.Length > 0 Then
                Me.Commands(0).Add(Me.TotalQuery.ToString())
                Me.TotalQuery.Clear()
            End If

            If (Me.OutputStream Is Nothing) Then Return

            ' The file stays under FileName for Query and is removed only by Dispose.
            Me.OutputStream.Close()
            Me.OutputStream = Nothing
        End Sub

        Property BuildCommands As Boolean Implements IDbQueryBuilderTable.BuildCommands

        ''' <summary>
        ''' Holds one inner list, and every built command goes into Commands(0).
        ''' </summary>
        ReadOnly Property Commands As IList(Of IList(Of String)) = New List(Of IList(Of String))(New IList(Of String)() {New List(Of String)}) Implements IDbQueryBuilderTable.Commands

        ''' <summary>
        ''' Flushes the writer first so the raw bytes land after the text already written. The bytes
        ''' are copied without re-encoding, so they must already be in the builder's Encoding.
        ''' </summary>
        Friend Sub Append(fs As IO.Stream)
            If (Me.TotalQuery Is Nothing) Then
                Me.OutputStream.Flush()
                fs.CopyTo(Me.OutputStream.BaseStream)
                Me.OutputStream.Flush()
            Else
                ' In memory mode the stream is decoded with Encoding, UTF-8 while none is set, and
                ' is closed by the reader's Using. In file mode it is left open.
                Using sr As New IO.StreamReader(fs, If(Me.Encoding, New System.Text.UTF8Encoding(False)))
                    Me.TotalQuery.Append(sr.ReadToEnd)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Empty values are neither written nor counted. CheckOutput runs while TotalCount still
        ''' counts only earlier commands, and the terminator added by IncrementCommandCount lands
        ''' before the new command.
        ''' </summary>
        Protected Friend Sub AppendCommand(value As String)
            If String.IsNullOrEmpty(value) Then Return

            Me.CheckOutput()
            Me.IncrementCommandCount()
            Me.Append(value)
        End Sub

        ''' <summary>
        ''' Writes text without counting it, so it changes neither TotalCount, the grouping nor
        ''' HasData.
        ''' </summary>
        Friend Sub AppendDirective(value As String) Implements IDbQueryBuilderTable.AppendDirective
            If String.IsNullOrEmpty(value) Then Return

            Me.CheckOutput()
            Me.Append(value)
        End Sub

        ''' <summary>
        ''' On the first write this picks memory when MaxMemoryLines is not 0 and no FileName is
        ''' set, and a file otherwise. Example: with MaxMemoryLines 500, the call for command 501
        ''' finds TotalCount 500 and converts to a file. A later directive seen at the same count
        ''' returns early in ConvertToStream because the stream already exists.
        ''' </summary>
        Private Sub CheckOutput()
            If (Me.TotalQuery Is Nothing AndAlso Me.OutputStream Is Nothing) Then

                If (Me.MaxMemoryLines <> 0 AndAlso String.IsNullOrEmpty(Me.FileName)) Then
                    Me.TotalQuery = New Text.StringBuilder
                Else
                    Me.CreateOutputStream()
                End If

                If Not String.IsNullOrEmpty(Me.QueryPreamble) Then
                    Dim preamble() As String = Me.QueryPreamble.Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
                    For Each cmd As String In preamble
                        Me.Append(cmd & Environment.NewLine)
                    Next
                End If

                If Me.HasInsertIdentity AndAlso Not String.IsNullOrEmpty(Me.QueryObject) AndAlso Not String.IsNullOrEmpty(Me.Server.InsertIdentityOnFormat) Then
                    Me.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture, Me.Server.InsertIdentityOnFormat, Me.QueryObject))
                End If
            ElseIf (Me.TotalCount = Me.MaxMemoryLines) Then
                Me.ConvertToStream()
            End If
        End Sub

        Private Sub IncrementCommandCount()
            Me.TotalCount += 1
            If Me.GroupSize = 0 Then Return

            ' If the script groups are flat (one command per group) useful for debugging
            If Me.GroupSize = 1 Then
                If Me.TotalCount > 1 AndAlso Not Me.BuildCommands Then
                    Me.Append(Me.ScriptGroupTerminator)
                End If
            Else
                ' Example with GroupSize 1000: at TotalCount 1001, 1001 Mod 1000 = 1, so the first
                ' 1000 commands are closed off before command 1001. This is done by a terminator,
                ' or by pushing the buffer as one command when building commands on a
                ' multi-command server.
                If Me.GroupSize > 0 AndAlso Me.TotalCount Mod Me.GroupSize = 1 AndAlso Me.TotalCount > 1 Then
                    If Me.BuildCommands AndAlso Me.Server.IsMultiCommandsSupported Then
                        Me.Commands(0).Add(Me.TotalQuery.ToString())
                        Me.TotalQuery.Clear()
                    Else
                        Me.Append(Me.ScriptGroupTerminator)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' In file mode the text is written as it is. When building commands for a server without
        ''' multi-command support, each appended piece becomes its own command, preamble lines and
        ''' terminators included. Otherwise text gathers in the buffer until a comment or GO value
        ''' splits it.
        ''' </summary>
        Private Sub Append(value As String)
            If String.IsNullOrEmpty(value) Then Return

            If (Me.TotalQuery Is Nothing) Then
                Me.OutputStream.Write(value)
            ElseIf Me.BuildCommands Then
                ' Adding commands to a list
                If Not Me.Server.IsMultiCommandsSupported Then
                    ' No splitting
                    Me.Commands(0).Add(value)
                ElseIf value.StartsWith("--", StringComparison.Ordinal) Then
                    ' Commenting out
                    Me.Commands(0).Add(Me.TotalQuery.ToString())
                    ' The buffer so far and the comment each become their own command.
                    Me.Commands(0).Add(value)
                    Me.TotalQuery.Clear()
                ElseIf value.StartsWith("GO", StringComparison.Ordinal) Then
                    If (Me.TotalQuery.Length > 0) Then Me.Commands(0).Add(Me.TotalQuery.ToString())
                    ' Example: for "GO" followed by a line break, Substring(2) leaves only the
                    ' line break, TrimStart empties it, and nothing extra is added.
                    value = value.Substring(2).TrimStart
                    If Not String.IsNullOrEmpty(value) Then Me.Commands(0).Add(value)
                    Me.TotalQuery.Clear()
                Else
                    Me.TotalQuery.Append(value)
                End If
            Else
                Me.TotalQuery.Append(value)
            End If
        End Sub

#End Region

#Region "Queries"

        Overridable Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String Implements IDbQueryBuilderTable.GetUpdateQuery
            Return Me.GetUpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Function

        ''' <summary>
        ''' Each of these subs builds its text with the matching Get function of this class and
        ''' passes it to AppendCommand, which skips an empty result.
        ''' </summary>
        Overridable Sub InsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.InsertQuery
            Me.AppendCommand(Me.GetInsertQuery(tableData, tableRow, row))
        End Sub

        Overridable Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            Me.UpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Sub

        Overridable Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
            Me.AppendCommand(Me.GetUpdateQuery(tableData, tableRow, loadedData, loadedRow, row))
        End Sub

        Overridable Sub DeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) Implements IDbQueryBuilderTable.DeleteQuery
            Me.AppendCommand(Me.GetDeleteQuery(loadedData, loadedRow, row))
        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Deletes whatever file FileName names, including one the caller chose, and ignores errors
        ''' from the delete.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If (Not Me.OutputStream Is Nothing) Then Me.OutputStream.Close()
            If (Not String.IsNullOrEmpty(Me.FileName) AndAlso IO.File.Exists(Me.FileName)) Then
                Try
                    IO.File.Delete(Me.FileName)
                Catch ex As Exception

                End Try
            End If
        End Sub

#End Region

    End Class
End Namespace
