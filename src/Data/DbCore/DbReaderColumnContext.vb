' Collects flags, across the values read from one column, about its date-time or time-span data:
' whether values carry a date, a time or both, fractional seconds, sub-millisecond ticks, negative
' values or whole days. Each Check method runs once per value, only ever sets flags to True, and
' returns True once the column shows both its widest range and sub-millisecond precision.
Namespace Data.DbCore

    Friend Class DbReaderColumnContext
        Implements IDbReaderColumnContext

        Public Property GetValue As DbReaderValueFunction Implements IDbReaderColumnContext.GetValue

        Public Property DateTimeChecked As Boolean Implements IDbReaderColumnContext.DateTimeChecked

        Public Property TimeSpanChecked As Boolean Implements IDbReaderColumnContext.TimeSpanChecked

        Public Property HasMicroseconds As Boolean Implements IDbReaderColumnContext.HasMicroseconds

        Public Property HasMilliseconds As Boolean Implements IDbReaderColumnContext.HasMilliseconds

        Public HasDateAndTime As Boolean

        Public HasDateOnly As Boolean

        Public HasTimeOnly As Boolean

        Public HasNegative As Boolean

        Public HasDays As Boolean

        Friend Function CheckDateTimeOffsetValue(value As DateTimeOffset) As Boolean
            Dim dt As DateTime = value.DateTime
            Return CheckDateTimeValue(dt)
        End Function

        Friend Function CheckDateTimeValue(value As DateTime) As Boolean
            DateTimeChecked = True
            ' The default DateTime is skipped, leaving every flag but DateTimeChecked untouched.
            If value = Nothing Then
                Return False
            End If
            ' Once a value with both date and time has been seen, classification stops; a midnight
            ' value sets HasDateOnly and returns before the precision tests.
            If HasDateAndTime = False Then
                Dim d = value.Date
                If d = value Then
                    HasDateOnly = True
                    Return False
                End If
                If d = Nothing Then
                    HasTimeOnly = True
                Else
                    HasDateAndTime = True
                End If
            End If
            If HasMicroseconds Then
                Return HasDateAndTime
            End If
            ' Example: a value 5 ticks past a whole millisecond leaves a remainder of 5 against
            ' the 10,000 ticks per millisecond, so HasMicroseconds is set and the millisecond test
            ' is skipped from then on.
            If (value.Ticks Mod TimeSpan.TicksPerMillisecond) > 0 Then
                HasMicroseconds = True
                Return HasDateAndTime
            End If
            If HasMilliseconds Then
                Return False
            End If
            If (value.Ticks Mod TimeSpan.TicksPerSecond) > 0 Then
                HasMilliseconds = True
            End If
            Return False
        End Function

        Friend Function CheckTimeSpanValue(value As TimeSpan) As Boolean
            TimeSpanChecked = True
            If value < TimeSpan.Zero Then
                HasNegative = True
            End If
            If value.Days <> 0 Then
                HasDays = True
            End If
            If HasMicroseconds Then
                Return HasDays
            End If
            ' Uses <> rather than > because Mod keeps the sign: -0.5 ms is -5,000 ticks and leaves
            ' a remainder of -5,000.
            If (value.Ticks Mod TimeSpan.TicksPerMillisecond) <> 0 Then
                HasMicroseconds = True
                Return HasDays
            End If
            If HasMilliseconds Then
                Return False
            End If
            If (value.Ticks Mod TimeSpan.TicksPerSecond) <> 0 Then
                HasMilliseconds = True
            End If
            Return False
        End Function

    End Class

End Namespace
