' Chooses and constructs the query builder for a database object, based on whether the object is a
' table or view, a routine, or code. Tables and views get a merge or save builder over the
' canonical object name. Routines and code get a single row builder wrapped in a procedures
' builder. The group size is applied last, and the builder is handed back only after construction
' has fully succeeded.
Imports Galtario.Data.DbCore
Imports System.Globalization

Namespace Data.QueryBuilders
    Friend NotInheritable Class DbQueryBuilder

        ''' <summary>
        ''' The private constructor leaves the shared factory as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function GetQueryBuilder(provider As DbProvider,
                                               objectInfo As IDbObjectInfo,
                                               fields As IEnumerable(Of IDbQueryBuilderField),
                                               parameters As IEnumerable(Of IDbQueryBuilderField),
                                               commandValues As IDictionary(Of String, Object),
                                               fieldColumns As IDictionary(Of String, Integer),
                                               merge As Boolean,
                                               hasHeaders As Boolean,
                                               insertIdentity As Boolean,
                                               insertNulls As Boolean,
                                               groupSize As Integer,
                                               culture As CultureInfo) As IDbQueryBuilderTable

            ' builder receives the result only at the end; b holds it during construction, so the
            ' Finally block can dispose a half-built instance if a later step throws.
            Dim builder As IDbQueryBuilderTable = Nothing
            Dim b As IDbQueryBuilderTable = Nothing

            Dim server As DbServer = provider.Server
            Try
                Dim row As IDbQueryBuilderRow
                If objectInfo.ObjectType.IsTableOrView Then
                    Dim objectName As String = server.GetCanonicObject(objectInfo.ObjectSchema, objectInfo.ObjectName)
                    If merge Then
                        b = New DbQueryBuilderTableMerge(server, objectName, fields, fieldColumns, commandValues, insertIdentity, culture)
                    Else
                        b = New DbQueryBuilderTableSave(server, objectName, fields, fieldColumns, Nothing, commandValues, insertIdentity, culture)
                        ' InsertNulls exists only on the save builder, so it is set through a
                        ' cast; the merge path ignores insertNulls.
                        DirectCast(b, DbQueryBuilderTableSave).InsertNulls = insertNulls
                    End If

                ElseIf objectInfo.ObjectType.IsRoutine Then
                    Dim executeFormat As String = provider.ExecuteFormat(objectInfo.ObjectType.TypeName)
                    ' Routines are named with GetQueryObject, unlike the GetCanonicObject name
                    ' used for tables and views.
                    Dim objectName As String = server.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName)
                    row = New DbQueryBuilderRowProcedure(
                        server, executeFormat, objectName, parameters, fieldColumns,
                        Nothing, Nothing, Nothing, commandValues, Nothing, hasHeaders, culture)
                    b = New DbQueryBuilderTableProcedures(server, Nothing, row, Nothing, Nothing, culture)

                ElseIf objectInfo.ObjectType.IsCode Then
                    row = New DbQueryBuilderRowSqlCode(
                        server, objectInfo.ObjectCode, fieldColumns,
                        Nothing, Nothing, Nothing, commandValues, Nothing, hasHeaders, culture)
                    b = New DbQueryBuilderTableProcedures(server, Nothing, row, Nothing, Nothing, culture)
                Else
                    ' Any other object type yields Nothing; b is still Nothing here, so the
                    ' Finally block has nothing to dispose.
                    Return Nothing
                End If

                ' A zero or negative group size keeps the builder's own default.
                If groupSize > 0 Then b.GroupSize = groupSize
                builder = b       'Provides value to builder
                b = Nothing       'Avoid dispose as the value is assigned to builder
            Finally
                b?.Dispose()
            End Try

            Return builder
        End Function

    End Class

End Namespace
