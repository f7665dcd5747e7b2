' Reads and rewrites fields of semicolon-separated key=value connection strings with plain string
' searches instead of a full parser. Two lookup styles are used side by side. GetTerm finds a key
' anywhere in the string and unwraps quotes or braces. ContainsTerm accepts a key only at the
' start or right after a semicolon and returns the raw text up to the next semicolon. Server,
' Database and FileName check marker substrings to choose which key to read, and the Change and
' Remove functions splice text in place and return a new string.
Imports System.Globalization
Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices

Namespace Data.DbCore
''' <summary>
''' Holds only shared functions; the private constructor keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DbConnectionStrings
	Private Sub New()
	End Sub

	''' <summary>
	''' Tries each term in order and returns the first non-empty value GetTerm finds. A term that is
	''' absent or has an empty value falls through to the next one, and Nothing comes back when none
	''' match.
	''' </summary>
	Friend Shared Function GetStringValue(ByVal connectionString As String, ByVal ParamArray terms As String()) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		For Each Term In terms
			Dim v = GetTerm(connectionString, Term)
			If Not String.IsNullOrEmpty(v) Then Return v
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Parses the first non-empty value among terms with invariant culture. AllowDecimalPoint lets
	''' "30.0" parse to 30, but "30.5" has a fraction an Int32 cannot hold and yields Nothing. A
	''' sign is also rejected, since only the decimal point is allowed.
	''' </summary>
	Friend Shared Function GetNullableInteger(ByVal connectionString As String, ByVal ParamArray terms As String()) As Integer?
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim s = GetStringValue(connectionString, terms)
		If String.IsNullOrEmpty(s) Then Return Nothing
		Dim n As Integer
		If Int32.TryParse(s, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, n) Then Return New Integer?(n)
		Return Nothing
	End Function

	''' <summary>
	''' Unlike GetStringValue, the first term with any non-empty value decides the result. TRUE or
	''' YES in any case gives True, and any other value gives False without trying the later terms.
	''' </summary>
	Friend Shared Function GetBooleanValue(ByVal connectionString As String, ByVal terms As IList(Of String)) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return False
		For Each Term In terms
			Dim v = GetTerm(connectionString, Term)
			If Not String.IsNullOrEmpty(v) Then
				Select Case v.ToUpper()
					Case "TRUE", "YES" : Return True
				End Select
				Return False
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Finds the first case-insensitive occurrence of name anywhere in s, not only at a key
	''' boundary, so name should include its "=". An empty s gives Nothing and an absent name gives
	''' String.Empty. For example, "Data Source={a;b};x=1" with "Data Source=" yields "a;b" because
	''' the brace case reads up to the closing brace and skips the semicolon.
	''' </summary>
	<DebuggerStepThrough()> _
	Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String
		If String.IsNullOrEmpty(s) Then Return Nothing
		Dim Start = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
		If Start < 0 Then Return String.Empty
		s = s.Substring(Start + name.Length).Trim()
		If String.IsNullOrEmpty(s) Then Return String.Empty
		Select Case s.Substring(0, 1)
			Case """"
				' A quote with no closing quote after it gives String.Empty rather than the rest
				' of the string.
				If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then Return String.Empty
				s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()
			Case "{"
				If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then Return String.Empty
				s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()
			Case Else
				' An unquoted value runs to the next semicolon, or to the end when there is none.
				If s.IndexOf(";"c) >= 0 Then s = s.Substring(0, s.IndexOf(";"c)).Trim()
		End Select
		' Strips a single trailing quote, for example from Server=abc", and trims again.
		If s.EndsWith("""", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim()
		Return s
	End Function

	''' <summary>
	''' Returns String.Empty rather than Nothing when the key is absent, because GetTerm does.
	''' </summary>
	Friend Shared Function DataSource(ByVal connectionString As String) As String
		Return GetTerm(connectionString, "Data Source=")
	End Function

	''' <summary>
	''' Picks the host key by checking markers in order, and the first matching branch wins even
	''' when later keys are also present. The branches that call ContainsTerm with v need no body,
	''' since that call fills v by reference. With no match at all, Nothing is returned.
	''' </summary>
	Friend Shared Function Server(ByVal connectionString As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim v As String = Nothing
		' The driver-name test uses > 0, so the marker must not sit at index 0; combined with
		' Driver= it sends the lookup to Hostname=.
		If connectionString.IndexOf("IBM DB2 ODBC", StringComparison.OrdinalIgnoreCase) > 0 AndAlso connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
			v = GetTerm(connectionString, "Hostname=")
		ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
			v = GetTerm(connectionString, "Server=")
		ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 AndAlso ContainsTerm(connectionString, "Provider=") Then
			v = GetTerm(connectionString, "Location=")
		ElseIf connectionString.IndexOf("(DESCRIPTION=(ADDRESS_LIST=", StringComparison.OrdinalIgnoreCase) >= 0 Then
			' A parenthesized address descriptor has no flat host key, so host, port and service
			' are assembled from its nested pairs.
			v = OracleServer(connectionString)
		ElseIf ContainsTerm(connectionString, "Server=", v) Then
		ElseIf ContainsTerm(connectionString, "Data Source=", v) Then
		ElseIf ContainsTerm(connectionString, "Account=") Then
			' Account= alone is not a host name, so SnowflakeServer builds one from it.
			v = SnowflakeServer(connectionString)
		ElseIf ContainsTerm(connectionString, "Host=", v) Then
		End If
		Return v
	End Function

	''' <summary>
	''' Prefers an explicit Host= value. Otherwise it takes Account= and appends the service domain
	''' unless the value already ends with it, so Account=abc gives abc.snowflakecomputing.com.
	''' </summary>
	Private Shared Function SnowflakeServer(ByVal connectionString As String) As String
		Dim Account = GetTerm(connectionString, "Host=")
		If Not String.IsNullOrEmpty(Account) Then Return Account
		Dim Host = GetTerm(connectionString, "Account=")
		If String.IsNullOrEmpty(Host) Then Return Nothing
		Dim s = ".snowflakecomputing.com"
		If Not Host.EndsWith(s, StringComparison.OrdinalIgnoreCase) Then Host = Host & s
		Return Host
	End Function

	''' <summary>
	''' Builds host:port/service, or host/service when the port is exactly "1521". For example,
	''' HOST=h)(PORT=1600) with SERVICE_NAME=s) gives "h:1600/s". A missing key contributes
	''' String.Empty while the separators stay.
	''' </summary>
	Private Shared Function OracleServer(ByVal connectionString As String) As String
		Dim Server = GetOracleTerm(connectionString, "HOST=")
		Dim Port = GetOracleTerm(connectionString, "PORT=")
		Dim ServiceName = GetOracleTerm(connectionString, "SERVICE_NAME=")
		If String.Equals(Port, "1521") Then Return Server & "/" & ServiceName
		Return Server & ":" & Port & "/" & ServiceName
	End Function

	''' <summary>
	''' Inside a descriptor, GetTerm returns text up to a semicolon, which includes the closing
	''' parentheses and any following pairs; cutting at the first ")" leaves only the value.
	''' </summary>
	<DebuggerStepThrough()>
	Private Shared Function GetOracleTerm(ByVal s As String, ByVal name As String) As String
		Dim Value = GetTerm(s, name)
		If Not Value.IndexOf(")"c) < 0 Then Value = Value.Substring(0, Value.IndexOf(")"c))
		Return Value
	End Function

	''' <summary>
	''' Driver or DSN strings use Database=, and a string with the provider marker past index 0 uses
	''' Data Source=. Otherwise the first of Database=, Initial Catalog= and Db= found at a key
	''' boundary wins, and Nothing comes back when none is present.
	''' </summary>
	Friend Shared Function Database(ByVal connectionString As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim s As String = Nothing
		If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
			s = GetTerm(connectionString, "Database=")
		ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then
			s = GetTerm(connectionString, "Data Source=")
		ElseIf ContainsTerm(connectionString, "Database=", s) Then
		ElseIf ContainsTerm(connectionString, "Initial Catalog=", s) Then
		ElseIf ContainsTerm(connectionString, "Db=", s) Then
		End If
		Return s
	End Function

	''' <summary>
	''' Chooses the key with the same markers as Database, then Database=, then db=, and falls back
	''' to Initial Catalog=. addNew is True throughout, so a missing or empty key is appended
	''' instead of being ignored.
	''' </summary>
	Friend Shared Function ChangeDatabase(ByVal connectionString As String, ByVal newDatabase As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim s As String
		If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
			s = ChangeTermValue(connectionString, "Database=", newDatabase, True)
		ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then
			s = ChangeTermValue(connectionString, "Data Source=", newDatabase, True)
		ElseIf ContainsTerm(connectionString, "Database=") Then
			s = ChangeTermValue(connectionString, "Database=", newDatabase, True)
		ElseIf ContainsTerm(connectionString, "db=") Then
			s = ChangeTermValue(connectionString, "db=", newDatabase, True)
		Else
			s = ChangeTermValue(connectionString, "Initial Catalog=", newDatabase, True)
		End If
		Return s
	End Function

	Friend Shared Function FileName(ByVal connectionString As String) As String
		Return FileName(connectionString, Nothing)
	End Function

	''' <summary>
	''' fileNameTerm works both ways. When it is given, only that key is read. When it is empty, a
	''' key is chosen by marker substrings and written back to the caller. Values come raw from
	''' ContainsTerm, so one surrounding pair of quotes or square brackets is stripped at the end.
	''' </summary>
	Friend Shared Function FileName(ByVal connectionString As String, ByRef fileNameTerm As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim Value As String = Nothing

		If Not String.IsNullOrEmpty(fileNameTerm) Then
			If Not ContainsTerm(connectionString, fileNameTerm, Value) Then Return Nothing
		ElseIf connectionString.IndexOf("Microsoft.Jet.OLEDB.4.0", StringComparison.OrdinalIgnoreCase) > 0 OrElse connectionString.IndexOf("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 OrElse connectionString.IndexOf("VFPOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
			For Each FNTerm In {"Data Source="}
				If Not ContainsTerm(connectionString, FNTerm, Value) Then Continue For
				fileNameTerm = FNTerm
				Exit For
			Next FNTerm
		ElseIf connectionString.IndexOf("*.dbf", StringComparison.OrdinalIgnoreCase) > 0 OrElse connectionString.IndexOf("*.xls", StringComparison.OrdinalIgnoreCase) > 0 OrElse connectionString.IndexOf("*.csv", StringComparison.OrdinalIgnoreCase) > 0 Then
			For Each fnTerm In {"dbq="}
				If Not ContainsTerm(connectionString, fnTerm, Value) Then Continue For
				fileNameTerm = fnTerm
				Exit For
			Next fnTerm
		Else
			For Each FnTerm In {"Initial File Name=", "AttachDbFileName="}
				If Not ContainsTerm(connectionString, FnTerm, Value) Then Continue For
				fileNameTerm = FNTerm
				' A key that is present but empty ends the search and returns the empty value.
				If String.IsNullOrEmpty(Value) Then Return Value
				Exit For
			Next FnTerm
			' Data Source= is tried only when neither file key is present at all and a .sdf or .db
			' mention appears past index 0.
			If (Value Is Nothing) AndAlso (connectionString.IndexOf(".sdf", StringComparison.OrdinalIgnoreCase) > 0 OrElse connectionString.IndexOf(".db", StringComparison.OrdinalIgnoreCase) > 0) Then
				For Each FNTerm In {"Data Source="}
					If Not ContainsTerm(connectionString, FNTerm, Value) Then Continue For
					fileNameTerm = FNTerm
					Exit For
				Next FNTerm
			End If
		End If
		If Not String.IsNullOrEmpty(Value) Then
			' For example, a raw value of "C:\a.mdb" including its quotes becomes C:\a.mdb.
			If Value(0) = ControlChars.Quote AndAlso Value(Value.Length - 1) = ControlChars.Quote Then
				Value = Value.Substring(1, Value.Length - 2)
			ElseIf Value(0) = "["c AndAlso Value(Value.Length - 1) = "]"c Then
				Value = Value.Substring(1, Value.Length - 2)
			End If
		End If
		Return Value
	End Function

	''' <summary>
	''' Returns the first user key present at a key boundary, even when its value is empty. The
	''' value is raw, so quotes and spaces are kept.
	''' </summary>
	Friend Shared Function UserName(ByVal connectionString As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim v As String = Nothing
		For Each s In {"UID=", "USER ID=", "USERID=", "USERNAME=", "USER=", "UIC="}
			If ContainsTerm(connectionString, s, v) Then Return v
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Rewrites the first user key present. addNew is False, so a string with none of these keys
	''' comes back unchanged. An empty current value is also left as is, because ChangeTermValue
	''' replaces only non-empty values.
	''' </summary>
	Friend Shared Function ChangeUserName(ByVal connectionString As String, ByVal newUserName As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		For Each s In {"UID=", "USER ID=", "USERID=", "USERNAME=", "USER=", "UIC="}
			If ContainsTerm(connectionString, s) Then Return ChangeTermValue(connectionString, s, newUserName, False)
		Next
		Return connectionString
	End Function

	Friend Shared Function Password(ByVal connectionString As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim v As String = Nothing
		For Each s In {"PWD=", "PASSWORD="}
			If ContainsTerm(connectionString, s, v) Then Return v
		Next
		Return Nothing
	End Function

	Friend Shared Function ChangePassword(ByVal connectionString As String, ByVal newPassword As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		For Each s In {"PWD=", "PASSWORD="}
			If ContainsTerm(connectionString, s) Then Return ChangeTermValue(connectionString, s, newPassword, False)
		Next
		Return connectionString
	End Function

	''' <summary>
	''' Matches case-insensitively only at the start or right after a semicolon, so a space after
	''' the semicolon defeats the match and a key embedded in a longer key is not found.
	''' </summary>
	Friend Shared Function ContainsTerm(ByVal connectionString As String, ByVal term As String) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return False
		Return connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) OrElse connectionString.IndexOf(";" & term, StringComparison.OrdinalIgnoreCase) >= 0
	End Function

	''' <summary>
	''' Uses the same boundary rule but also returns the value, untrimmed. For example,
	''' "a=1;Server=x;b=2" with Server= finds Start 3, steps past the semicolon to 4, adds 7 to
	''' reach 11, and the semicolon at 12 gives "x".
	''' </summary>
	Friend Shared Function ContainsTerm(ByVal connectionString As String, ByVal term As String, ByRef value As String) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return False
		Dim Start = If(connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase), 0, connectionString.IndexOf(";" & term, StringComparison.OrdinalIgnoreCase))
		If Start < 0 Then Return False
		' The search begins before Start skips the leading semicolon, and that position is still
		' inside the key, so the semicolon it finds ends this pair.
		Dim Term_p As Integer = connectionString.IndexOf(";"c, Start + term.Length)
		If connectionString.Chars(Start) = ";" Then Start += 1
		Start += term.Length
		If Term_p < 0 Then
			value = connectionString.Substring(Start)
		Else
			value = connectionString.Substring(Start, Term_p - Start)
		End If
		Return True
	End Function

	''' <summary>
	''' Takes the value from GetTerm, then looks for term immediately followed by that value to find
	''' where to splice. When the stored text differs from the value GetTerm returned, for instance
	''' because of quotes or a space after "=", that lookup fails and the input is returned
	''' unchanged.
	''' </summary>
	Friend Shared Function ChangeTermValue(ByVal connectionString As String, ByVal term As String, ByVal newValue As String, ByVal addNew As Boolean) As String
		' With addNew set, an empty input becomes just term & newValue.
		If String.IsNullOrEmpty(connectionString) Then Return If(addNew, term & newValue, Nothing)
		If String.IsNullOrEmpty(term) Then Return connectionString
		Dim v = GetTerm(connectionString, term)
		If Not String.IsNullOrEmpty(v) Then
			Dim Index = connectionString.IndexOf(term & v, StringComparison.OrdinalIgnoreCase)
			If Index < 0 Then Return connectionString
			' A value that ends the string is cut off and replaced. For example, "Server=a;Db=x"
			' with Db= and "y" has Index 9, 9+3+1 = 13 equals the length, and the result is
			' "Server=a;Db=y".
			If Index + term.Length + v.Length = connectionString.Length Then
				Return connectionString.Substring(0, Index + term.Length) & newValue
			Else
				Return connectionString.Remove(Index + term.Length, v.Length).Insert(Index + term.Length, newValue)
			End If
		ElseIf addNew Then
			' A missing or empty value is added as a new pair after a semicolon.
			Return connectionString & ";" & term & newValue
		Else
			Return connectionString
		End If
	End Function

	''' <summary>
	''' term is passed without its "=". A match at the start ignores case, but the search after a
	''' semicolon is a case-sensitive culture-aware IndexOf. For example, removing b from
	''' "a=1;b=2;c=3" finds 3, ends at 7, and removes ";b=2". Removing the only pair returns
	''' Nothing.
	''' </summary>
	Friend Shared Function RemoveTerm(ByVal connectionString As String, ByVal term As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return Nothing
		Dim StartIndex = If(connectionString.StartsWith(term & "=", StringComparison.OrdinalIgnoreCase), 0, connectionString.IndexOf(";" & term & "="))
		If StartIndex < 0 Then Return connectionString
		Dim EndIndex = connectionString.IndexOf(";"c, StartIndex + term.Length)
		If EndIndex < 0 Then
			If StartIndex = 0 Then Return Nothing
			Return connectionString.Substring(0, StartIndex)
		Else
			If StartIndex = 0 Then Return connectionString.Substring(EndIndex + 1)
			Return connectionString.Remove(StartIndex, EndIndex - StartIndex)
		End If
	End Function

	''' <summary>
	''' An empty string counts as integrated security. Otherwise the first of the two keys present
	''' decides, and when neither key is present the result is False.
	''' </summary>
	Friend Shared Function IntergatedSecurity(ByVal connectionString As String) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return True
		Dim s As String = Nothing
		For Each Term In {"Integrated Security=", "Trusted_Connection="}
			If ContainsTerm(connectionString, Term, s) Then Return GetBooleanValue(s)
		Next
		Return False
	End Function

	''' <summary>
	''' Returns True only when an Encrypt= pair at a key boundary holds a truthy value.
	''' </summary>
	Friend Shared Function Encrypt(ByVal connectionString As String) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return False
		Dim s As String = Nothing
		For Each Term In {"Encrypt="}
			If ContainsTerm(connectionString, Term, s) Then Return GetBooleanValue(s)
		Next
		Return False
	End Function

	''' <summary>
	''' Returns True only when a TrustServerCertificate= pair at a key boundary holds a truthy
	''' value.
	''' </summary>
	Friend Shared Function Trust(ByVal connectionString As String) As Boolean
		If String.IsNullOrEmpty(connectionString) Then Return False
		Dim s As String = Nothing
		For Each Term In {"TrustServerCertificate="}
			If ContainsTerm(connectionString, Term, s) Then Return GetBooleanValue(s)
		Next
		Return False
	End Function

	''' <summary>
	''' Unlike the list overload, it also accepts SSPI. Values come raw from ContainsTerm, so
	''' surrounding spaces or quotes make them False.
	''' </summary>
	Friend Shared Function GetBooleanValue(ByVal value As String) As Boolean
		If Not String.IsNullOrEmpty(value) Then
			Select Case value.ToUpper()
				Case "TRUE", "YES", "SSPI" : Return True
			End Select
			Return False
		End If
		Return False
	End Function

	''' <summary>
	''' Both lookups match the key anywhere in the string and give String.Empty when it is absent.
	''' </summary>
	Friend Shared Function CodePage(ByVal connectionString As String) As String
		Return GetTerm(connectionString, "CodePage=")
	End Function

	Friend Shared Function Port(ByVal connectionString As String) As String
		Return GetTerm(connectionString, "Port=")
	End Function

	''' <summary>
	''' Puts port after the host but before any instance suffix and replaces an existing port. For
	''' example, ("srv\inst", "1433", ",") gives "srv,1433\inst" and ("srv,1500", "1433", ",") gives
	''' "srv,1433". Separators count only past index 0, and an empty server gives just delimiter
	''' &amp; port.
	''' </summary>
	Friend Shared Function AddPort(ByVal server As String, ByVal port As String, ByVal delimiter As String) As String
		If String.IsNullOrEmpty(server) Then Return delimiter & port
		Dim InstanceName As String
		If server.IndexOf("/"c) > 0 Then
			InstanceName = server.Substring(server.IndexOf("/"c))
			server = server.Substring(0, server.IndexOf("/"c))
		ElseIf server.IndexOf("\"c) > 0 Then
			InstanceName = server.Substring(server.IndexOf("\"c))
			server = server.Substring(0, server.IndexOf("\"c))
		Else
			InstanceName = String.Empty
		End If
		If server.IndexOf(delimiter, StringComparison.Ordinal) > 0 Then server = server.Substring(0, server.IndexOf(delimiter, StringComparison.Ordinal))
		Return server & delimiter & port & InstanceName
	End Function

	''' <summary>
	''' Expands only the first %NAME% pair. A lone %, or a variable that is unset or empty, leaves
	''' the string untouched. For example, with DATADIR set to C:\d, Data Source=%DATADIR%\a.db
	''' becomes Data Source=C:\d\a.db.
	''' </summary>
	Friend Shared Function ExpandConnectionString(ByVal connectionString As String) As String
		If String.IsNullOrEmpty(connectionString) Then Return connectionString
		Dim EnvVarStart = connectionString.IndexOf("%"c)
		If EnvVarStart < 0 Then Return connectionString
		Dim EnvVarEnd = connectionString.IndexOf("%"c, EnvVarStart + 1)
		If EnvVarEnd < 0 Then Return connectionString
		Dim VarName = connectionString.Substring(EnvVarStart + 1, EnvVarEnd - EnvVarStart - 1)
		Dim VarValue = Environment.GetEnvironmentVariable(VarName)
		If String.IsNullOrEmpty(VarValue) Then Return connectionString
		Return connectionString.Remove(EnvVarStart, EnvVarEnd - EnvVarStart + 1).Insert(EnvVarStart, VarValue)
	End Function

	''' <summary>
	''' Passing term by reference into FileName lets an empty term be filled with the key that was
	''' found, and ChangeTermValue then rewrites that key. The function returns False with no change
	''' when the value already names an existing file at a path with a directory part. Otherwise the
	''' value is resolved against workbookDirectory; an empty or "." value is replaced by
	''' workbookFileName first. Any exception is swallowed and reported as False.
	''' </summary>
	Friend Shared Function IsExpandedFileConnectionString(ByVal term As String, ByRef connectionString As String, ByVal workbookDirectory As String, ByVal workbookFileName As String) As Boolean
		Dim FileName = DbConnectionStrings.FileName(connectionString, term)
		Try
			If Not String.IsNullOrEmpty(Path.GetDirectoryName(FileName)) AndAlso Not FileName = "." AndAlso File.Exists(FileName) Then Return False
			Dim WorkbookFile As String = FileName
			If Not String.IsNullOrEmpty(workbookFileName) AndAlso (FileName = "." OrElse String.IsNullOrEmpty(FileName)) Then WorkbookFile = workbookFileName
			' A drive-only directory such as "D:" gets a backslash so that Path.Combine yields
			' D:\name rather than a drive-relative path.
			If Not String.IsNullOrEmpty(workbookDirectory) AndAlso workbookDirectory.Chars(workbookDirectory.Length - 1) = ":" Then workbookDirectory &= "\"
			WorkbookFile = Path.Combine(workbookDirectory, WorkbookFile)
			If File.Exists(WorkbookFile) Then
				connectionString = DbConnectionStrings.ChangeTermValue(connectionString, term, WorkbookFile, True)
				Return True
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function

	''' <summary>
	''' An empty or "." folder value becomes workbookDirectory plus a backslash, and the key is
	''' appended when absent; any other value is left alone and False is returned.
	''' </summary>
	Friend Shared Function IsExpandedFolderConnectionString(ByVal term As String, ByRef connectionString As String, ByVal workbookDirectory As String) As Boolean
		Dim FolderName As String = DbConnectionStrings.FileName(connectionString, term)
		If String.IsNullOrEmpty(FolderName) OrElse FolderName = "." Then
			FolderName = workbookDirectory & "\"
			connectionString = DbConnectionStrings.ChangeTermValue(connectionString, term, FolderName, True)
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' A string starting with Provider= or Driver= is kept whole and mapped to the OLE DB or ODBC
	''' provider. Otherwise the text before the first semicolon is the provider, with OLEDB and ODBC
	''' mapped and other names kept, so "ODBC;DSN=x" gives System.Data.Odbc and "DSN=x". With no
	''' semicolon, or one only at the end, both outputs stay untouched.
	''' </summary>
	Friend Shared Sub ParseExcelConnectionString(ByVal excelConnectionString As String, ByRef providerName As String, ByRef connectionString As String)
		If String.IsNullOrEmpty(excelConnectionString) Then Return
		If excelConnectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
			providerName = "System.Data.OleDb"
			connectionString = excelConnectionString
		ElseIf excelConnectionString.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
			providerName = "System.Data.Odbc"
			connectionString = excelConnectionString
		Else
			Dim i = excelConnectionString.IndexOf(";"c)
			If i < 0 OrElse i = excelConnectionString.Length - 1 Then Return
			providerName = excelConnectionString.Substring(0, i)
			connectionString = excelConnectionString.Substring(i + 1)
			Select Case providerName.ToUpperInvariant()
				Case "OLEDB" : providerName = "System.Data.OleDb"
				Case "ODBC" : providerName = "System.Data.Odbc"
			End Select
		End If
	End Sub
End Class
End Namespace
