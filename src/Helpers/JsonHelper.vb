Imports System.Text.RegularExpressions

Namespace Helpers
	''' <summary>
	''' A helper class that supports JSON content parsing into different data structures.
	''' </summary>
	Friend NotInheritable Class JsonHelper

		''' <summary>
		''' The group named Value is read by DecodeSingleChar.
		''' </summary>
		Private Shared ReadOnly UnicodeChars As Regex = New Regex("\\u(?<Value>[a-zA-Z0-9]{4})")
		Private Shared ReadOnly EpochZero As DateTime = New DateTime(1970, 1, 1)

#Region "Public properties"

		''' <summary>
		''' Gets the error text when Parsing JSON with "PrepareJson" set to True.
		''' </summary>
		''' <returns>The error text.</returns>
		Friend Shared Property LastParseError As String

#End Region

#Region "Public methods"

		''' <summary>
		''' Checks if the provided content is a JSON one and not someanother.
		''' </summary>
		''' <param name="content">The content to validate.</param>
		''' <returns>True if content is JSON and False otherwise.</returns>
		''' <remarks>It uses a lightweight check of the first and the last characters of the string and the <see cref="Environment.NewLine"/>
		''' is ignored between content brackets and quotes - this is to avoid the costly content Parsing.</remarks>
		Friend Shared Function IsJSON(content As String) As Boolean
			If String.IsNullOrEmpty(content) Then Return False

			' Check until the first opening bracket, the last closing bracket or other non-space char
			Dim open As Char = ControlChars.Cr
			Dim close As Char = ControlChars.Cr
			Dim openPos = content.Length - 1
			Dim closePos = content.Length - 1
			Dim i = closePos

			' The backward scan skips trailing whitespace and allows one ")" as a function
			' wrapper. The first "}" or "]" found sets the opening bracket to look for.
			While i >= 0
				Select Case content.Chars(i)
					Case ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, " "c
						'space characters
					Case "}"c
						If open = ControlChars.Cr Then
							open = "{"c
							openPos = i
						Else
							' Inside a wrapper, this bracket must come right after the "(".
							' openPos stays at the end, so the forward scan covers the whole
							' content.
							close = "{"c
						End If

						Exit While
					Case "]"c
						If open = ControlChars.Cr Then
							open = "["c
							openPos = i
						Else
							close = "["c
						End If

						Exit While
					Case ")"c
						If open = ControlChars.Cr Then
							open = "("c
						Else
							' A second trailing ")" is rejected.
							Return False
						End If
					Case "["c
						Return open = "["c AndAlso i = 0
					Case Else
						Return False
				End Select

				i -= 1
			End While

			If open = ControlChars.Cr Then Return False

			' Now check opening and closing brackets
			For i = 0 To openPos
				Dim chr As Char = content.Chars(i)

				Select Case chr
					Case ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c
						Continue For
				End Select

				If chr = open Then
					' An object needs at least one ":" after its opening brace.
					If open = "{"c Then Return content.IndexOf(":"c, i) > 0

					If open = "["c Then
						Dim p1 As Integer = content.IndexOf("]"c, i + 1)
						Dim p2 As Integer = content.IndexOfAny({"["c, """"c}, i + 1)

						' Reject when the first "]" is not the final one and no "[" or quote comes
						' before it, e.g. [1] x].
						If p1 > 0 AndAlso p1 <> openPos AndAlso (p2 < 0 OrElse p2 > p1) Then Return False

						Return True
					End If

					' The wrapper's "(" has been met. From here only whitespace may come before
					' the inner bracket.
					open = ControlChars.Cr
				ElseIf chr = close Then
					Return True ' we reached the closing char for open char
				ElseIf open = "("c AndAlso (Char.IsLetterOrDigit(chr) OrElse chr = "_") Then
					'chars in function names
				Else
					Return False
				End If
			Next

			' The expected opening bracket was not found within the scanned range.
			Return False
		End Function

		''' <summary>
		''' Removes the JSON-invalid parts of the string to prepare content for Parsing.
		''' </summary>
		''' <param name="content">The JSON content to prepare.</param>
		''' <returns>The JSON-repaired content.</returns>
		Friend Shared Function PrepareContent(content As String) As String
			If String.IsNullOrEmpty(content) Then Return content

			' Objects like {y:YYYY,m:M,d:D} become M/D/YYYY text. The IndexOf test avoids running
			' the regex when there is no such object.
			If content.IndexOf("{y:", StringComparison.Ordinal) >= 0 Then content = Regex.Replace(content, "\{y:(\d{4}),m:(\d\d?),d:(\d\d?)\}", "$2/$3/$1")

			' Now remove all possible function wrappers, such as parse({json}) or parse([json])
			Dim start As Integer

			If content.EndsWith(")", StringComparison.Ordinal) Then
				Dim trimmed As String = content.Substring(0, content.Length - 1).TrimEnd()

				Select Case trimmed.Chars(trimmed.Length - 1)
					Case "}"c
						start = trimmed.IndexOf("({", StringComparison.Ordinal)
					Case "]"c
						start = trimmed.IndexOf("([", StringComparison.Ordinal)
				End Select

				' Unwrapping needs text before the "(": parse({"a":1}) becomes {"a":1}. When the
				' "(" is the first char, start is 0 and the content stays as is.
				If start > 0 Then content = trimmed.Substring(start + 1)
			End If

			Return content
		End Function

#End Region

#Region "Private methods"

#Region "Both"

		''' <summary>
		''' Private constructor, since only shared members are used.
		''' </summary>
		Private Sub New()
		End Sub

#End Region

#Region "Parsing"

		''' <summary>
		''' Parses the JSON content and returns the standard data structure.
		''' </summary>
		''' <param name="json">The JSON-compatible content to parse.</param>
		''' <returns>The standard data structure:
		'''   IDictionary(Of String, Object)/IList(Of Object)... for objects and arrays,
		'''   String/Double/<see cref="Decimal"/>/Int32/Int64/UInt64/Boolean for other data, or
		'''   nothing if nothing could be Parsed.
		'''   If the JSON contains objects or collections only in the given set of data types, then no casting is required.</returns>
		Friend Shared Function ParseJson(json As String) As Object
			' keepQuotes is True so GetStandardJsonValue can tell the string "12" from the number
			' 12.
			Return ParseJson(json, AddressOf GetStandardJsonValue, True, Nothing)
		End Function

		''' <summary>
		''' Parses the JSON content and returns the data structure with values kept as raw strings.
		''' </summary>
		''' <param name="json">The JSON-compatible content to parse.</param>
		''' <returns>The data structure with string values, or nothing if nothing could be Parsed.</returns>
		Friend Shared Function ParseJsonRaw(json As String) As Object
			' Without a converter, quoted values are stored with their quotes and escapes.
			Return ParseJson(json, Nothing, True, Nothing)
		End Function

		''' <summary>
		''' Parses the JSON content and puts its values to the data structure using the provided function to Parse the value.
		''' </summary>
		''' <param name="json">The JSON-compatible content to parse.</param>
		''' <param name="convertFunction">The function that Parses the value. The parameter is a string containing the JSON value undecorated.
		'''   For strings quotes are removed but the value is not modified in other ways. The function must return the destination data type.</param>
		''' <param name="keepQuotes">Specifies if the string quotes are included as parameters for the converter function or not.</param>
		''' <returns>The data structure based on the function that is provided and type of JSON node: a IDictionary(Of String, Object) for object,
		'''   a IList(Of Object) for arrays, and the data according to the function for other values, or nothing if nothing could be Parsed.</returns>
		Friend Shared Function ParseJson(json As String, convertFunction As Func(Of String, Object), keepQuotes As Boolean) As Object
			Return ParseJson(json, convertFunction, keepQuotes, Nothing)
		End Function

		''' <summary>
		''' Parses the JSON content and creates a new structure using the provided stack.
		''' </summary>
		''' <param name="json">The JSON-compatible content to parse.</param>
		''' <param name="stack">The stack to fill with values.</param>
		''' <returns>The data structure based on stack contents, or nothing if nothing could be Parsed.</returns>
		Friend Shared Function ParseJson(json As String, stack As IStackNode) As Object
			Return ParseJson(json, Nothing, True, stack)
		End Function

		''' <summary>
		''' Parses the JSON content using the provided stack and conversion function.
		''' </summary>
		''' <param name="json">The JSON-compatible content to parse.</param>
		''' <param name="convertFunction">The function that Parses the value. The parameter is a string containing the JSON value undecorated.
		'''   For strings quotes are removed but the value is not modified in other ways. The function must return the destination data type.</param>
		''' <param name="keepQuotes">Specifies if the string quotes are included as parameters for the converter function or not.</param>
		''' <param name="stack">The stack to fill with values.</param>
		''' <returns>The data structure based on stack contents, or nothing if nothing could be Parsed.</returns>
		Private Shared Function ParseJson(json As String, convertFunction As Func(Of String, Object), keepQuotes As Boolean, stack As IStackNode) As Object
			' Cleared first so the property reflects only this call.
			LastParseError = Nothing

			If String.IsNullOrEmpty(json) Then Return Nothing

			' First of all, preserve the string end
			Dim len As Integer = json.Length

			' len excludes trailing whitespace. All scanning stops there, and the closing bracket
			' check uses json(len - 1).
			While len > 0 AndAlso Char.IsWhiteSpace(json(len - 1))
				len -= 1
			End While

			If len = 0 Then Return Nothing

			If stack Is Nothing Then stack = New StackNode()

			' Get the first character and go ahead if it is "[" or "{"; validate it ends with pair character
			Dim pos = 0
			' The whitespace skip always stops before len, since at least one non-space char
			' remains.
			Dim chr As Char = json(pos)

			' Skip whitespaces
			While Char.IsWhiteSpace(chr)
				pos += 1
				chr = json(pos)
			End While

			If chr = "{"c OrElse chr = "["c Then
				Dim endc As Char = If(chr = "{"c, "}"c, "]"c)

				If json(len - 1) <> endc Then
					LastParseError = If(chr = "{"c, "JSON starts with { but not ends with }", "JSON starts with [ but not ends with ]")

					Return Nothing
				End If

				' The root node has no name.
				stack.Add(chr = "["c, Nothing)
				pos += 1
				chr = json(pos)

				' Skip whitespaces
				While Char.IsWhiteSpace(chr)
					pos += 1
					chr = json(pos)
				End While
			Else
				' A top-level scalar goes to the converter whole, with its quotes whatever
				' keepQuotes says.
				Dim val As String = json.Substring(pos, len - pos).Trim()

				Return If(convertFunction Is Nothing, val, convertFunction(val))
			End If

			' With keepQuotes the value substring spans both quotes, otherwise only the text
			' between them. For quotes at 5 and 9 that is Substring(5, 5) or Substring(6, 3).
			Dim diff As Integer = If(keepQuotes, 0, 1)
			Dim diffEnd As Integer = If(keepQuotes, 1, -1)
			Dim name As String = Nothing
			Dim dataEnd = 0
			Dim posStart As Integer = pos
			' Get name/value pairs and nodes
			' Flag "next pair" we expect that we have name to value, object, or an array
			While pos < len
				Select Case chr
					Case """"c
						' Quotes
						Dim screen As Boolean

						Do 'Read until the closing quote
							pos += 1
							chr = json(pos)

							While chr <> """"c
								pos += 1
								If pos = len Then
									LastParseError = String.Format(Globalization.CultureInfo.InvariantCulture, "The double quote at position {0} has no closing quote", posStart)

									Return Nothing
								End If

								chr = json(pos)
							End While

							' Do not stop at closing double quotes if the previous ones
							' are "\". Note the test is not perfect, "\\\\" probably exists with some functions
							screen = False

							' Count the backslashes right before the quote. An odd count escapes
							' it and reading goes on: ab\" continues, ab\\" stops.
							For i As Integer = pos - 1 To 0 Step -1
								If json(i) <> "\" Then Exit For

								screen = Not screen
							Next

						Loop Until Not screen

						dataEnd = pos
						pos += 1
						chr = json(pos)

						' Skip whitespaces
						While Char.IsWhiteSpace(chr)
							pos += 1
							chr = json(pos)
						End While

					Case ":"c
						' End of name
						If dataEnd > posStart Then ' There is closed string before ":"
							' dataEnd beyond posStart means a quoted string closed after this
							' token began, so the name comes from between the quotes.
							name = UnquoteValue(json.Substring(posStart + 1, dataEnd - posStart - 1))
						Else
							' We don't need quoted string here; no cycle as ":" closes the string, so quotes are unescaped
							Dim p = pos - 1

							While Char.IsWhiteSpace(json(p))
								p -= 1
							End While

							' Unquoted names end at the last non-space char before ":".
							name = UnquoteValue(json.Substring(posStart, p - posStart + 1))
						End If

						pos += 1
						chr = json(pos)

						' Skip whitespaces
						While Char.IsWhiteSpace(chr)
							pos += 1
							chr = json(pos)
						End While

						posStart = pos
					Case ","c, "}"c, "]"c
						' posStart is -1 right after a nested object or array closes, so the
						' separator that follows adds no extra value.
						If posStart > 0 Then ' There is dropped value before comma or closing brace
							Dim v As Object

							If dataEnd > posStart Then ' Comma does not close the string here but the closing quote does
								Dim str As String = json.Substring(posStart + diff, dataEnd + diffEnd - posStart)
								' The converter gets the unescaped text. Without a converter the
								' raw, still escaped substring is stored.
								v = If(convertFunction Is Nothing, str, convertFunction(UnquoteValue(str)))
								stack.AddValue(name, v)
							ElseIf posStart = pos Then
								' An empty slot is allowed only without a name, as in {} or []. A
								' name followed directly by a separator is an error.
								If Not String.IsNullOrEmpty(name) Then
									LastParseError = String.Format(Globalization.CultureInfo.InvariantCulture, "There is no value at position {0}", posStart)

									Return Nothing
								End If
							Else

								Dim p = pos - 1

								While Char.IsWhiteSpace(json(p))
									p -= 1
								End While

								Dim str As String = json.Substring(posStart, p - posStart + 1)

								' A bare null is stored as Nothing without calling the converter.
								If str = "null" Then
									v = Nothing
								Else
									v = If(convertFunction Is Nothing, str, convertFunction(str))
								End If

								stack.AddValue(name, v)
							End If

							name = Nothing
						End If

						If chr = ","c Then ' Expecting pair
							' Keeps the comma position for the error message.
							posStart = pos
							pos += 1
							chr = json(pos)

							' Skip whitespaces
							While Char.IsWhiteSpace(chr)
								pos += 1
								chr = json(pos)
							End While

							' Two separators in a row, or a comma before a closing bracket, mean a
							' missing value, e.g. [1,,2] or [1,].
							If chr = ","c OrElse chr = "}"c OrElse chr = "]"c Then
								LastParseError = String.Format(Globalization.CultureInfo.InvariantCulture, "There is no value at position {0}", posStart)

								Return Nothing
							End If

							posStart = pos
						Else ' We hit the closing bracket - close the object/array
							stack.Remove()
							posStart = -1
							pos += 1

							While pos < len
								chr = json(pos)

								If Not Char.IsWhiteSpace(chr) Then Exit While

								pos += 1
							End While
						End If

					Case "{"c, "["c
						' The child node is attached under the pending name. The name is then
						' cleared so the child's first value does not reuse it.
						stack.Add(chr = "["c, name)
						pos += 1
						chr = json(pos)

						' Skip whitespaces
						While Char.IsWhiteSpace(chr)
							pos += 1
							chr = json(pos)
						End While

						posStart = pos
						name = Nothing
					Case Else 'Nothing to do here, continue
						pos += 1
						chr = json(pos)
				End Select
			End While

			Return stack.Result
		End Function

		''' <summary>
		''' Converts the escaped string value to the real value.
		''' </summary>
		''' <param name="s">The string to modify.</param>
		''' <returns>The unquoted string.</returns>
		Friend Shared Function UnquoteValue(s As String) As String
			Dim pos As Integer = s.IndexOf("\"c)
			If pos < 0 Then Return s

			Dim sb As New Text.StringBuilder(s)
			Dim shift = 1
			Dim hasUnicode = False

			While pos >= 0
				' shift is 1 minus the number of backslashes already removed from sb, so pos +
				' shift is the char after the backslash in sb. For a\nb\tc the second backslash is
				' at 4 in s, and after the first removal "t" is at 4 in sb.
				Dim p As Integer = pos + shift
				' Searching from pos + 2 keeps the escaped char itself, such as the second
				' backslash of \\, from starting another escape.
				pos = s.IndexOf("\"c, pos + 2)

				Select Case sb(p)

					Case """"c, "\"c, "/"c
						' The values are already present in string
					Case "r"c
						sb(p) = ControlChars.Cr
					Case "n"c
						sb(p) = ControlChars.Lf
					Case "t"c
						sb(p) = ControlChars.Tab
					Case "f"c
						sb(p) = ControlChars.FormFeed
					Case "b"c
						sb(p) = ControlChars.Back
					Case "U"c, "u"c
						' Unicode string, handled with Regex
						hasUnicode = True

						Continue While
					Case Else
						Continue While
				End Select

				sb.Remove(p - 1, 1)
				shift -= 1
			End While

			Dim res = sb.ToString()

			If hasUnicode Then res = UnicodeChars.Replace(res, AddressOf DecodeSingleChar)

			Return res
		End Function

		Private Shared Function DecodeSingleChar(m As Match) As String
			' Four hex digits become one UTF-16 char.
			Return ChrW(Integer.Parse(m.Groups("Value").Value, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)).ToString()
		End Function

		''' <summary>
		''' Converts the string representation of a value as standard JSON into the value defined by its data.
		''' </summary>
		''' <param name="s">JSON data value string.</param>
		''' <returns>One of the values of the following types: String, Double, Integer (Int32), Long (Int64), ULong (UInt64), or Boolean.</returns>
		''' <remarks>If none of the types are Parsed, then the original string is returned.</remarks>
		Friend Shared Function GetStandardJsonValue(s As String) As Object
			If String.IsNullOrEmpty(s) Then Return s

			If s.Length > 1 AndAlso s(0) = """"c AndAlso s(s.Length - 1) = """"c Then

				If s.Length = 2 Then ' This should be interpreted at least as a string
					Return String.Empty
				End If

				s = s.Substring(1, s.Length - 2)

				If s.EndsWith(")/", StringComparison.Ordinal) AndAlso s.StartsWith("/Date(", StringComparison.OrdinalIgnoreCase) Then
					' "/Date(" is 6 chars and ")/" is 2, so the number lies between them.
					' A time zone offset after the number is dropped, and a number that does not
					' parse leaves the value as a string.
					Dim body As String = s.Substring(6, s.Length - 8)
					Dim offsetIdx As Integer = If(body.Length > 1, body.IndexOfAny({"+"c, "-"c}, 1), -1)
					If offsetIdx > 0 Then body = body.Substring(0, offsetIdx)
					Dim ticks As Long

					If Long.TryParse(body, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, ticks) Then
						' The number is milliseconds after EpochZero: /Date(1000)/ is one second after
						' it.
						Return EpochZero.AddMilliseconds(CDbl(ticks))
					End If
				End If

				Return s
			End If

			' Check non quoted special cases
			If String.Equals(s, "null", StringComparison.Ordinal) OrElse String.Equals(s, "NaN", StringComparison.Ordinal) OrElse String.Equals(s, "Infinity", StringComparison.Ordinal) Then Return Nothing

			' A "." after the first char, or an exponent in numeric text, marks a decimal. Other
			' text goes through the integer checks and is returned as a string if none of them
			' parse it.
			Dim decidx As Integer = s.IndexOf("."c)
			If decidx < 0 AndAlso (s(0) = "-"c OrElse Char.IsDigit(s(0))) Then decidx = s.IndexOfAny({"e"c, "E"c})

			If decidx > 0 Then

				' Shorter floating point values are Double, longer ones are Decimal
				If s.Length < 16 OrElse s(0) = "-"c AndAlso s.Length < 17 Then

					Dim res1 As Double
					If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, res1) Then Return res1
				Else
					Dim res As Decimal

					If Decimal.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, res) Then Return res
					Dim dbl As Double
					If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dbl) Then Return dbl
				End If

				Return s
			End If

			' Could be integer
			If s(0) = "-"c Then

				Dim lres1 As Long

				' Int32 needs at most 11 chars with the minus, e.g. -2147483648.
				If s.Length < 12 Then
					Dim res As Integer

					If Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, res) Then Return res
				End If

				If Long.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lres1) Then Return lres1
			Else

				Dim lres1 As Long

				Dim lres2 As ULong

				' At most 10 digits, e.g. 2147483647, can be Int32. true and false are matched
				' only here and only in lower case.
				If s.Length < 11 Then

					' Special processing: json is case sensitive, thus True/False are strict false and true
					If "true".Equals(s) Then Return True
					If "false".Equals(s) Then Return False

					Dim res As Integer

					If Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, res) Then Return res
				End If

				If Long.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lres1) Then Return lres1

				' Covers values above Long.MaxValue up to ULong.MaxValue.
				If ULong.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lres2) Then Return lres2
			End If

			' Text that parses as none of these types is returned unchanged.
			Return s
		End Function

		Friend Shared Function GetJsonValueAsString(s As String) As Object
			Return s
		End Function

		''' <summary>
		''' Helper interface to introduce filling stack with values.
		''' </summary>
		Friend Interface IStackNode
			''' <summary>
			''' Adds the node to the stack using its value, parent node, and array flag.
			''' </summary>
			''' <param name="isList">Specifies if the node must be added as array.</param>
			''' <param name="name">The name of the node if it is the dictionary item.</param>
			Sub Add(isList As Boolean, name As String)

			''' <summary>
			''' Closes the node object and removes it from stack.
			''' </summary>
			Sub Remove()

			''' <summary>
			''' Adds the value to the current stack node.
			''' </summary>
			''' <param name="name">The name of the value.</param>
			''' <param name="value">The value.</param>
			Sub AddValue(name As String, value As Object)

			''' <summary>
			''' Gets the result of the stack content.
			''' </summary>
			ReadOnly Property Result As Object
		End Interface

		''' <summary>
		''' Represents an element on the stack.
		''' </summary>
		Friend Class StackNodeElement
			Friend Sub New(isList As Boolean)
				Me.IsList = isList

				If isList Then
					List = New List(Of Object)()
				Else
					Dictionary = New Dictionary(Of String, Object)()
				End If
			End Sub

			''' <summary>
			''' Adds the node object or list to the dictionary or list.
			''' </summary>
			''' <param name="name">The node name.</param>
			''' <param name="value">The node element itself.</param>
			Friend Sub AddNode(name As String, value As StackNodeElement)
				If IsList Then
					' The child's collection is added when it opens, so values filled in later
					' show up in the parent.
					List.Add(value.Result)
				ElseIf Not String.IsNullOrEmpty(name) Then
					' A repeated key overwrites the earlier value. An item with an empty name in a
					' dictionary is dropped.
					Dictionary(name) = value.Result
				End If
			End Sub

			''' <summary>
			''' Adds the value to the dictionary or list.
			''' </summary>
			''' <param name="name">The value name.</param>
			''' <param name="value">The value.</param>
			Friend Sub AddValue(name As String, value As Object)
				If IsList Then
					List.Add(value)
				ElseIf Not String.IsNullOrEmpty(name) Then
					Dictionary(name) = value
				End If
			End Sub

			''' <summary>
			''' Indicates if the node is list or dictionary.
			''' </summary>
			Friend ReadOnly IsList As Boolean

			''' <summary>
			''' The dictionary to fill.
			''' </summary>
			Friend ReadOnly Dictionary As IDictionary(Of String, Object)

			''' <summary>
			''' The list to fill.
			''' </summary>
			Friend ReadOnly List As IList(Of Object)

			''' <summary>
			''' Gets the result of this node.
			''' </summary>
			Friend ReadOnly Property Result As Object
				Get
					Return If(IsList, CType(List, Object), Dictionary)
				End Get
			End Property
		End Class

		''' <summary>
		''' Stack node.
		''' </summary>
		Private Class StackNode
			Implements IStackNode

			'Stack must be IList(Of)
			Private ReadOnly Stack As IList(Of StackNodeElement) = New List(Of StackNodeElement)()
			Private RootNode As StackNodeElement

			''' <summary>
			''' The result of the <see cref="JsonHelper.StackNode"/> content.
			''' </summary>
			Friend ReadOnly Property Result As Object Implements IStackNode.Result
				Get
					Return RootNode.Result
				End Get
			End Property

			''' <summary>
			''' Adds the value or open item to the <see cref="Stack"/>.
			''' </summary>
			''' <param name="isList">Specifies if the node must be added as array.</param>
			''' <param name="name">The name of the node if it is the dictionary item.</param>
			Public Sub Add(isList As Boolean, name As String) Implements IStackNode.Add
				Dim sn As New StackNodeElement(isList)

				If Stack.Count > 0 Then
					Stack(Stack.Count - 1).AddNode(name, sn)
				ElseIf RootNode Is Nothing Then
					' Only the first top-level node becomes the root, which Result reads.
					RootNode = sn
				End If

				Stack.Add(sn)
			End Sub

			''' <summary>
			''' Adds the value to the current stack node.
			''' </summary>
			''' <param name="name">The name of the value.</param>
			''' <param name="value">The value.</param>
			Friend Sub AddValue(name As String, value As Object)
				Stack(Stack.Count - 1).AddValue(name, value)
			End Sub

			''' <summary>
			''' Closes the element and removes it from <see cref="Stack"/>.
			''' </summary>
			Public Sub Remove() Implements IStackNode.Remove
				' Removes only the top element. It stays attached to its parent.
				Stack.RemoveAt(Stack.Count - 1)
			End Sub

			Private Sub AddValue1(name As String, value As Object) Implements IStackNode.AddValue
				AddValue(name, value)
			End Sub
		End Class

#End Region

#End Region
	End Class
End Namespace
