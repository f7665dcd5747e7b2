' Holds one culture's number and date settings and derives from them a set of .NET custom format
' strings for TimeSpan, DateTime and DateTimeOffset values, each in variants without fractional
' seconds, with three digits and with seven digits. Every constructor settles Culture first, then
' fills all format properties through Initialize, either directly or through ChangeSeparators.
' ChangeSeparators can also be called later and rebuilds every pattern. The Format overloads pick,
' for each value, the shortest pattern that shows it exactly and format it with Culture.
Namespace Data.DbCore
Friend Class FormatSettings
    ''' <summary>
    ''' Appended to date-time patterns so the UTC offset is written after a space, as in "+01:00".
    ''' </summary>
    Const zzz = " zzz"
    Const fff = "fff"
    Const fffffff = "fffffff"
    ''' <summary>
    ''' TimeSpan custom formats never write a sign, so negative values get this quoted literal minus
    ''' in front.
    ''' </summary>
    Const minus = "'-'"
    Const ss = "ss"
    ''' <summary>
    ''' Quoted colons are needed because TimeSpan custom formats reject unescaped separators; "h"
    ''' gives hours without a leading zero, "hh" pads to two digits.
    ''' </summary>
    Const ts1 = "h':'mm':'ss"
    Const ts2 = "hh':'mm':'ss"
    Const d = "d':'"
    Public Property Culture As Globalization.CultureInfo
    Public Property TimeSpanFormat As String
    Public Property TimeSpanFormat0 As String
    Public Property TimeSpanFormat3 As String
    Public Property TimeSpanFormat7 As String
    Public Property NegativeTimeSpanFormat As String
    Public Property NegativeTimeSpanFormat0 As String
    Public Property NegativeTimeSpanFormat3 As String
    Public Property NegativeTimeSpanFormat7 As String
    Public Property TimeSpanFormatD As String
    Public Property TimeSpanFormatD0 As String
    Public Property TimeSpanFormatD3 As String
    Public Property TimeSpanFormatD7 As String
    Public Property NegativeTimeSpanFormatD As String
    Public Property NegativeTimeSpanFormatD0 As String
    Public Property NegativeTimeSpanFormatD3 As String
    Public Property NegativeTimeSpanFormatD7 As String
    Public Property DateFormat As String
    Public Property TimeFormat As String
    Public Property TimeFormat0 As String
    Public Property TimeFormat3 As String
    Public Property TimeFormat7 As String
    Public Property DateTimeFormat As String
    Public Property DateTimeFormat0 As String
    Public Property DateTimeFormat3 As String
    Public Property DateTimeFormat7 As String
    Public Property DateTimeOffsetFormat As String
    Public Property DateTimeOffsetFormat0 As String
    Public Property DateTimeOffsetFormat3 As String
    Public Property DateTimeOffsetFormat7 As String
    ''' <summary>
    ''' A null culture falls back to the invariant culture.
    ''' </summary>
    Sub New(culture As Globalization.CultureInfo)
        If culture Is Nothing Then
            culture = Globalization.CultureInfo.InvariantCulture
        End If
        Me.Culture = culture
        Initialize()
    End Sub

    ''' <summary>
    ''' A null name becomes the empty string, which CreateSpecificCulture maps to the invariant
    ''' culture; an unknown name falls back to the thread's current culture.
    ''' </summary>
    Sub New(name As String)
        If name Is Nothing Then
            name = String.Empty
        End If
        Try
            Culture = Globalization.CultureInfo.CreateSpecificCulture(name)
        Catch ex As Globalization.CultureNotFoundException
            Culture = Globalization.CultureInfo.CurrentCulture
        End Try
        Initialize()
    End Sub
    ''' <summary>
    ''' Initialize runs only when ChangeSeparators returned False, because a True result has already
    ''' rebuilt the patterns.
    ''' </summary>
    Sub New(culture As Globalization.CultureInfo, decimalSeparator As String, groupSeparator As String)
        If culture Is Nothing Then
            culture = Globalization.CultureInfo.InvariantCulture
        End If
        Me.Culture = culture
        If Not ChangeSeparators(decimalSeparator, groupSeparator) Then
            Initialize()
        End If
    End Sub

    Sub New(name As String, decimalSeparator As String, groupSeparator As String)
        If name Is Nothing Then
            name = String.Empty
        End If
        Try
            Culture = Globalization.CultureInfo.CreateSpecificCulture(name)
        Catch e As Globalization.CultureNotFoundException
            Culture = Globalization.CultureInfo.CurrentCulture
        End Try
        If Not ChangeSeparators(decimalSeparator, groupSeparator) Then
            Initialize()
        End If
    End Sub
    ''' <summary>
    ''' Returns False and changes nothing when both separators already match. Otherwise it works on
    ''' a clone, because cultures such as the invariant one are read-only and would throw on
    ''' assignment, and the caller's culture object stays unchanged. The currency separators are set
    ''' to the same values, and the patterns are rebuilt with the new decimal separator.
    ''' </summary>
    Public Function ChangeSeparators(decimalSeparator As String, groupSeparator As String) As Boolean
        Dim nfi As Globalization.NumberFormatInfo = Me.Culture.NumberFormat
        If nfi.NumberDecimalSeparator = decimalSeparator AndAlso nfi.NumberGroupSeparator = groupSeparator Then
            Return False
        End If
        Me.Culture = CType(Culture.Clone(), Globalization.CultureInfo)
        nfi = Me.Culture.NumberFormat
        nfi.NumberDecimalSeparator = decimalSeparator
        nfi.NumberGroupSeparator = groupSeparator
        nfi.CurrencyDecimalSeparator = decimalSeparator
        nfi.CurrencyGroupSeparator = groupSeparator
        Initialize()
        Return True
    End Function

    ''' <summary>
    ''' Must run again whenever Culture or its separators change, since every pattern embeds the
    ''' decimal separator as it was at build time.
    ''' </summary>
    Private Sub Initialize()
        Dim nfi As Globalization.NumberFormatInfo = Me.Culture.NumberFormat
        Dim dtf As Globalization.DateTimeFormatInfo = Me.Culture.DateTimeFormat
        Dim decs As String = nfi.NumberDecimalSeparator
        Dim grps As String = nfi.NumberGroupSeparator
        ' Follows the culture's hour width: with a long time pattern such as "H:mm:ss" the second
        ' character is a colon, so hours are not padded; "HH:mm:ss" gives two-digit hours.
        Me.TimeSpanFormat = If(dtf.LongTimePattern(1) = ":"c, ts1, ts2)
        Me.TimeSpanFormat0 = Me.TimeSpanFormat
        ' The separator is quoted so it is written literally. For example, with "," the pattern
        ' becomes "h':'mm':'ss','fff", and 1 h 2 min 3.456 s prints as "1:02:03,456".
        Me.TimeSpanFormat3 = Me.TimeSpanFormat & "'" & decs & "'" & fff
        Me.TimeSpanFormat7 = Me.TimeSpanFormat & "'" & decs & "'" & fffffff
        Me.NegativeTimeSpanFormat = minus & Me.TimeSpanFormat
        Me.NegativeTimeSpanFormat0 = minus & Me.TimeSpanFormat0
        Me.NegativeTimeSpanFormat3 = minus & Me.TimeSpanFormat3
        Me.NegativeTimeSpanFormat7 = minus & Me.TimeSpanFormat7

        ' Patterns with days always use unpadded hours, whatever the culture, as in "2:3:04:05".
        Me.TimeSpanFormatD = d & ts1
        Me.TimeSpanFormatD0 = Me.TimeSpanFormatD
        Me.TimeSpanFormatD3 = Me.TimeSpanFormatD & "'" & decs & "'" & fff
        Me.TimeSpanFormatD7 = Me.TimeSpanFormatD & "'" & decs & "'" & fffffff
        Me.NegativeTimeSpanFormatD = minus & Me.TimeSpanFormatD
        Me.NegativeTimeSpanFormatD0 = minus & Me.TimeSpanFormatD0
        Me.NegativeTimeSpanFormatD3 = minus & Me.TimeSpanFormatD3
        Me.NegativeTimeSpanFormatD7 = minus & Me.TimeSpanFormatD7

        Me.DateFormat = dtf.ShortDatePattern
        Me.TimeFormat = dtf.ShortTimePattern
        Me.TimeFormat0 = dtf.LongTimePattern
        ' Inserts the fraction after every "ss" in the culture's long time pattern, so an AM/PM
        ' designator or other text around it is kept.
        Me.TimeFormat3 = TimeFormat0.Replace(ss, ss & decs & fff)
        Me.TimeFormat7 = TimeFormat0.Replace(ss, ss & decs & fffffff)

        Me.DateTimeFormat = dtf.ShortDatePattern & " " & dtf.ShortTimePattern
        Me.DateTimeFormat0 = dtf.ShortDatePattern & " " & dtf.LongTimePattern
        Me.DateTimeFormat3 = DateTimeFormat0.Replace(ss, ss & decs & fff)
        Me.DateTimeFormat7 = DateTimeFormat0.Replace(ss, ss & decs & fffffff)

        Me.DateTimeOffsetFormat = Me.DateTimeFormat & zzz
        Me.DateTimeOffsetFormat0 = Me.DateTimeFormat0 & zzz
        Me.DateTimeOffsetFormat3 = Me.DateTimeFormat3 & zzz
        Me.DateTimeOffsetFormat7 = Me.DateTimeFormat7 & zzz
    End Sub
    ''' <summary>
    ''' milliSeconds means the value is not a whole number of seconds, and decimalTicks means it is
    ''' not a whole number of milliseconds. Mod keeps the sign, so the &lt;&gt; 0 tests also work
    ''' for negative spans. For 1.5 s, 15,000,000 Mod 10,000,000 is 5,000,000, so milliSeconds is
    ''' True; 15,000,000 Mod 10,000 is 0, so the three-digit pattern is chosen.
    ''' </summary>
    Public Function Format(ts As TimeSpan) As String
        Dim milliSeconds As Boolean = ts.Ticks Mod TimeSpan.TicksPerSecond <> 0
        Dim decimalTicks As Boolean = milliSeconds AndAlso ts.Ticks Mod TimeSpan.TicksPerMillisecond <> 0
        If ts < TimeSpan.Zero Then
            ' Days is negative only when the span reaches at least one full negative day. Shorter
            ' negative spans use the day-less patterns.
            If ts.Days < 0 Then
                If decimalTicks Then
                    Return ts.ToString(Me.NegativeTimeSpanFormatD7, Me.Culture)
                ElseIf milliSeconds Then
                    Return ts.ToString(Me.NegativeTimeSpanFormatD3, Me.Culture)
                Else
                    Return ts.ToString(Me.NegativeTimeSpanFormatD0, Me.Culture)
                End If
            Else
                If decimalTicks Then
                    Return ts.ToString(Me.NegativeTimeSpanFormat7, Me.Culture)
                ElseIf milliSeconds Then
                    Return ts.ToString(Me.NegativeTimeSpanFormat3, Me.Culture)
                Else
                    Return ts.ToString(Me.NegativeTimeSpanFormat0, Me.Culture)
                End If
            End If
        ElseIf ts.Days > 0 Then
            If decimalTicks Then
                Return ts.ToString(Me.TimeSpanFormatD7, Me.Culture)
            ElseIf milliSeconds Then
                Return ts.ToString(Me.TimeSpanFormatD3, Me.Culture)
            Else
                Return ts.ToString(Me.TimeSpanFormatD0, Me.Culture)
            End If
        Else
            ' Spans of zero up to just under a day are placed on DateTime.MinValue so the
            ' culture's clock patterns apply. Zero, or a span with no seconds, falls through to
            ' the short time pattern without seconds.
            Dim dt As DateTime = DateTime.MinValue.Add(ts)
            If decimalTicks Then
                Return dt.ToString(Me.TimeFormat7, Me.Culture)
            ElseIf milliSeconds Then
                Return dt.ToString(Me.TimeFormat3, Me.Culture)
            ElseIf ts.Seconds > 0 Then
                Return dt.ToString(Me.TimeFormat0, Me.Culture)
            Else
                Return dt.ToString(Me.TimeFormat, Me.Culture)
            End If
        End If
    End Function
    ''' <summary>
    ''' MinValue is shown as a bare short time. A value at exactly midnight is shown as a date only.
    ''' </summary>
    Public Function Format(dt As DateTime) As String
        If dt = DateTime.MinValue Then
            Return dt.ToString(Me.TimeFormat, Me.Culture)
        Else
            Dim d As DateTime = dt.Date
            If d = dt Then
                Return dt.ToString(Me.DateFormat, Me.Culture)
            Else
                Dim milliSeconds As Boolean = dt.Ticks Mod TimeSpan.TicksPerSecond > 0
                Dim decimalTicks As Boolean = milliSeconds AndAlso dt.Ticks Mod TimeSpan.TicksPerMillisecond > 0
                ' A date part of MinValue or of the OLE Automation base date 1899-12-30 marks a
                ' time-only value, so no date is printed.
                If d = DateTime.MinValue OrElse d = OADate0 Then
                    If decimalTicks Then
                        Return dt.ToString(Me.TimeFormat7, Me.Culture)
                    ElseIf milliSeconds Then
                        Return dt.ToString(Me.TimeFormat3, Me.Culture)
                    ElseIf dt.Second > 0 Then
                        Return dt.ToString(Me.TimeFormat0, Me.Culture)
                    Else
                        Return dt.ToString(Me.TimeFormat, Me.Culture)
                    End If
                Else
                    If decimalTicks Then
                        Return dt.ToString(Me.DateTimeFormat7, Me.Culture)
                    ElseIf milliSeconds Then
                        Return dt.ToString(Me.DateTimeFormat3, Me.Culture)
                    ElseIf dt.Second > 0 Then
                        Return dt.ToString(Me.DateTimeFormat0, Me.Culture)
                    Else
                        Return dt.ToString(Me.DateTimeFormat, Me.Culture)
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' The date is always printed and seconds are never dropped, because the least precise pattern
    ''' used is the long-time variant. Ticks counts the local clock time, not the UTC time.
    ''' </summary>
    Public Function Format(dto As DateTimeOffset) As String
        Dim milliSeconds As Boolean = dto.Ticks Mod TimeSpan.TicksPerSecond > 0
        Dim decimalTicks As Boolean = milliSeconds AndAlso dto.Ticks Mod TimeSpan.TicksPerMillisecond > 0
        If decimalTicks Then
            Return dto.ToString(Me.DateTimeOffsetFormat7, Me.Culture)
        ElseIf milliSeconds Then
            Return dto.ToString(Me.DateTimeOffsetFormat3, Me.Culture)
        Else
            Return dto.ToString(Me.DateTimeOffsetFormat0, Me.Culture)
        End If
    End Function
    ''' <summary>
    ''' The date that OLE Automation day zero stands for.
    ''' </summary>
    Public Const OADate0 As Date = #12/30/1899# '1899/12/30
End Class
End Namespace
