' Splits delimited text into columns and rows, honoring a quote character so that separators and
' line breaks inside quotes stay part of a value. ParseNext scans forward to the next unquoted
' separator, line break or end of text and records the column bounds and the boundary kind in
' CurrentState. ReadNext then steps OutputState one enum value per call until it reaches
' CurrentState, so a caller sees each state in order. GetValue and GetUnquotedValue read the
' column bounds and are only meaningful while OutputState is ColumnEnd. The shared helpers drive
' this loop to rewrite separators, compare round trips and count rows.
Imports System.Text

Namespace Data.Converters.Parsers
Friend Class CsvReader

	Private ReadOnly Text As String
	Private ReadOnly ColumnSeparator As String
	Private ReadOnly ColumnSeparatorFirstChar As Char

	Private ReadOnly StringDelimiter As Char

	''' <summary>
	''' Holds the first separator character, the quote character, CR and LF; the separator is left
	''' out when it is empty.
	''' </summary>
	Private ReadOnly SearchChars() As Char

	''' <summary>
	''' Scan position kept between ParseNext calls, one past the last character examined.
	''' </summary>
	Private Current As Integer = 0

	Private ReadOnly QuotedDelimiter As String

	''' <summary>
	''' OutputState is what the caller has been shown so far; CurrentState is the boundary that
	''' ParseNext last found.
	''' </summary>
	Private OutputState As CsvReaderState
	Private CurrentState As CsvReaderState

	Private ColumnStart As Integer = 0
	' End of current column is one char later
	Private ColumnEnd As Integer = -1

	Public Shared Function ConvertColumnSeparator(text As String, columnSeparator As Char,
												  stringDelimiter As Char,
												  newColumnSeparator As Char) As String

		Dim ncr As New CsvReader(text, columnSeparator, stringDelimiter)
		Dim sb As New StringBuilder()

		Dim state As CsvReaderState = ncr.ReadNext
		Dim value As String = Nothing

		While (state <> CsvReaderState.FileEnd)

			Select Case state

				Case CsvReaderState.ColumnEnd
					ncr.GetValue(value)
					sb.Append(value)
					sb.Append(newColumnSeparator)

				Case CsvReaderState.RowEnd
					' Drops the separator appended after the row's last column before the line
					' break is written.
					sb.Remove(sb.Length - 1, 1)
					sb.AppendLine()

				Case Else ' ignore column start, row start/end, file start/end

			End Select

			state = ncr.ReadNext
		End While

		Return sb.ToString()

	End Function

	Public Shared Function IsParsedTextTheSame(text As String, columnSeparator As Char,
											   quoteChar As Char) As Boolean

		' True only if rebuilding the text gives it back exactly, so NULL tokens, blank lines or
		' other line endings make it False.
		Return String.Equals(text,
							 ConvertColumnSeparator(text, columnSeparator, quoteChar, columnSeparator),
							 StringComparison.Ordinal)

	End Function

	Public Shared Function GetRowCount(text As String, quoteChar As Char) As Integer

		If String.IsNullOrEmpty(text) Then Return 0

		Dim breakChars() As Char = {quoteChar, ControlChars.Cr, ControlChars.Lf}

		Dim count As Integer = 0
		Dim lastLine As Integer = 0
		Dim quoted As Boolean = False

		Dim ndx As Integer = text.IndexOfAny(breakChars)

		While (ndx >= 0)

			Select Case text.Substring(ndx, 1)

				Case quoteChar
					' A doubled quote toggles twice and leaves the state as it was.
					quoted = Not quoted

				Case vbCr, vbLf
					If (Not quoted) Then
						' A break right after another (CRLF, or blank lines) is folded into the
						' first. For "a\n\nb", only the first LF counts, and the trailing "b" adds
						' one, giving 2.
						If (lastLine = ndx) Then

							' The previous char was a line break and this one continues it -- do not count it
							lastLine = ndx + 1

						Else

							count += 1
							lastLine = ndx + 1
						End If
					End If

			End Select

			ndx = text.IndexOfAny(breakChars, ndx + 1)
		End While

		' There are no EOL chars in the last row
		If (lastLine < text.Length) Then count += 1

		Return count

	End Function

	Sub New(text As String, columnSeparator As String, stringDelimiter As Char)

		Me.Text = text

		Me.ColumnSeparator = If(String.IsNullOrEmpty(columnSeparator), String.Empty, columnSeparator)
		Me.StringDelimiter = stringDelimiter

		Me.QuotedDelimiter = stringDelimiter & stringDelimiter

		' With no separator this is Chr(0).
		Me.ColumnSeparatorFirstChar = If(String.IsNullOrEmpty(columnSeparator), Nothing, columnSeparator(0))

		If (String.IsNullOrEmpty(columnSeparator)) Then

			SearchChars = {stringDelimiter, ControlChars.Cr, ControlChars.Lf}

		Else

			SearchChars = {ColumnSeparatorFirstChar, stringDelimiter,
						   ControlChars.Cr, ControlChars.Lf}
		End If

		If (String.IsNullOrEmpty(text)) Then

			' Empty text reports FileEnd on the first ReadNext.
			OutputState = CsvReaderState.FileEnd

		Else

			OutputState = CsvReaderState.FileStart
		End If

		CurrentState = OutputState

	End Sub

	Public Function ReadNext() As CsvReaderState

		' Return the current state and then read the next one
		If (OutputState < CurrentState) Then

			' Catches up one state at a time without scanning, so the states between the old
			' output and the found boundary are each returned.
			OutputState += 1

		Else

			ParseNext()

			If (OutputState = CsvReaderState.ColumnEnd) Then

				' A new column follows a separator, so output restarts at ColumnStart.
				OutputState = CsvReaderState.ColumnStart

			Else

				' Output NOT set to ColumnEnd (with empty value)

				If (CurrentState = CsvReaderState.FileEnd AndAlso ColumnStart >= Text.Length) Then
					OutputState = CsvReaderState.FileEnd
				ElseIf (OutputState = CsvReaderState.RowEnd) Then
					OutputState = CsvReaderState.RowStart
				Else

					OutputState = CsvReaderState.RowStart
				End If
			End If

		End If

		Return OutputState

	End Function

	Public Function GetUnquotedValue(ByRef value As String) As Boolean

		' Returns True if value just got unquoted

		' Returns false if:
		' - quotes did not surround the value
		' - value is null

		Dim valueUnquoted As Boolean = False

		GetValue(value)

		If (value IsNot Nothing) Then

			Dim chop As String = value.Trim()

			If (chop = "") Then
				chop = Nothing
			ElseIf (chop = QuotedDelimiter) Then
				' Double quote
				chop = Nothing
				valueUnquoted = True
			ElseIf (chop.StartsWith(StringDelimiter, StringComparison.Ordinal) AndAlso
				chop.EndsWith(StringDelimiter, StringComparison.Ordinal)) Then

				' For  "a""b"  the trim gives "a""b", stripping gives a""b and un-doubling gives
				' a"b.
				chop = chop.Substring(1, chop.Length - 2)
				chop = chop.Replace(QuotedDelimiter, StringDelimiter)
				valueUnquoted = True
			Else
				chop = chop.Replace(QuotedDelimiter, StringDelimiter)
			End If

			value = chop

		End If

		Return valueUnquoted

	End Function

	Public Sub GetValue(ByRef value As String)

		' Returns Nothing when column is empty or holds NULL
		' Else returns column value
		' Does not clean the value

		If (OutputState = CsvReaderState.ColumnEnd) Then

			If (ColumnStart < ColumnEnd) Then

				value = Me.Text.Substring(ColumnStart, ColumnEnd - ColumnStart)

				' A bare NULL token, ignoring case and surrounding spaces, is treated like an
				' empty column.
				If String.Equals(Trim(value), "NULL", StringComparison.OrdinalIgnoreCase) Then value = Nothing

			Else

				value = Nothing
			End If

		Else

			value = Nothing
		End If

	End Sub

	Private Sub ParseNext()

		' A column after a separator starts past the whole separator; after a line break it starts
		' one character on.
		If (CurrentState = CsvReaderState.ColumnEnd AndAlso ColumnSeparator.Length > 1) Then
			ColumnStart = ColumnEnd + ColumnSeparator.Length
		Else
			ColumnStart = ColumnEnd + 1
		End If

		Dim ndx As Integer = Text.IndexOfAny(SearchChars, Current)

		Dim opened As Boolean = False

		While (ndx >= 0)

			Current = ndx + 1

			Select Case Text(ndx)

				Case ColumnSeparatorFirstChar
					If (opened) Then

						' Ignore column separator in string
					Else

						' A first-character match that isn't followed by the rest of a
						' multi-character separator is ordinary text, so scanning goes on.
						If ColumnSeparator.Length > 1 AndAlso (ndx > Text.Length - ColumnSeparator.Length OrElse
						   Text.Substring(ndx, ColumnSeparator.Length) <> ColumnSeparator) Then

						Else

							CurrentState = CsvReaderState.ColumnEnd
							ColumnEnd = ndx
							Exit While
						End If

					End If

				Case StringDelimiter
					opened = Not opened

				Case ControlChars.Cr
					If (opened) Then

						'Ignore \r in string

					Else

						' A break at the very start of a column right after a row end (the LF of
						' CRLF or an empty line) just moves the column start past it.
						If (CurrentState = CsvReaderState.RowEnd) AndAlso (ColumnStart + 1 > ndx) Then

							ColumnStart = ndx + 1

						Else

							CurrentState = CsvReaderState.RowEnd
							ColumnEnd = ndx
							Exit While

						End If

					End If

				Case ControlChars.Lf

					If (opened) Then
						'Ignore \n in string
					Else

						If (CurrentState = CsvReaderState.RowEnd) AndAlso (ColumnStart + 1 > ndx) Then

							ColumnStart = ndx + 1

						Else

							CurrentState = CsvReaderState.RowEnd
							ColumnEnd = ndx
							Exit While

						End If
					End If

			End Select

			ndx = Text.IndexOfAny(SearchChars, Current)
		End While

		' With nothing left to find, the current column runs to the end of the text.
		If (ndx < 0) Then  ' there are no other column separators

			' We are at the end of the text
			ColumnEnd = Text.Length
			CurrentState = CsvReaderState.FileEnd

		End If
	End Sub

End Class

End Namespace
