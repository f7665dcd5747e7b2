' Stores registration fields as key=value lines in a UTF-8 text file without a byte order mark,
' and checks them. Open loads the file into a dictionary keyed by Options, skipping unknown keys
' and matching names case-insensitively. The indexer reads and writes that dictionary, and Flush
' writes every set option back in enum order to the file given to the last Open. IsCodeOK checks
' the codes with ACode.Verify for the major version and with RCode.Verify against the licensee
' string. SubscriptionExpirationDate reads the date embedded in the activation code.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace RegisterProduct
	Class RegFile

		Public Sub New()
		End Sub

		Friend Enum Options
			FirstName
			LastName
			Email
			Company
			Country
			ContactConsent
			ComputerId
			ProductCode
			RegistrationCode
			ActivationCode
			AutoActivation
			ActivationDate
			ActivationResult
		End Enum

		Private FileName As String
		''' <summary>
		''' Options never set read as Nothing through Item.
		''' </summary>
		Private Values As IDictionary(Of Options, String) = New Dictionary(Of Options, String)

		Friend Function IsCompleteToActivate() As Boolean
			Dim tv As String = Nothing
			' Every listed field must be present and contain a non-blank character;
			' ContactConsent, ComputerId and the auto-activation fields are not required.
			Return Values.TryGetValue(Options.FirstName, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.LastName, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.Email, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.Company, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.Country, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.ProductCode, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.RegistrationCode, tv) AndAlso Not String.IsNullOrWhiteSpace(tv) _
				AndAlso Values.TryGetValue(Options.ActivationCode, tv) AndAlso Not String.IsNullOrWhiteSpace(tv)
		End Function

		Friend Function HasActivationCode() As Boolean
			Dim tv As String = Nothing
			Return Values.TryGetValue(Options.ActivationCode, tv) AndAlso Not String.IsNullOrWhiteSpace(tv)
		End Function

		Friend ReadOnly Property ProductCode As String
			Get
				Return Me(Options.ProductCode)
			End Get
		End Property

		Friend ReadOnly Property ActivationCode As String
			Get
				Return Me(Options.ActivationCode)
			End Get
		End Property

		Friend ReadOnly Property Licensee As String
			Get
				' Missing parts become empty strings. This text must give the same checksum as the
				' licensee used to build the registration code, and that checksum ignores spaces.
				Return Me(Options.FirstName) & " " & Me(Options.LastName) & " " & Me(Options.Company)
			End Get
		End Property

		Friend ReadOnly Property FullName As String
			Get
				Return (Me(Options.FirstName) & " " & Me(Options.LastName)).Trim
			End Get
		End Property

		Friend ReadOnly Property Company As String
			Get
				Return Me(Options.Company)
			End Get
		End Property

		Default Friend Property Item(ByVal opt As Options) As String
			Get
				Dim v As String = Nothing
				If Values.TryGetValue(opt, v) Then
					Return v
				Else
					Return Nothing
				End If
			End Get
			Set(ByVal s As String)
				Values(opt) = s
			End Set
		End Property

		''' <summary>
		''' Values are cleared before the existence check, so a missing file leaves the store empty
		''' but keeps its name for Flush.
		''' </summary>
		Friend Sub Open(ByVal fileName As String)
			Me.FileName = fileName
			Values.Clear()
			If Not File.Exists(fileName) Then Exit Sub
			Dim dics = ReadRegistrationValues(fileName)
			For Each kv As KeyValuePair(Of String, String) In dics
				Dim optKey As Options
				If [Enum].TryParse(Of Options)(kv.Key, True, optKey) Then
					Values(optKey) = kv.Value
				End If
			Next
		End Sub

		''' <summary>
		''' Open must have been called first so that FileName holds the target path.
		''' </summary>
		Friend Sub Flush()
			Dim sb As New StringBuilder
			For Each opt As Options In [Enum].GetValues(GetType(Options))
				Dim optValue As String = Nothing
				If Not Values.TryGetValue(opt, optValue) Then Continue For
				sb.AppendFormat("{0}={1}", opt.ToString, optValue)
				sb.AppendLine()
			Next
			File.WriteAllText(Me.FileName, sb.ToString, New UTF8Encoding(False))
		End Sub

		Friend Shared Function ReadRegistrationValues(ByVal fileName As String) As IDictionary(Of String, String)
			Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

			If Not File.Exists(fileName) Then Return dic

			Dim lines As String()
			Try
				lines = File.ReadAllLines(fileName)
			Catch exc As Exception
				Return dic
			End Try

			For Each line In lines
				' Splits only at the first '=', so values may contain '='. With empty entries
				' removed, a line such as "Email=" yields one part and is skipped.
				Dim p = line.Split({"="c}, 2, StringSplitOptions.RemoveEmptyEntries)
				If p.Length <> 2 Then Continue For
				' Quotes are stripped by dropping the first and last characters, so "\"x\""
				' becomes "x".
				If p(0).StartsWith("""", StringComparison.Ordinal) Then p(0) = p(0).Substring(1, p(0).Length - 2)
				If p(1).StartsWith("""", StringComparison.Ordinal) Then p(1) = p(1).Substring(1, p(1).Length - 2)
				dic(p(0)) = p(1)
			Next

			Return dic
		End Function

		Friend Function IsCodeOK() As Boolean
			Dim currentVersion As Integer = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.Major
			Return IsCodeOK(currentVersion)
		End Function

		Friend Function IsCodeOK(ByVal version As String) As Boolean
			If String.IsNullOrEmpty(version) Then Return False
			Dim i As Integer = version.IndexOf("."c)
			' "6.1.2" gives "6"; a string without a dot is used whole.
			Dim major As String = If(i > 0, version.Substring(0, i), version)

			Dim majorNo As Integer
			If Not Integer.TryParse(major, NumberStyles.Integer, CultureInfo.InvariantCulture, majorNo) Then Return False

			Return IsCodeOK(majorNo)
		End Function

		Friend Function IsCodeOK(majorVersion As Integer) As Boolean
			Dim pcode As String = Me(Options.ProductCode)
			Dim rcode As String = Me(Options.RegistrationCode)
			Dim acode As String = Me(Options.ActivationCode)
			If String.IsNullOrEmpty(pcode) OrElse String.IsNullOrEmpty(rcode) OrElse String.IsNullOrEmpty(acode) Then Return False

			' Both checks must pass: the activation signature and version or date, and the
			' registration code's product, key and licensee checksum.
			Return RegisterProduct.ACode.Verify(rcode, acode, majorVersion) AndAlso RegisterProduct.RCode.Verify(pcode, rcode, Licensee)
		End Function

		Friend Function GetLicensedProduct(ByVal majorVersion As Integer) As Byte
			If Not IsCodeOK(majorVersion) Then Return 0
			Return New PCode(Me(Options.ProductCode)).Product
		End Function

		Friend Function SubscriptionExpirationDate() As Date
			Return SubscriptionExpirationDate(Me(Options.ActivationCode))
		End Function

		''' <summary>
		''' "v.yyyyMMdd.sig" takes the middle part, and two parts with an 8-character first part
		''' take that part. Any other shape, or a date that fails to parse, means no expiration and
		''' returns Date.MaxValue.
		''' </summary>
		Friend Shared Function SubscriptionExpirationDate(activationCode As String) As Date
			If String.IsNullOrEmpty(activationCode) Then Return Date.MaxValue
			Dim ver() As String = activationCode.Split("."c, StringSplitOptions.None)
			If ver.Length = 1 Then Return Date.MaxValue 'Activation code doesn't contain version, version doesn't check expiration date
			Dim rdate As String
			If ver.Length = 3 Then
				rdate = ver(1)
			ElseIf ver(0).Length = 8 Then
				rdate = ver(0)
			Else
				Return Date.MaxValue
			End If
			Dim expiration As Date
			If Date.TryParseExact(rdate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, expiration) Then Return expiration Else Return Date.MaxValue
		End Function
	End Class

End Namespace
