Namespace Data.Converters.Output

    Partial Friend Class DataReaderConverterBase

        ''' <summary>
        ''' Infers the output kind of an array column from the types of its values, as the reader
        ''' path does from the field type. Integers and doubles together give Double, dates with and
        ''' without time give DateTime, and any other mix gives String. A column with no values
        ''' stays Unknown.
        ''' </summary>
        Private Shared Function GetArrayOutputFormat(data As IDataSource, dataIndex As Integer) As OutputFormatType
            Dim result As OutputFormatType = OutputFormatType.Unknown
            For row As Integer = If(data.HasHeaders, 1, 0) To data.RowCount - 1
                Dim value As Object = data.Value(row, dataIndex)
                If value Is Nothing OrElse TypeOf value Is DBNull Then Continue For

                Dim formatType As OutputFormatType
                Select Case value.GetType.Name
                    Case "String"
                        formatType = OutputFormatType.String
                    Case "Decimal", "Double", "Single"
                        formatType = OutputFormatType.Double
                    Case "Int32", "Int64", "Int16", "Byte", "SByte", "UInt16", "UInt32", "UInt64"
                        formatType = OutputFormatType.Integer
                    Case "DateTime"
                        ' Year 1 is what time-only values parse to; midnight marks a date only.
                        Dim dt As Date = CDate(value)
                        If dt.Year = 1 Then
                            formatType = OutputFormatType.Time
                        ElseIf dt.TimeOfDay = TimeSpan.Zero Then
                            formatType = OutputFormatType.Date
                        Else
                            formatType = OutputFormatType.DateTime
                        End If
                    Case "Boolean"
                        formatType = OutputFormatType.Boolean
                    Case "TimeSpan"
                        formatType = OutputFormatType.TimeSpan
                    Case "DateTimeOffset"
                        formatType = OutputFormatType.DateTimeOffset
                    Case "Byte[]"
                        formatType = OutputFormatType.Binary
                    Case "Guid"
                        formatType = OutputFormatType.Guid
                    Case Else
                        formatType = OutputFormatType.Object
                End Select

                If result = OutputFormatType.Unknown OrElse result = formatType Then
                    result = formatType
                ElseIf (result = OutputFormatType.Integer AndAlso formatType = OutputFormatType.Double) OrElse
                       (result = OutputFormatType.Double AndAlso formatType = OutputFormatType.Integer) Then
                    result = OutputFormatType.Double
                ElseIf (result = OutputFormatType.Date OrElse result = OutputFormatType.DateTime) AndAlso
                       (formatType = OutputFormatType.Date OrElse formatType = OutputFormatType.DateTime) Then
                    result = OutputFormatType.DateTime
                Else
                    Return OutputFormatType.String
                End If
            Next
            Return result
        End Function

    End Class

End Namespace
