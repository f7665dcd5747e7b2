' Generates a Knex seed script that deletes or truncates a table and inserts the rows of a
' two-dimensional array, in JavaScript for a ".js" file name and TypeScript otherwise.
' WriteKnexText picks the usable fields, writes the script header, and turns each record into an
' object literal through FormatKnexValue while collecting primary-key values. It then splices a
' delete statement built from those keys back into a saved position before the insert.
' FormatKnexValue converts each cell first to a SQL literal and then to JavaScript syntax, using
' BinToUuid1 and BinToUuid0 for binary MySQL uuid columns.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Galtario.Data.DbCore

Namespace Data.QueryBuilders

    ''' <summary>
    ''' Provides methods to create Knex seed files
    ''' </summary>
    Public Class dbKnex

        ''' <summary>
        ''' The truncate flag decides which reset step is live. When true, the truncate call is
        ''' active and the key-based delete and MySQL foreign-key switches are written behind "//";
        ''' when false, the truncate is commented and the delete is active. The first index of the
        ''' record dimension is skipped in both layouts, and the script goes to the console when
        ''' fileName is empty.
        ''' </summary>
        Friend Shared Sub WriteKnexText(server As DbServer,
                                        objectInfo As IDbObjectInfo,
                                        fields As IEnumerable(Of IDbFieldInfo),
                                        arr As Object(,),
                                        inverseArray As Boolean,
                                        culture As CultureInfo,
                                        hasHeaders As Boolean,
                                        fieldColumns As IDictionary(Of String, Integer),
                                        insertIdentity As Boolean,
                                        truncate As Boolean,
                                        fileName As String)
            Dim includedFields As New List(Of Tuple(Of String, Integer, IDbFieldInfo))
            Dim serverType As DbServerType = server.ServerType
            Dim hasUuid0 As Boolean = False
            Dim hasUuid1 As Boolean = False

            Dim iColumn As Integer, primaryKeyCount As Integer = 0
            Dim pkField As IDbFieldInfo = Nothing, identityField As IDbFieldInfo = Nothing
            Dim isJs As Boolean = String.Equals(Path.GetExtension(fileName), ".js", StringComparison.OrdinalIgnoreCase)
            Dim exportSeed As Boolean = isJs

            ' A field is kept only if fieldColumns maps it to an array index and it is not
            ' computed. Identity fields also need insertIdentity, and types marked NotSupported or
            ' read-only are dropped.
            For Each field As IDbFieldInfo In fields
                If Not fieldColumns.TryGetValue(field.Name, iColumn) Then
                    Continue For
                ElseIf field.IsComputed Then
                    Continue For
                ElseIf field.IsIdentity Then
                    If Not insertIdentity Then Continue For
                    identityField = field
                End If
                ' primaryKeyCount decides the delete shape: one key puts all values in a single
                ' whereIn list, while several keys give each record its own orWhere object.
                If field.IsPrimaryKey Then
                    primaryKeyCount += 1
                    pkField = field
                End If
                Dim properties As DbDataTypeProperties = field.DataTypeProperties
                If properties IsNot Nothing Then
                    If properties.ExcelType = DbExcelType.NotSupported Then Continue For
                    If properties.IsReadOnly Then Continue For
                    ' Only MySQL uuid types add imports: "uuid1" needs toBinaryUUID, while "uuid0"
                    ' and "uuid" need parse, matching the calls FormatKnexValue writes.
                    Select Case server.ServerType
                        Case DbServerType.MySQL
                            If properties.DataType = "uuid1" Then
                                hasUuid1 = True
                            ElseIf properties.DataType = "uuid0" OrElse
                                properties.DataType = "uuid" Then
                                hasUuid0 = True
                            End If
                    End Select
                End If
                ' Each tuple holds the ready property prefix, the array index of the field's
                ' column and the field itself.
                includedFields.Add(New Tuple(Of String, Integer, IDbFieldInfo)(" " & field.Name & ": ", iColumn, field))
            Next
            ' MySQL uses the bare object name; other servers use the name GetCanonicObject builds
            ' from schema and object name.
            Dim usedTableName As String = If(server.ServerType = DbServerType.MySQL, objectInfo.ObjectName, server.GetCanonicObject(objectInfo.ObjectSchema, objectInfo.ObjectName))

            Dim sb As New StringBuilder
            Dim sbPkWhere As New StringBuilder
            Dim orWhere As String
            Dim insertPosition As Integer
            Dim codeOffset As String = Nothing

            ' TypeScript output imports the Knex type; a .js name gets the promise-chain form
            ' below, and any other name gets the async/await form.
            If Not isJs Then
                sb.AppendLine("import { Knex } from 'knex';")
            End If
            If hasUuid0 Then sb.AppendLine("import { parse } from 'uuid';")
            If hasUuid1 Then sb.AppendLine("import { toBinaryUUID } from 'binary-uuid';")
            sb.AppendLine()
            If exportSeed Then
                sb.AppendLine($"exports.seed = function (knex{If(isJs, "", ": Knex")}) {{")

                ' On SQL Server an identity column needs IDENTITY_INSERT switched on, and on MySQL
                ' foreign-key checks are switched off. Both wrap the chain in an extra then, so
                ' codeOffset indents the inner lines two more spaces.
                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If identityField IsNot Nothing Then
                            sb.AppendLine($"return knex.schema.raw('SET IDENTITY_INSERT {usedTableName} ON;').then(function () {{")
                            codeOffset = "  "
                        End If
                    Case DbServerType.MySQL
                        sb.AppendLine($"{If(truncate, "  // ", "  ")}return knex.schema.raw('SET FOREIGN_KEY_CHECKS=0').then(function () {{")
                        codeOffset = "  "
                End Select
                sb.AppendLine($"{codeOffset}  return knex('{usedTableName}')")
                sb.AppendLine($"{codeOffset}{If(truncate, "    ", "    // ")}.truncate()")
                ' Save position to insert later .del() if needed
                insertPosition = sb.Length
                sb.AppendLine($"{codeOffset}    .then(function () {{")
                sb.AppendLine($"{codeOffset}      return knex('{usedTableName}').insert([")
                ' orWhere opens each composite-key condition and follows the truncate flag,
                ' commented out when truncating.
                orWhere = $"{codeOffset}{If(truncate, "    // ", "    ")}.orWhere({{"
            Else
                sb.AppendLine($"exports.seed = async function (knex{If(isJs, "", ": Knex")}) {{")

                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If identityField IsNot Nothing Then
                            sb.AppendLine($"  await knex.schema.raw('SET IDENTITY_INSERT {usedTableName} ON;');")
                        End If
                    Case DbServerType.MySQL
                        sb.AppendLine($"{If(truncate, "  // ", "  ")}await knex.schema.raw('SET FOREIGN_KEY_CHECKS=0');")
                End Select
                sb.AppendLine($"{If(truncate, "  ", "  // ")}await knex('{usedTableName}').truncate();")
                ' Save position to insert later .del() if needed
                insertPosition = sb.Length
                sb.AppendLine($"  await knex('{usedTableName}').insert([")
                orWhere = $"{If(truncate, "  //   ", "    ")}.orWhere({{"
            End If
            ' The promise form adds codeOffset so record objects sit inside any extra then.
            Dim startSentence As String = If(exportSeed, $"{codeOffset}        {{", "    {")

            ' With inverseArray, records run along the second dimension and fields along the
            ' first; otherwise records are rows.
            If inverseArray Then
                For j = arr.GetLowerBound(1) + 1 To arr.GetUpperBound(1)
                    Dim validElements As Integer = 0, skippedElements As Integer = 0
                    For Each itCell In includedFields
                        ' Empty cells and values FormatKnexValue drops, such as column defaults,
                        ' are left out; a record with nothing left writes no object.
                        Dim value As Object = arr(itCell.Item2, j)
                        If value Is Nothing Then Continue For
                        Dim newValue = FormatKnexValue(value, itCell.Item3, culture, serverType)
                        If newValue Is Nothing Then Continue For
                        If validElements = 0 Then
                            sb.Append(startSentence)
                        Else
                            sb.Append(",")
                        End If
                        validElements += 1
                        sb.Append(itCell.Item1)
                        sb.Append(newValue)
                        ' Key values count only when written. With one key, values 1 and 2 build
                        ' "1, 2" for whereIn; with two keys a record builds ".orWhere({ a: 1, b: 2
                        ' })".
                        If itCell.Item3.IsPrimaryKey Then
                            If primaryKeyCount = 1 Then
                                If sbPkWhere.Length > 0 Then sbPkWhere.Append(", ")
                                sbPkWhere.Append(newValue)
                            Else
                                sbPkWhere.Append(If(skippedElements = 0, orWhere, ","))
                                skippedElements += 1
                                sbPkWhere.Append(itCell.Item1)
                                sbPkWhere.Append(newValue)
                            End If
                        End If
                    Next
                    If validElements > 0 Then
                        sb.AppendLine(" },")
                    End If
                    ' The closing " })" is added whenever the record wrote at least one key
                    ' value.
                    If primaryKeyCount > 1 AndAlso skippedElements > 0 Then
                        sbPkWhere.AppendLine(" })")
                    End If
                Next
            Else
                ' Same steps as above, with records taken from the rows of arr.
                For i = arr.GetLowerBound(0) + 1 To arr.GetUpperBound(0)
                    Dim validElements As Integer = 0, skippedElements As Integer = 0
                    For Each itCell In includedFields
                        Dim value As Object = arr(i, itCell.Item2)
                        If value Is Nothing Then Continue For
                        Dim newValue = FormatKnexValue(value, itCell.Item3, culture, serverType)
                        If newValue Is Nothing Then Continue For
                        If validElements = 0 Then
                            sb.Append(startSentence)
                        Else
                            sb.Append(",")
                        End If
                        validElements += 1
                        sb.Append(itCell.Item1)
                        sb.Append(newValue)
                        If itCell.Item3.IsPrimaryKey Then
                            If primaryKeyCount = 1 Then
                                If sbPkWhere.Length > 0 Then sbPkWhere.Append(", ")
                                sbPkWhere.Append(newValue)
                            Else
                                sbPkWhere.Append(If(skippedElements = 0, orWhere, ","))
                                skippedElements += 1
                                sbPkWhere.Append(itCell.Item1)
                                sbPkWhere.Append(newValue)
                            End If
                        End If
                    Next
                    If validElements > 0 Then
                        sb.AppendLine(" },")
                    End If
                    If primaryKeyCount > 1 AndAlso skippedElements > 0 Then
                        sbPkWhere.AppendLine(" })")
                    End If
                Next
            End If
            ' The closing lines mirror the openings, closing the insert array and each wrapping
            ' then, and restore IDENTITY_INSERT or foreign-key checks where they were switched.
            If exportSeed Then
                sb.AppendLine($"{codeOffset}      ]);")
                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If identityField IsNot Nothing Then
                            sb.AppendLine("      })")
                            sb.AppendLine("      .then(function () {")
                            sb.AppendLine($"        return knex.schema.raw('SET IDENTITY_INSERT {usedTableName} OFF;');")
                            sb.AppendLine("      });")
                            sb.AppendLine("  });")
                        Else
                            sb.AppendLine("    });")
                        End If
                    Case DbServerType.MySQL
                        sb.AppendLine($"{If(truncate, "      // ", "      ")}}})")
                        sb.AppendLine($"{If(truncate, "      // ", "      ")}.then(function () {{")
                        sb.AppendLine($"{If(truncate, "        // ", "        ")}return knex.schema.raw('SET FOREIGN_KEY_CHECKS=1');")
                        sb.AppendLine($"      }});")
                        sb.AppendLine($"{If(truncate, "  // ", "  ")}}});")
                    Case Else
                        sb.AppendLine("    });")
                End Select
                sb.AppendLine($"}};")
            Else
                sb.AppendLine("  ]);")
                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If identityField IsNot Nothing Then
                            sb.AppendLine($"  await knex.schema.raw('SET IDENTITY_INSERT {usedTableName} OFF;');")
                        End If
                    Case DbServerType.MySQL
                        sb.AppendLine($"{If(truncate, "  // ", "  ")}await knex.schema.raw('SET FOREIGN_KEY_CHECKS=1');")
                End Select
                sb.AppendLine($"}};")
            End If
            ' The delete is built only when some record wrote a key value.
            If sbPkWhere.Length > 0 Then
                Dim sDel As String
                If exportSeed Then
                    If primaryKeyCount = 1 Then
                        ' In the promise form the delete is chained on the same query, so a single
                        ' key gives ".del().whereIn('id', [1, 2])".
                        sDel = $"{codeOffset}{If(truncate, "    // ", "    ")}.del().whereIn('{pkField.Name}', [{sbPkWhere.ToString()}]){Environment.NewLine}"
                    Else
                        sDel = $"{codeOffset}{If(truncate, "    // ", "    ")}.del(){Environment.NewLine}{sbPkWhere.ToString}"
                    End If
                Else
                    If primaryKeyCount = 1 Then
                        sDel = $"{If(truncate, "  // ", "  ")}await knex('{usedTableName}').del().whereIn('{pkField.Name}', [{sbPkWhere.ToString()}]);{Environment.NewLine}"
                    Else
                        ' The async form needs a semicolon after the last " })", so it goes just
                        ' before the final line break.
                        sbPkWhere.Insert(sbPkWhere.Length - Environment.NewLine.Length, ";")
                        sDel = $"{If(truncate, "  // ", "  ")}await knex('{usedTableName}'){Environment.NewLine}{If(truncate, "  //   ", "    ")}.del(){Environment.NewLine}{sbPkWhere.ToString()}"
                    End If
                End If
                sb.Insert(insertPosition, sDel)
            End If
            If String.IsNullOrEmpty(fileName) Then
                Console.Write(sb.ToString)
            Else
                ' UTF8Encoding(False) writes the file without a byte-order mark.
                File.WriteAllText(fileName, sb.ToString, New UTF8Encoding(False))
            End If
        End Sub

        ''' <summary>
        ''' Returns JavaScript text for one cell, or Nothing when the cell should be omitted from
        ''' the record.
        ''' </summary>
        Private Shared Function FormatKnexValue(value As Object, field As IDbFieldInfo, culture As CultureInfo, serverType As DbServerType) As String
            If value Is Nothing Then Return Nothing
            Dim sValue As String = value.ToString
            ' A value whose plain text equals the column default is omitted, leaving it to the
            ' database.
            If String.Equals(sValue, field.ColumnDefault, StringComparison.Ordinal) Then Return Nothing
            Dim properties As DbDataTypeProperties = field.DataTypeProperties
            Dim retvalue As String = Nothing

            Select Case serverType
                Case DbServerType.MySQL
                    ' A MySQL uuid column accepts a Guid, a parsable string or stored bytes;
                    ' strings that do not parse fall through to the general formatting below.
                    If properties?.DataType = "uuid1" OrElse properties?.DataType = "uuid0" OrElse properties?.DataType = "uuid" Then
                        Dim bHasUuid As Boolean = False
                        Dim uuid As Guid
                        If TypeOf value Is String Then
                            If Guid.TryParse(sValue, uuid) Then bHasUuid = True
                        ElseIf TypeOf value Is Guid Then
                            uuid = CType(value, Guid)
                            bHasUuid = True
                        ElseIf TypeOf value Is Byte() Then
                            uuid = If(properties.DataType = "uuid1", BinToUuid1(CType(value, Byte())), BinToUuid0(CType(value, Byte())))
                            bHasUuid = True
                        End If
                        If bHasUuid Then
                            If properties.DataType = "uuid1" Then
                                Return $"toBinaryUUID('{uuid.ToString}')"
                            Else
                                Return $"parse('{uuid.ToString}')"
                            End If
                        End If
                    End If
            End Select
            If retvalue Is Nothing Then
                ' The SQL literal is compared with the default again and then mapped to JavaScript
                ' by its shape.
                retvalue = DbSqlValueHelper.FormatSqlValue(value, properties, field.IsNullable, culture)
            End If
            ' Omit values that are already the default values
            If field.ColumnDefault IsNot Nothing Then
                If retvalue = field.ColumnDefault Then Return Nothing
            End If
            ' Quoted SQL strings become JSON values and NULL and booleans become JavaScript words.
            ' Hex 0x text becomes a string, while X'...' literals and function calls pass through
            ' knex.raw.
            If retvalue = "NULL" Then
                Return "null"
            ElseIf retvalue(0) = "'"c Then
                Return DbQueryBuilderJsonHelper.GetJsonValue(value, properties.ExcelType, culture)
            ElseIf retvalue.StartsWith("N'") Then
                Return DbQueryBuilderJsonHelper.GetJsonValue(value, properties.ExcelType, culture)
            ElseIf retvalue.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                Return "true"
            ElseIf retvalue.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                Return "false"
            ElseIf retvalue.StartsWith("0x", StringComparison.Ordinal) Then
                Return "'" & retvalue & "'"
            ElseIf retvalue.StartsWith("X'", StringComparison.Ordinal) Then
                Return "knex.raw(`" & retvalue & "`)"
            ElseIf retvalue.EndsWith(")", StringComparison.Ordinal) AndAlso retvalue.IndexOf("("c) > 0 Then
                ' For a function
                Return "knex.raw(`" & retvalue & "`)"
            ElseIf retvalue.Length > 16 OrElse retvalue.Length = 15 AndAlso retvalue.IndexOf("."c) < 0 Then
                ' Detected as a date
                Return """" & retvalue & """"
            End If
            ' Shorter values reach here unchanged: "1234567890.1234" has 15 characters and a dot
            ' and stays bare, while "123456789012345" was quoted above.
            Return retvalue
        End Function

        ''' <summary>
        ''' Reverses the first eight bytes and keeps the last eight. Because Guid stores its first
        ''' three groups little-endian, the text reads b4 to b7, then b2 b3, then b0 b1, then b8
        ''' onward.
        ''' </summary>
        Private Shared Function BinToUuid1(b As Byte()) As Guid

            If b.Length = 16 Then
                ' Convert byte order to System.Guid order
                Return New Guid(
                    {b(7), b(6), b(5), b(4), b(3), b(2), b(1), b(0), b(8), b(9), b(10), b(11), b(12), b(13), b(14), b(15)}
                )
            Else
                Return New Guid(b)
            End If
        End Function

        Private Shared Function BinToUuid0(b As Byte()) As Guid
            ' The Guid text reads the 16 bytes in their stored order.
            If b.Length = 16 Then
                ' Each of the first three groups is reversed to cancel Guid's little-endian
                ' storage of those groups.
                Return New Guid(
                    {b(3), b(2), b(1), b(0), b(5), b(4), b(7), b(6), b(8), b(9), b(10), b(11), b(12), b(13), b(14), b(15)}
                )
            Else
                Return New Guid(b)
            End If
        End Function
    End Class
End Namespace
