' Prepares and repairs ADO.NET connection strings, creates provider connections and commands, and
' formats database errors and command text for messages. CreateDbConnection gets a provider
' factory, expands environment variables, adds a timeout keyword, then adds provider-specific
' keywords; if the provider rejects that enriched string, it falls back to the expanded one. The
' Correct… methods edit an existing connection's string after a failure and return True when they
' changed it. FetchRefCursor and IsReadRefcursor turn a single-value PostgreSQL reader that holds
' a cursor name into a FETCH query. The shared state is the ReadCommitted failure cache and the
' cached IANA time zone.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text

Namespace Data.DbCore
	Friend NotInheritable Class DbConnectHelper
		''' <summary>
		''' Holds connection strings, compared exactly, whose BeginTransaction(ReadCommitted) has
		''' failed, so SetTransaction goes straight to the default isolation level for them; nothing
		''' in this class removes entries.
		''' </summary>
		Private Shared ReadOnly ConnectionStringsWithoutReadCommitted As New HashSet(Of String)

		''' <summary>
		''' All members are Shared, so the private constructor only stops instances being created.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' IsAzureDatabase looks for these host suffixes anywhere in a connection string.
		''' </summary>
		Friend Shared ReadOnly AzureDatabaseEndPoints As String() = {".database.windows.net", ".database.chinacloudapi.cn", ".database.cloudapi.de", ".database.usgovcloudapi.net"}

		''' <summary>
		''' Appends provider-specific keywords only when their keyword text is not already present,
		''' so values the user set win; the ODBC branch picks rules by the driver name found in the
		''' string. Environment variables are expanded last.
		''' </summary>
		Friend Shared Function PrepareConnectionString(providerName As String, connectionString As String) As String
			' Turns Nothing into an empty string so the IndexOf checks below cannot throw;
			' AddConnectionStringValue then returns just the added term.
			If String.IsNullOrEmpty(connectionString) Then connectionString = String.Empty

			Select Case providerName
				Case "System.Data.SQLite"
					If connectionString.IndexOf("Fail If Missing=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "Fail If Missing=true")
					If connectionString.IndexOf("Foreign Keys=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "Foreign Keys=true")
				Case "MySqlConnector"
					If connectionString.IndexOf("AllowZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 AndAlso connectionString.IndexOf("ConvertZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "AllowZeroDateTime=True")
				Case "MySql.Data.MySqlClient"
					If connectionString.IndexOf("CharacterSet=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "CharacterSet=utf8mb4")
					If connectionString.IndexOf("CheckParameters=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "CheckParameters=false")
					If connectionString.IndexOf("AllowUserVariables=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "AllowUserVariables=true")
					If connectionString.IndexOf("AllowZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 AndAlso connectionString.IndexOf("ConvertZeroDateTime", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "AllowZeroDateTime=True")
				Case "System.Data.Odbc"
					' In a 32-bit process an "(x64)" driver name is swapped for the plain name,
					' e.g. "Unicode(x64)" becomes "Unicode", because the process cannot load the
					' 64-bit variant.
					If connectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) >= 0 Then
						If connectionString.IndexOf("(x64)", StringComparison.Ordinal) > 0 AndAlso Environment.Is64BitProcess = False Then
							connectionString = connectionString.Replace("Unicode(x64)", "Unicode").Replace("ANSI(x64)", "ANSI")
						End If

					ElseIf connectionString.IndexOf("MySql", StringComparison.OrdinalIgnoreCase) >= 0 Then
						' The option value is a fixed number added as is when no Option= term
						' exists.
						If connectionString.IndexOf("Option=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "Option=67108864")

					ElseIf connectionString.IndexOf("IBM DB2", StringComparison.Ordinal) >= 0 Then
						If connectionString.IndexOf("PATCH2=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "PATCH2=15")

					ElseIf connectionString.IndexOf("SQLite3", StringComparison.Ordinal) >= 0 Then
						If connectionString.IndexOf("FKSupport=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "FKSupport=true")
					End If
				Case "System.Data.OleDb"
					If connectionString.IndexOf("OraOLEDB.Oracle", StringComparison.OrdinalIgnoreCase) >= 0 Then
						' The flag goes inside the Extended Properties value rather than as a
						' top-level term; this check is case-sensitive, unlike the others.
						If connectionString.IndexOf("PLSQLRSet") < 0 Then connectionString = AddExtendedPropertiesValue(connectionString, "PLSQLRSet=true")
					End If
				' This provider takes the string unchanged.
				Case "NuoDb.Data.Client"
				Case "System.Data.SqlServerCe.4.0"
					If connectionString.IndexOf("Max Database Size=", StringComparison.OrdinalIgnoreCase) < 0 Then connectionString = AddConnectionStringValue(connectionString, "Max Database Size=4091")
			End Select

			Return ExpandEnvironmentVariables(connectionString)
		End Function

		''' <summary>
		''' Adds the provider's timeout keyword with the given seconds unless a timeout term is
		''' already present; zero or negative timeouts, such as the -1 from the short
		''' CreateDbConnection overload, return the input unchanged. Example: Npgsql, "Host=h", 30
		''' gives "Host=h;Timeout=30".
		''' </summary>
		Friend Shared Function PrepareConnectionStringTimeout(providerName As String, connectionString As String, connectionTimeout As Integer) As String
			Dim result = connectionString
			If connectionTimeout <= 0 Then Return connectionString

			Dim timeoutTerm As String

			Select Case providerName
				Case "System.Data.Odbc"
					' ODBC accepts either spelling as already present, and appends "Connect
					' Timeout=" only when neither is found.
					If result.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) < 0 AndAlso result.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) < 0 Then result = $"{result};{"Connect Timeout="}{connectionTimeout}"
					Return result
				Case "System.Data.OleDb"
					' OleDb Oracle providers take "Connect Timeout=", while other OleDb providers
					' take "Connection Timeout=".
					If result.IndexOf("Oracle", StringComparison.OrdinalIgnoreCase) >= 0 Then
						timeoutTerm = "Connect Timeout="
					Else
						timeoutTerm = "Connection Timeout="
					End If
				Case "Npgsql"
					timeoutTerm = "Timeout="
				Case "IBM.Data.DB2"
					timeoutTerm = "ConnectTimeout="
				' SQL Server Compact strings are returned without a timeout term.
				Case "System.Data.SqlServerCe"
					Return connectionString
				Case Else
					timeoutTerm = "Connection Timeout="
			End Select

			' A semicolon is always inserted before the new term, whether or not the string
			' already ends with one.
			If timeoutTerm IsNot Nothing AndAlso result.IndexOf(timeoutTerm, StringComparison.OrdinalIgnoreCase) < 0 Then result = $"{result};{timeoutTerm}{connectionTimeout}"
			Return result
		End Function

		''' <summary>
		''' Joins a "key=value" term with exactly one separator: "A=1" plus "B=2" gives "A=1;B=2",
		''' "A=1;" gives "A=1;B=2", and an empty string gives "B=2".
		''' </summary>
		Friend Shared Function AddConnectionStringValue(connectionString As String, value As String) As String
			If String.IsNullOrEmpty(connectionString) Then Return value
			If connectionString.Chars(connectionString.Length - 1) = ";"c Then Return connectionString & value
			Return connectionString & ";" & value
		End Function

		''' <summary>
		''' Puts value first inside a quoted Extended Properties value, creating the term if needed.
		''' Example: «Extended Properties="X=1"» with "Y=2" becomes «Extended Properties="Y=2;X=1"».
		''' </summary>
		Friend Shared Function AddExtendedPropertiesValue(connectionString As String, value As String) As String
			If String.IsNullOrEmpty(connectionString) Then Return "Extended Properties=""" & value & """"
			Dim index = connectionString.IndexOf("Extended Properties=", StringComparison.OrdinalIgnoreCase)
			If index < 0 Then Return AddConnectionStringValue(connectionString, "Extended Properties=""" & value & """")
			' Handles the keyword at the very end of the string with no value yet.
			If index + "Extended Properties=".Length = connectionString.Length Then Return connectionString & """" & value & """"
			If connectionString.Chars(index + "Extended Properties=".Length) = """"c Then Return connectionString.Insert(index + "Extended Properties=".Length + 1, value & ";")

			' For an unquoted value such as "Extended Properties=X=1;User=u", the value's end is
			' found at the next semicolon.
			Dim iSemicolon = connectionString.IndexOf(";"c, index + "Extended Properties=".Length)
			' When the unquoted value runs to the end, the closing quote is appended after it.
			If iSemicolon < 0 Then Return connectionString.Insert(index + "Extended Properties=".Length, """" & value & ";") & """"

			' The closing quote is inserted at the later position first, so the earlier index
			' stays valid for the opening insert; the example gives «Extended
			' Properties="Y=2;X=1";User=u».
			Return connectionString.Insert(iSemicolon, """").Insert(index + "Extended Properties=".Length, """" & value & ";")
		End Function

		''' <summary>
		''' Expands only the first %NAME% pair. If the variable is unset or empty, or no closing %
		''' exists, the string comes back unchanged. Example: "Data Source=%DBDIR%\a.db" with
		''' DBDIR=C:\d gives "Data Source=C:\d\a.db".
		''' </summary>
		Friend Shared Function ExpandEnvironmentVariables(value As String) As String
			If String.IsNullOrEmpty(value) Then Return value

			Dim iStart = value.IndexOf("%"c)
			If iStart < 0 Then Return value

			Dim iEnd = value.IndexOf("%"c, iStart + 1)
			If iEnd < 0 Then Return value

			Dim variableName = value.Substring(iStart + 1, iEnd - iStart - 1)
			Dim expandedValue = Environment.GetEnvironmentVariable(variableName)
			If String.IsNullOrEmpty(expandedValue) Then Return value

			' Removes the whole %NAME% span, including both percent signs, and puts the value in
			' its place.
			Return value.Remove(iStart, iEnd - iStart + 1).Insert(iStart, expandedValue)
		End Function

		''' <summary>
		''' Deletes the term from its start through its trailing semicolon: "A=1;B=2" without "A="
		''' gives "B=2". When the term is last, the string is cut one character before it to drop
		''' the preceding separator: "A=1;B=2" without "B=" gives "A=1".
		''' </summary>
		Friend Shared Function RemoveConnectionStringTerm(s As String, term As String) As String
			Dim i = s.IndexOf(term, StringComparison.OrdinalIgnoreCase)
			If i < 0 Then Return s

			Dim j = s.IndexOf(";"c, i)
			If j < 0 Then Return s.Substring(0, If(i = 0, 0, i - 1))

			Return s.Remove(i, j - i + 1)
		End Function

		''' <summary>
		''' Passes a timeout of -1, so no timeout term is added; the message and status are thrown
		''' away.
		''' </summary>
		Friend Shared Function CreateDbConnection(providerName As String, connectionString As String) As DbConnection
			Dim message As String = Nothing, status = DbExecuteStatus.Ok
			Return CreateDbConnection(providerName, connectionString, -1, message, status)
		End Function

		''' <summary>
		''' Returns a connection with its ConnectionString set and status Ok, or Nothing with a
		''' status and usually a message. The exception is a Nothing connectionString: the created
		''' connection is returned without a string and with status BadConnectionString.
		''' </summary>
		Friend Shared Function CreateDbConnection(providerName As String, connectionString As String, connectionTimeout As Integer, ByRef message As String, ByRef status As DbExecuteStatus) As DbConnection
			message = Nothing
			Dim factory As DbProviderFactory
			Try
				factory = DynamicAssemblyLoader.GetFactory(providerName, message)
				If factory Is Nothing Then
					' A missing MySql.Data provider falls back to MySqlConnector. providerName is
					' switched so the connection string gets MySqlConnector's rules; the message
					' from the first lookup is kept.
					If String.Equals(providerName, "MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) Then
						Dim dummy As String = Nothing
						factory = DynamicAssemblyLoader.GetFactory("MySqlConnector", dummy)
						If factory Is Nothing Then
							status = DbExecuteStatus.ProviderNotInstalled
							Return Nothing
						End If
						providerName = "MySqlConnector"
					Else
						status = DbExecuteStatus.ProviderNotInstalled
						Return Nothing
					End If
				End If
			Catch ex As Exception
				message = ex.Message
				status = DbExecuteStatus.ProviderNotInstalled
				Return Nothing
			End Try

			Dim connection As DbConnection = Nothing
			Try
				connection = factory.CreateConnection
				If connection Is Nothing Then
					message = "CreateDbConnection: Connection is Nothing"
					status = DbExecuteStatus.ProviderNotInstalled
					Return connection
				End If

				If connectionString Is Nothing Then
					message = "CreateDbConnection: ConnectionString is Nothing"
					status = DbExecuteStatus.BadConnectionString
					Return connection
				End If

				' Variables are expanded before the timeout check, so a timeout term that sits
				' inside a variable's value is seen; PrepareConnectionString expands again and
				' finds nothing left.
				connectionString = ExpandEnvironmentVariables(connectionString)
				Dim connectionStringTimeout = PrepareConnectionStringTimeout(providerName, connectionString, connectionTimeout)
				connectionStringTimeout = PrepareConnectionString(providerName, connectionStringTimeout)

				' If the provider rejects the enriched string, both exception types are swallowed
				' and the code falls through to the plain expanded string below.
				Try
					connection.ConnectionString = connectionStringTimeout
					status = DbExecuteStatus.Ok
					Return connection
				Catch ex As DbException
				Catch ex As ArgumentException
				End Try

				' If this fallback is also rejected, the outer handlers record the message, the
				' connection is disposed and Nothing is returned with BadConnectionString.
				connection.ConnectionString = connectionString
				status = DbExecuteStatus.Ok
				Return connection
			Catch ex As DbException
				message = $"CreateDbConnection: {ex.Message}"
			Catch ex As ArgumentException
				message = $"CreateDbConnection: {ex.Message}"
			End Try

			connection?.Dispose()
			status = DbExecuteStatus.BadConnectionString
			Return Nothing
		End Function

		''' <summary>
		''' Does nothing on an open connection. ODBC takes the timeout through its ConnectionTimeout
		''' property; other providers get the keyword rewritten through the factory's connection
		''' string builder, whose Add replaces an existing value.
		''' </summary>
		Public Shared Sub SetConnectionTimeout(factory As DbProviderFactory, connection As DbConnection, timeout As Integer)
			If connection.State = ConnectionState.Open Then Return

			Dim type = connection.GetType
			Select Case type.FullName
				Case "System.Data.Odbc.OdbcConnection"
					Dim property1 = type.GetProperty("ConnectionTimeout")
					If property1 IsNot Nothing Then property1.SetValue(connection, timeout)
				Case Else
					' SQL Server Compact connection types are left untouched.
					If type.FullName.IndexOf("SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then Return
					Dim connectionString = connection.ConnectionString
					If String.IsNullOrEmpty(connectionString) Then Return

					Dim timeoutTerm As String

					' These checks use > 0, so a keyword at the very start of the string is not
					' seen here and the later branches decide.
					If connectionString.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) > 0 Then
						timeoutTerm = "Connection Timeout"
					ElseIf connectionString.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) > 0 Then
						timeoutTerm = "Connect Timeout"
					ElseIf connectionString.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
						timeoutTerm = "Connect Timeout"
					ElseIf connectionString.IndexOf("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase) > 0 Then
						timeoutTerm = "Connect Timeout"
					ElseIf type.FullName.IndexOf("NpgSqlConnection", StringComparison.OrdinalIgnoreCase) >= 0 Then
						timeoutTerm = "Timeout"
					Else
						timeoutTerm = "Connection Timeout"
					End If

					Dim builder = factory.CreateConnectionStringBuilder
					builder.ConnectionString = connection.ConnectionString
					builder.Add(timeoutTerm, timeout)
					connection.ConnectionString = builder.ConnectionString
			End Select
		End Sub

		''' <summary>
		''' Opens the connection if needed and attaches a transaction, trying ReadCommitted first
		''' and then the provider's default level; if both fail, the command is left without a
		''' transaction and no exception escapes from those attempts.
		''' </summary>
		Friend Shared Sub SetTransaction(command As DbCommand)
			Dim transaction As DbTransaction = Nothing
			Try
				If ConnectionStringsWithoutReadCommitted.Contains(command.Connection.ConnectionString) = False Then
					Try
						If command.Connection.State = ConnectionState.Closed Then command.Connection.Open()
						transaction = command.Connection.BeginTransaction(IsolationLevel.ReadCommitted)
					Catch ex As Exception
						' Records the string so later calls skip the ReadCommitted attempt for it.
						ConnectionStringsWithoutReadCommitted.Add(command.Connection.ConnectionString)
						transaction?.Dispose()
						transaction = Nothing
					End Try
				End If

				If transaction Is Nothing Then
					Try
						If command.Connection.State = ConnectionState.Closed Then command.Connection.Open()
						transaction = command.Connection.BeginTransaction()
					Catch ex As Exception
						transaction?.Dispose()
						transaction = Nothing
					End Try
				End If

				If transaction IsNot Nothing Then command.Transaction = transaction
				' Clearing the local after handing the transaction to the command keeps Finally
				' from disposing it; Finally disposes only when an exception came before this
				' line.
				transaction = Nothing
			Finally
				transaction?.Dispose()
			End Try
		End Sub

		''' <summary>
		''' Returns True after swapping the 8-character "SQLOLEDB" provider name for "MSOLEDBSQL",
		''' and does so only for an OleDbException whose message contains the handshake text. A
		''' Nothing ex yields a Nothing type name, which VB compares as unequal, so it returns
		''' False.
		''' </summary>
		Friend Shared Function CorrectSqlOleDB(connection As DbConnection, ex As Exception) As Boolean
			If ex?.GetType.Name <> "OleDbException" OrElse ex.Message.IndexOf("SECDoClientHandshake()", StringComparison.Ordinal) < 0 Then Return False

			Dim iSql = connection.ConnectionString.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase)
			If iSql < 0 Then Return False

			connection.ConnectionString = connection.ConnectionString.Remove(iSql, 8).Insert(iSql, "MSOLEDBSQL")
			Return True
		End Function

		''' <summary>
		''' Removes the first matching encryption term from the connection string and returns True,
		''' or returns False if none is found. Each term starts with a semicolon and is matched
		''' case-sensitively, so only a term written exactly like this and following another term
		''' matches.
		''' </summary>
		Friend Shared Function CorrectConnectionEncrypt(connection As DbConnection) As Boolean
			Dim encryptTerms As String() = {";Encrypt=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True", ";Encrypt Database=True"}
			For Each encryptTerm In encryptTerms
				If connection.ConnectionString.IndexOf(encryptTerm, StringComparison.Ordinal) > 0 Then
					connection.ConnectionString = connection.ConnectionString.Replace(encryptTerm, "")
					Return True
				End If
			Next

			Return False
		End Function

		''' <summary>
		''' Works like CorrectConnectionEncrypt, removing the first matching term from this list.
		''' </summary>
		Friend Shared Function CorrectConnectionCertificate(connection As DbConnection) As Boolean
			Dim trustServerCertificateTerms As String() = {";TrustServerCertificate=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True"}
			For Each trustServerCertificateTerm In trustServerCertificateTerms
				If connection.ConnectionString.IndexOf(trustServerCertificateTerm, StringComparison.Ordinal) > 0 Then
					connection.ConnectionString = connection.ConnectionString.Replace(trustServerCertificateTerm, "")
					Return True
				End If
			Next

			Return False
		End Function

		''' <summary>
		''' The cheap ".database." test rules out most strings before the endpoint list is scanned;
		''' a Nothing string throws.
		''' </summary>
		Friend Shared Function IsAzureDatabase(connectionString As String) As Boolean
			If connectionString.IndexOf(".database.", StringComparison.OrdinalIgnoreCase) < 0 Then Return False

			For Each term In AzureDatabaseEndPoints
				If connectionString.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
			Next

			Return False
		End Function

		''' <summary>
		''' Order matters: "Initial Catalog=" is checked before "Database=", and the first keyword
		''' found wins.
		''' </summary>
		Private Shared ReadOnly DatabaseTerms As String() = {"Initial Catalog=", "Database="}
		''' <summary>
		''' Returns the text after the keyword up to the next semicolon or the end:
		''' "Server=s;Database=d;User=u" gives "d". Returns Nothing when neither keyword appears.
		''' </summary>
		Friend Shared Function GetConnectionStringDatabase(connectionString As String) As String
			For Each term In DatabaseTerms
				Dim pos = connectionString.IndexOf(term, StringComparison.OrdinalIgnoreCase)
				If pos < 0 Then Continue For

				pos += term.Length
				Dim posEnd = connectionString.IndexOf(";"c, pos)
				If posEnd < 0 Then Return connectionString.Substring(pos)
				Return connectionString.Substring(pos, posEnd - pos)
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Replaces only the value after the first keyword found and keeps the rest:
		''' "Server=s;Database=d;User=u" with "e" gives "Server=s;Database=e;User=u". With no
		''' keyword, the string is returned unchanged.
		''' </summary>
		Friend Shared Function ReplaceConnectionStringDatabase(connectionString As String, database As String) As String
			For Each term In DatabaseTerms
				Dim pos = connectionString.IndexOf(term, StringComparison.OrdinalIgnoreCase)
				If pos < 0 Then Continue For

				pos += term.Length
				Dim posEnd = connectionString.IndexOf(";"c, pos)
				If posEnd < 0 Then Return connectionString.Substring(0, pos) & database
				Return connectionString.Substring(0, pos) & database & connectionString.Substring(posEnd)
			Next

			Return connectionString
		End Function

		''' <summary>
		''' A connection string can only be changed on a closed connection, so an open one is closed
		''' after committing its current transaction. It is reopened only if it was open before, and
		''' a new transaction is started at the old isolation level.
		''' </summary>
		Friend Shared Sub ChangeConnectionConnectionString(command As DbCommand, connectionString As String)
			Dim connection = command.Connection
			Dim isTransaction = command.Transaction IsNot Nothing
			' The -1 is only a placeholder; level is read only when a transaction existed.
			Dim level As IsolationLevel = If(isTransaction, command.Transaction.IsolationLevel, CType(-1, IsolationLevel))
			Dim oldState = connection.State
			If connection.State = ConnectionState.Open Then
				If command.Transaction IsNot Nothing Then command.Transaction.Commit()
				connection.Close()
			End If

			connection.ConnectionString = connectionString

			If oldState = ConnectionState.Open Then connection.Open()

			If isTransaction Then
				' An Unspecified level uses the parameterless BeginTransaction, so the provider
				' picks its default.
				If level = IsolationLevel.Unspecified Then
					command.Transaction = connection.BeginTransaction()
				Else
					command.Transaction = connection.BeginTransaction(level)
				End If
			End If
		End Sub

		Friend Shared Function GetParameterNameFormat(providerName As String) As String
			If providerName.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse providerName.StartsWith("Microsoft.Data.SqlClient", StringComparison.OrdinalIgnoreCase) Then
				Return "@P{0}"
			ElseIf providerName.StartsWith("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) OrElse providerName.StartsWith("Oracle.ManagedDataAccess.Client", StringComparison.OrdinalIgnoreCase) Then
				Return ":p{0}"
			ElseIf providerName.StartsWith("Npgsql", StringComparison.OrdinalIgnoreCase) Then
				Return "@P{0}"
			End If

			Return "?"
		End Function

		''' <summary>
		''' Sets InitialLONGFetchSize by reflection, matched on the type name only, so the command
		''' works without a compile-time reference to an Oracle provider.
		''' </summary>
		Friend Shared Sub PrepareOracleCommandForLong(command As DbCommand)
			If command Is Nothing Then Return

			Dim type = command.GetType
			Select Case type.Name
				Case "OracleCommand"
					Dim property1 = type.GetProperty("InitialLONGFetchSize")
					If property1 IsNot Nothing Then property1.SetValue(command, -1)
			End Select
		End Sub

		''' <summary>
		''' Only applies to anonymous blocks starting with BEGIN. When such a block has no
		''' parameters, it adds one output parameter named from the text, so the block's result can
		''' be bound.
		''' </summary>
		Friend Shared Sub PrepareOracleCommand(command As DbCommand)
			If command Is Nothing Then Return
			If Not command.CommandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) Then Return

			PrepareOracleCommandForLong(command)
			If command.Parameters.Count > 0 Then Return

			Dim parameterName = GetOracleOutParameterName(command.CommandText)
			If String.IsNullOrEmpty(parameterName) Then Return

			Dim parameter = command.CreateParameter()
			parameter.ParameterName = parameterName
			parameter.Direction = ParameterDirection.Output
			Dim type = parameter.GetType
			Dim property1 = type.GetProperty("OracleDbType")
			' Sets the provider-specific type through reflection, using the fixed number 121; a
			' parameter type without that property keeps its default type.
			If property1 IsNot Nothing Then property1.SetValue(parameter, 121)
			command.Parameters.Add(parameter)
		End Sub

		''' <summary>
		''' Returns the output bind name, colon included, taken from the first ":" directly after
		''' "=&gt;" or "=&gt; ". Otherwise the first "=&gt; :", "=&gt;:" or ":DATA" anywhere is
		''' used. Example: "BEGIN p(x =&gt; :cur); END;" gives ":cur".
		''' </summary>
		Private Shared Function GetOracleOutParameterName(commandText As String) As String
			If String.IsNullOrEmpty(commandText) Then Return Nothing

			Dim index = commandText.IndexOf(":"c)
			' An index of at least 3 keeps the lookbacks at index-3 inside the string.
			If index < 3 Then Return Nothing

			Dim text As String
			Dim i As Integer
			With commandText
				If .Chars(index - 1) = ">"c AndAlso .Chars(index - 2) = "="c Then
					text = .Substring(index)
				ElseIf .Chars(index - 2) = ">"c AndAlso .Chars(index - 3) = "="c AndAlso .Chars(index - 1) = " "c Then
					text = .Substring(index)
				Else
					i = .IndexOf("=> :", StringComparison.Ordinal)
					If i > 0 Then
						text = .Substring(i + 3)
					Else
						i = .IndexOf("=>:", StringComparison.Ordinal)
						If i > 0 Then
							text = .Substring(i + 2)
						Else
							i = .IndexOf(":DATA", StringComparison.Ordinal)
							If i > 0 Then
								text = .Substring(i)
							Else
								Return Nothing
							End If
						End If
					End If
				End If
			End With

			' The name ends at the first ")", space or ";"; since text starts with ":", a stop
			' character is never at position 0.
			i = text.IndexOfAny(ParameterNameStopChars)
			If i > 0 Then text = text.Substring(0, i)
			Return text
		End Function
		Private Shared ReadOnly ParameterNameStopChars As Char() = {")"c, " "c, ";"c}

		''' <summary>
		''' An empty commandText keeps the command's existing text and type. Parameters are always
		''' cleared and rebuilt by copying only name and value into new parameters from this
		''' command, so direction, type and size take the new parameter's defaults.
		''' </summary>
		Friend Shared Sub PrepareCommand(command As DbCommand, commandText As String, parameters As IEnumerable(Of DbParameter))
			If Not String.IsNullOrEmpty(commandText) Then
				FixCommandText(commandText)
				command.CommandText = commandText
				command.CommandType = CommandType.Text
			End If

			command.Parameters.Clear()
			If parameters IsNot Nothing Then
				For Each fromParameter In parameters
					Dim toParameter = command.CreateParameter
					toParameter.ParameterName = fromParameter.ParameterName
					toParameter.Value = fromParameter.Value
					command.Parameters.Add(toParameter)
				Next
			End If
		End Sub

		''' <summary>
		''' When "SELECT" is followed directly by a CR or LF, a space is inserted: "SELECT\r\n*"
		''' becomes "SELECT \r\n*". Strings shorter than 8 characters are left alone.
		''' </summary>
		Friend Shared Sub FixCommandText(ByRef commandText As String)
			Dim s = commandText
			If String.IsNullOrEmpty(s) OrElse s.Length < 8 Then Return

			If (s.Chars(6) = ControlChars.Cr OrElse s.Chars(6) = ControlChars.Lf) AndAlso s.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then commandText = s.Insert(6, " ")
		End Sub

		''' <summary>
		''' The copy shares the connection, timeout and transaction but starts with no text and no
		''' parameters.
		''' </summary>
		Friend Shared Function CloneCommand(command As DbCommand) As DbCommand
			Dim cmd = command.Connection.CreateCommand
			cmd.Connection = command.Connection
			cmd.CommandTimeout = command.CommandTimeout
			cmd.Transaction = command.Transaction
			Return cmd
		End Function

		''' <summary>
		''' True for a prefix "skip" or a suffix "skipped", ignoring case; "Row skipped" qualifies.
		''' </summary>
		Friend Shared Function IsSkipResult(s As String) As Boolean
			Return Not String.IsNullOrEmpty(s) AndAlso (s.StartsWith("skip", StringComparison.OrdinalIgnoreCase) OrElse s.EndsWith("skipped", StringComparison.OrdinalIgnoreCase))
		End Function

		Friend Shared Function IsFailResult(s As String) As Boolean
			Return Not String.IsNullOrEmpty(s) AndAlso (s.StartsWith("fail", StringComparison.OrdinalIgnoreCase) OrElse s.EndsWith("failed", StringComparison.OrdinalIgnoreCase))
		End Function

		''' <summary>
		''' Composite format that gets the exception message as {0}; an empty value makes
		''' FormatExecuteException return the bare message.
		''' </summary>
		Friend Shared Property ExecuteExceptionFormat As String = "Execute exception: {0}"

		Friend Shared Function FormatExecuteException(e As Exception, command As DbCommand) As String
			If String.IsNullOrEmpty(ExecuteExceptionFormat) Then Return FormatMessage(e)
			' When the command has text, a second line with the text and its parameters from
			' GetLogCommandText is added.
			If command IsNot Nothing AndAlso Not String.IsNullOrEmpty(command.CommandText) Then Return $"{String.Format(CultureInfo.InvariantCulture, ExecuteExceptionFormat, FormatMessage(e))}{Environment.NewLine}{String.Format(CultureInfo.InvariantCulture, "CommandText: {0}", GetLogCommandText(command))}"
			Return $"{String.Format(CultureInfo.InvariantCulture, ExecuteExceptionFormat, FormatMessage(e))}"
		End Function

		''' <summary>
		''' Adds one line per parameter as "name (DbType) = value", showing DBNull as NULL, after
		''' the command text.
		''' </summary>
		Friend Shared Function GetLogCommandText(command As DbCommand) As String
			If command Is Nothing Then Return Nothing
			If command.Parameters.Count = 0 Then Return command.CommandText

			Dim s As New StringBuilder
			For Each parameter As DbParameter In command.Parameters
				s.AppendLine()
				s.AppendFormat(CultureInfo.InvariantCulture, "{0} ({1}) = {2}", parameter.ParameterName, parameter.DbType, If(parameter.Value Is DBNull.Value, "NULL", parameter.Value))
			Next

			Return $"{command.CommandText}{s.ToString}"
		End Function

		Friend Shared Function FormatMessage(e As Exception) As String
			Return e.Message
		End Function

		''' <summary>
		''' Strips the listed driver prefixes only when "[SQL Server]" appears after the first
		''' character. Other messages are returned unchanged.
		''' </summary>
		Friend Shared Function FormatMessage(message As String) As String
			If String.IsNullOrEmpty(message) Then Return message

			If message.IndexOf("[SQL Server]", StringComparison.Ordinal) > 0 Then
				Dim remove As String() = {"[Microsoft][ODBC Driver 13 for SQL Server][SQL Server]", "[Microsoft][ODBC Driver 17 for SQL Server][SQL Server]", "[Microsoft][ODBC SQL Server Driver][SQL Server]", "[Microsoft][SQL Server Native Client 11.0][SQL Server]", "[Microsoft][SQL Server Native Client 10.0][SQL Server]"}

				For Each term In remove
					message = message.Replace(term, "")
				Next
			End If

			Return message
		End Function

		''' <summary>
		''' Returns False, meaning the command should not be shown, for InvalidOperationException,
		''' for messages containing "cannot be null" or "Duplicate", and for an exception whose
		''' Number property equals 50000.
		''' </summary>
		Friend Shared Function IsShowCommandException(e As Exception) As Boolean
			If TypeOf (e) Is InvalidOperationException Then Return False

			If e.Message Is Nothing Then Return True
			If e.Message.IndexOf("cannot be null", StringComparison.Ordinal) >= 0 OrElse e.Message.IndexOf("Duplicate", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False

			Dim type = e.GetType
			Dim property1 = type.GetProperty("Number")
			If property1 IsNot Nothing Then
				Dim w = property1.GetValue(e)
				' 50000.Equals(w) is True only when w is a boxed Integer of that value; a Number
				' of another numeric type never matches.
				If 50000.Equals(w) Then Return False
			End If

			Return True
		End Function

		''' <summary>
		''' True only if at least one parameter has a value that is neither Nothing nor DBNull.
		''' </summary>
		Friend Shared Function IsCommandHasParameters(command As DbCommand) As Boolean
			If command Is Nothing Then Return False
			If command.Parameters.Count = 0 Then Return False

			For Each param As DbParameter In command.Parameters
				If param.Value IsNot DBNull.Value AndAlso param.Value IsNot Nothing Then Return True
			Next

			Return False
		End Function

		''' <summary>
		''' Builds the text, a blank line, then one line per parameter ending in LF. String values
		''' are quoted, each value is followed by its runtime type name, and SourceColumn is added
		''' in brackets when it differs from the parameter name.
		''' </summary>
		Friend Shared Function GetCommandForMessage(command As DbCommand) As String
			If command Is Nothing Then Return Nothing

			Dim message As New StringBuilder
			message.AppendLine(command.CommandText)
			If command.Parameters.Count = 0 Then Return message.ToString

			message.AppendLine()
			For Each parameter As DbParameter In command.Parameters
				Dim sourceColumn = If(Not String.IsNullOrEmpty(parameter.SourceColumn) AndAlso parameter.SourceColumn <> parameter.ParameterName, $" [{parameter.SourceColumn}]", Nothing)
				Dim parameterValue = If(parameter.Value IsNot DBNull.Value AndAlso parameter.Value IsNot Nothing, If(TypeOf (parameter.Value) Is String, """" & CStr(parameter.Value) & """", parameter.Value.ToString) & " (" & parameter.Value.GetType.Name & ")", "NULL")
				message.AppendFormat(CultureInfo.InvariantCulture, "{0} ({1}) = {2}{3}{4}", parameter.ParameterName, parameter.DbType.ToString, parameterValue, sourceColumn, ControlChars.Lf)
			Next

			Return message.ToString
		End Function

		''' <summary>
		''' When the reader holds a single PostgreSQL cursor name, it replaces the reader with one
		''' that reads the cursor's rows. The old reader's rows were already consumed by
		''' IsReadRefcursor, so the command is always re-executed, either with the FETCH text or
		''' with its original text.
		''' </summary>
		Friend Shared Sub FetchRefCursor(command As DbCommand, ByRef reader As DbDataReader)
			Dim newCommandText As String = Nothing
			If Not IsReadRefcursor(reader, newCommandText) Then Return

			reader.Close()

			If Not String.IsNullOrEmpty(newCommandText) AndAlso newCommandText.StartsWith("FETCH", StringComparison.OrdinalIgnoreCase) Then
				' Old parameters are cleared because the FETCH statement takes none.
				command.Parameters.Clear()
				command.CommandText = newCommandText
				command.CommandType = CommandType.Text
			End If

			reader = command.ExecuteReader(CommandBehavior.Default)
		End Sub

		''' <summary>
		''' Only single-column readers from Npgsql, or from ODBC on a PostgreSQL connection, are
		''' considered. Their command is reached through non-public members by reflection, and it
		''' must have a transaction.
		''' </summary>
		Friend Shared Function IsReadRefcursor(reader As IDataReader, ByRef newCommandText As String) As Boolean
			newCommandText = Nothing
			If reader Is Nothing OrElse reader.FieldCount <> 1 Then Return False

			Dim obj As Object
			Dim type = reader.GetType
			Select Case type.FullName
				Case "Npgsql.ForwardsOnlyDataReader"
					Dim field1 = type.GetField("_command", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
					obj = If(field1 IsNot Nothing, field1.GetValue(reader), Nothing)
				Case "Npgsql.NpgsqlDefaultDataReader", "Npgsql.NpgsqlDataReader"
					Dim property1 = type.GetProperty("Command", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetProperty)
					obj = property1?.GetValue(reader)
				Case "System.Data.Odbc.OdbcDataReader"
					Dim property1 = type.GetProperty("Command", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetProperty)
					obj = property1?.GetValue(reader)
					Dim odbcCommand = TryCast(obj, DbCommand)
					If odbcCommand IsNot Nothing AndAlso odbcCommand.Connection.ConnectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
				Case Else
					Return False
			End Select

			If obj Is Nothing Then Return False

			Dim dbCommand = TryCast(obj, DbCommand)
			If dbCommand IsNot Nothing AndAlso dbCommand.Transaction Is Nothing Then Return False
			Dim property2 = obj.GetType.GetProperty("CommandText")
			Dim commandText = Convert.ToString(property2.GetValue(obj), CultureInfo.InvariantCulture)
			Return IsReadRefcursor(reader, commandText, newCommandText)
		End Function

		''' <summary>
		''' Gives up when there is no text, when the text already contains FETCH, or when it is a
		''' SELECT that does not mention the reader's column name. It reads at most two rows;
		''' anything other than exactly one non-null value returns True with the original text so
		''' the caller re-runs it.
		''' </summary>
		Private Shared Function IsReadRefcursor(reader As IDataReader, commandText As String, ByRef newCommandText As String) As Boolean
			newCommandText = Nothing
			If Not (commandText IsNot Nothing AndAlso commandText.IndexOf("FETCH", StringComparison.OrdinalIgnoreCase) < 0) OrElse (commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) AndAlso commandText.IndexOf(reader.GetName(0), StringComparison.OrdinalIgnoreCase) < 0) Then Return False
			Dim value As Object = Nothing
			Dim count = 0
			Do While reader.Read
				count += 1
				If count > 1 Then Exit Do
				If Not reader.IsDBNull(0) Then value = reader(0)
			Loop
			If count <> 1 OrElse value Is Nothing Then
				newCommandText = commandText
				Return True
			End If

			Dim s = Convert.ToString(value, CultureInfo.InvariantCulture)
			' A cursor name must be 3 to 63 characters inside angle brackets and must not start
			' with "<?"; "<c1>" becomes «FETCH ALL IN "<c1>"», quoted because of the brackets.
			Dim isRefCursor = s.Length > 2 AndAlso s.Length < 64 AndAlso s.Chars(0) = "<"c AndAlso s.Chars(s.Length - 1) = ">"c AndAlso s.Chars(1) <> "?"c
			If Not isRefCursor Then
				newCommandText = commandText
				Return True
			End If

			If s.Chars(0) = "<"c Then s = $"""{s}"""
			newCommandText = "FETCH ALL IN " & s

			Return True
		End Function

		Friend Shared Sub PrepareCommandSession(command As DbCommand, preamble As String)
			PrepareCommandSession(command, preamble, Nothing)
		End Sub

		''' <summary>
		''' Runs the preamble SQL in a separate command on the same connection and transaction,
		''' after dropping trailing whitespace and one trailing semicolon. The connection is opened
		''' if needed.
		''' </summary>
		Friend Shared Sub PrepareCommandSession(command As DbCommand, preamble As String, watch As Stopwatch)
			If command Is Nothing OrElse String.IsNullOrEmpty(preamble) Then Return

			preamble = preamble.TrimEnd
			If preamble(preamble.Length - 1) = ";"c Then preamble = preamble.Substring(0, preamble.Length - 1)

			If command.Connection.State <> ConnectionState.Open Then
				If watch IsNot Nothing Then
					watch.Restart()
					command.Connection.Open()
				Else
					command.Connection.Open()
				End If
			End If

			' Restarting after any Open leaves the watch timing only from this point on.
			If watch IsNot Nothing Then watch.Restart()

			Dim cmd0 = command.Connection.CreateCommand
			cmd0.Transaction = command.Transaction
			cmd0.CommandType = CommandType.Text
			cmd0.CommandText = preamble
			Try
				cmd0.ExecuteNonQuery()
			Finally
				' The transaction is detached before disposal, so disposing the helper command
				' leaves the shared transaction to the caller's command.
				cmd0.Transaction = Nothing
				cmd0.Dispose()
			End Try
		End Sub

		''' <summary>
		''' Runs a process without a window and returns its exit code with stdout in result, or
		''' stderr when the exit code is nonzero. If start or reading fails, result is the exception
		''' message and -1 is returned.
		''' </summary>
		Friend Shared Function CaptureCmdOutput(fileName As String, arguments As String, ByRef result As String) As Integer
			Dim startInfo As New ProcessStartInfo
			startInfo.FileName = fileName
			startInfo.Arguments = arguments
			startInfo.RedirectStandardOutput = True
			startInfo.RedirectStandardError = True
			startInfo.UseShellExecute = False
			startInfo.CreateNoWindow = True

			Using proc As New Process
				proc.StartInfo = startInfo
				Try
					proc.Start()
					' Reading stderr asynchronously while stdout is read synchronously keeps
					' either pipe from filling up and blocking the child.
					Dim errorTask = proc.StandardError.ReadToEndAsync()
					result = proc.StandardOutput.ReadToEnd
					Dim errorMessage = errorTask.Result
					proc.WaitForExit()
					If proc.ExitCode <> 0 Then result = errorMessage
					Return proc.ExitCode
				Catch ex As Exception
					result = ex.Message
					Return -1
				End Try
			End Using
		End Function

		''' <summary>
		''' Caches the first result of GetIanaTimeZone for the process; later changes to the local
		''' zone are not seen.
		''' </summary>
		Private Shared _IanaTimeZone As String

		Friend Shared Function GetLocalIanaTimeZone() As String
			If _IanaTimeZone Is Nothing Then _IanaTimeZone = GetIanaTimeZone()
			Return _IanaTimeZone
		End Function

		''' <summary>
		''' Uses the local IANA id, or converts the Windows id. Otherwise it builds an Etc/GMT name
		''' with the sign inverted and whole hours only: +02:00 gives "Etc/GMT-2", -05:00 gives
		''' "Etc/GMT+5", and +05:30 gives "Etc/GMT-5".
		''' </summary>
		Friend Shared Function GetIanaTimeZone() As String
			If TimeZoneInfo.Local.HasIanaId Then Return TimeZoneInfo.Local.Id

			Dim name As String = Nothing
			If TimeZoneInfo.TryConvertWindowsIdToIanaId(TimeZoneInfo.Local.Id, name) Then Return name

			Dim now = TimeZoneInfo.Local.GetUtcOffset(Date.Now)
			Return $"Etc/GMT{If(now <= TimeSpan.Zero, "+", "-")}{Math.Abs(now.Hours)}"
		End Function
	End Class
End Namespace
