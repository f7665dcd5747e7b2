' Locates and loads ADO.NET provider factories that are not registered with the runtime, by
' scanning the application's base directory and its matching "runtimes" subfolders for assembly
' and native library files. GetFactory is the main entry point: it checks a per-provider cache,
' installs the resolvers once through SetResolvers, asks DbProviderFactories, and then falls back
' to a file found by FindAssemblyFile or to a config file's provider list. RegisterFactory loads
' an assembly and picks its factory type from a fixed name table or by naming convention, and
' GetFactoryFromType reads the static Instance and registers it. The resolver handlers and
' FindAssemblyFile all read the file map built by LoadRuntimes, so SetResolvers must run before
' any lookup in that map, and one shared lock serializes cache updates and resolver setup.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Loader
Imports System.Xml
Imports System.Xml.XPath

Namespace Data.DbCore
	''' <summary>
	''' Contains static methods to load assemblies in order
	''' to provide a provider factory for database providers not installed
	''' in the global assembly cache.
	''' </summary>
	Friend NotInheritable Class DynamicAssemblyLoader
		''' <summary>
		''' <c>BooleanSwitch</c> used for tracing in the <see cref="DynamicAssemblyLoader"/> class.
		''' </summary>
		Friend Shared ReadOnly TraceDynamicAssemblyLoader As New BooleanSwitch("TraceDynamicAssemblyLoader", "Trace DynamicAssemblyLoader")
		Private Shared ReadOnly Home As String = AppDomain.CurrentDomain.BaseDirectory
		''' <summary>
		''' Maps a file name to its full path, with keys compared case-sensitively. Base-directory
		''' DLLs are keyed both with and without ".dll", and files from runtime folders by file name
		''' only. It stays Nothing until SetResolvers has run LoadRuntimes.
		''' </summary>
		Private Shared AssemblyFiles As IDictionary(Of String, String)
		''' <summary>
		''' Keyed by the full name requested from a resolver; a Nothing value records a failed or
		''' in-progress resolution so it is not retried.
		''' </summary>
		Private Shared ReadOnly LoadedAssemblies As IDictionary(Of String, Assembly) = New Dictionary(Of String, Assembly)
		''' <summary>
		''' Keys ignore case, and a Nothing value caches a failed lookup so later calls return at
		''' once with a "not found" message.
		''' </summary>
		Private Shared ReadOnly LoadedFactories As IDictionary(Of String, DbProviderFactory) = New Dictionary(Of String, DbProviderFactory)(StringComparer.OrdinalIgnoreCase)
		Private Shared ReadOnly KnownFactories As IDictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		''' <summary>
		''' Guards LoadedFactories and the one-time resolver setup.
		''' </summary>
		Private Shared ReadOnly GetFactoryLock As Object = New Object
		''' <summary>
		''' Set once the redirected load of the SQL Server types assembly fails, so later requests
		''' for it return Nothing at once.
		''' </summary>
		Friend Shared Property SqlServerTypesNotAvailable As Boolean
		' Only for Windows
		Private Shared SqlServerTypesVersion As String
		Private Shared ResolversEnabled As Boolean
		Private Shared FactoriesRegistered As Boolean
		''' <summary>
		''' Returns the factory or Nothing, and puts the reason for a failure in message. Both
		''' successes and failures are cached, so each provider name is only resolved once.
		''' </summary>
		Friend Shared Function GetFactory(ByVal providerName As String, ByRef message As String) As DbProviderFactory
			If String.IsNullOrEmpty(providerName) Then Throw New ArgumentNullException(NameOf(providerName))
			message = Nothing
			Dim df As DbProviderFactory = Nothing
			SyncLock GetFactoryLock
				If LoadedFactories.TryGetValue(providerName, df) Then
					If df Is Nothing Then message = providerName & " not found"
					Return df
				End If
			End SyncLock
			' Must run before FindAssemblyFile, which reads the file map that SetResolvers builds.
			SetResolvers()
			Dim fileName As String = Nothing
			Try
				' Runs outside the lock, so a second thread may finish the same lookup first; the
				' cache is checked again below.
				DbProviderFactories.TryGetFactory(providerName, df)
			Catch ex As Exception
				message = GetFactoryException(providerName, ex)
			End Try
			If Not df Is Nothing Then
				ConfigureFactory(df)
				SyncLock GetFactoryLock
					LoadedFactories(providerName) = df
				End SyncLock
				Return df
			End If
			SyncLock GetFactoryLock
				' Another thread may have stored a result while the lock was released.
				If LoadedFactories.TryGetValue(providerName, df) Then
					message = If(df Is Nothing, providerName & " not found", Nothing)
					Return df
				End If
				' fileName is still Nothing here, so the lookup always goes through
				' FindAssemblyFile.
				If String.IsNullOrEmpty(fileName) Then fileName = FindAssemblyFile(providerName)
				If String.IsNullOrEmpty(fileName) Then
					' With no provider file found, reads the config file that sits next to the
					' executing assembly. For example, "C:\app\Lib.dll" gives
					' "C:\app\Lib.dll.config"; if that file does not exist,
					' "C:\app\Lib.exe.config" is used instead.
					Dim exePath As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath
					Dim configPath As String = exePath & ".config"
					If Not File.Exists(configPath) AndAlso configPath.EndsWith(".dll.config", StringComparison.OrdinalIgnoreCase) Then
						configPath = Path.ChangeExtension(exePath, ".exe.config")
					End If
					df = GetFactoryConfigFile(configPath, providerName)
					message = If(df Is Nothing, providerName & " not found", Nothing)
				Else
					Try
						df = RegisterFactory(providerName, fileName)
						message = If(df Is Nothing, providerName & " not registered", Nothing)
					Catch ex As Exception
						message = ex.Message
					End Try
				End If
				' Also handles a Nothing factory, so a failed result is cached like a successful
				' one.
				ConfigureFactory(df)
				LoadedFactories(providerName) = df
				Return df
			End SyncLock
		End Function
		''' <summary>
		''' For one specific factory type name, looks up a logger factory type in the same assembly
		''' and calls its static parameterless method by reflection. A missing type or method is
		''' skipped without error.
		''' </summary>
		Private Shared Sub ConfigureFactory(ByVal factory As DbProviderFactory)
			If factory Is Nothing Then
                Exit Sub
            End If
			Dim t As Type = factory.GetType
			Select Case t.Name
				Case "SnowflakeDbFactory"
					Dim flt As Type = t.Assembly.GetType("Snowflake.Data.Log.SFLoggerFactory")
					If flt Is Nothing Then
                        Exit Sub
                    End If
					Dim m As MethodInfo = flt.GetMethod("disableLogger")
					If m Is Nothing Then
                        Exit Sub
                    End If
					m.Invoke(Nothing, Nothing)
			End Select
		End Sub
		''' <summary>
		''' Loads factory classes installed in the global assembly cache.
		''' </summary>
		Friend Shared Sub LoadFactoryClasses()
			' A non-empty map means the load already happened; if the runtime lists no providers,
			' the query runs again on every call.
			If KnownFactories.Count > 0 Then
                Exit Sub
            End If
			Dim dt As DataTable = DbProviderFactories.GetFactoryClasses
			For Each row As DataRow In dt.Rows
				Dim invariantName As String = CStr(row("InvariantName"))
				Dim provider As String = CStr(row("AssemblyQualifiedName"))
				KnownFactories(invariantName) = provider
			Next
		End Sub
		''' <summary>
		''' Tries up to three file names in the map. For example, "A.B.Client" (or "A.B.Client.dll")
		''' tries "A.B.Client.dll", then "A.B.dll", then "A.B.ClientCore.dll". A name with no dot
		''' stops after the first try.
		''' </summary>
		Private Shared Function FindAssemblyFile(ByVal providerName As String) As String
			If String.IsNullOrEmpty(providerName) Then
                Return Nothing
            End If
			If providerName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                providerName = providerName.Substring(0, providerName.Length - 4)
            End If
			If providerName = "System.Data.SqlServerCe.4.0" Then providerName = "System.Data.SqlServerCe"
			Dim an As String = providerName & ".dll"
			Dim fileName As String = Nothing
			If AssemblyFiles.TryGetValue(an, fileName) Then Return fileName
			Dim dotPos As Integer = providerName.LastIndexOf("."c)
			If dotPos < 0 Then Return Nothing
			an = providerName.Substring(0, dotPos) & ".dll"
			If AssemblyFiles.TryGetValue(an, fileName) Then Return fileName
			an = providerName & "Core.dll"
			If AssemblyFiles.TryGetValue(an, fileName) Then Return fileName
			Return Nothing
		End Function
		''' <summary>
		''' Reads the "add" entries under system.data/DbProviderFactories and uses the type name of
		''' the first entry whose invariant attribute matches the provider name, ignoring case. It
		''' returns Nothing when the file, the entry or the type cannot be found.
		''' </summary>
		Private Shared Function GetFactoryConfigFile(ByVal configFileName As String, ByVal providerName As String) As DbProviderFactory
			Dim factoryTypeName As String = Nothing
			Dim t As Type
			Dim f As DbProviderFactory
			If File.Exists(configFileName) Then
				Dim config As New XmlDocument
				config.Load(configFileName)
				For Each node As XmlNode In config.SelectNodes("//system.data/DbProviderFactories/add")
					Dim invariantName As String = node.SelectSingleNode("@invariant").Value
					If String.Equals(invariantName, providerName, StringComparison.OrdinalIgnoreCase) Then
						factoryTypeName = node.SelectSingleNode("@type").Value
						Exit For
					End If
				Next
			End If
			If factoryTypeName Is Nothing Then
                Return Nothing
            End If
			t = Type.GetType(factoryTypeName)
			If t Is Nothing Then
                Return Nothing
            End If
			f = GetFactoryFromType(t, providerName)
			Return f
		End Function
		' -----------------------------------------------------------------------------------
		' Resolvers
		' -----------------------------------------------------------------------------------
		''' <summary>
		''' In Windows, returns the Microsoft.SqlServer.Types version from the global assembly cache
		''' or <c>Nothing</c> if it is not installed.
		''' </summary>
		Friend Shared Function FindInstalledSqlServerTypesVersion() As String
			If Not RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then Return Nothing
			Dim paths() As String = {
				"\Microsoft.NET\assembly\GAC_MSIL\Microsoft.SqlServer.Types",
				"\assembly\GAC_MSIL\Microsoft.SqlServer.Types"
			}
			For Each path2 As String In paths
				Dim path1 As String = Environment.ExpandEnvironmentVariables("%systemroot%" & path2)
				If Not Directory.Exists(path1) Then Continue For
				For Each d As String In Directory.GetDirectories(path1)
					If Not d.EndsWith("__89845dcd8080cc91", StringComparison.Ordinal) Then Continue For
					Dim version As String = Path.GetFileName(d).Replace("__89845dcd8080cc91", "")
					Dim underscorePos As Integer = version.IndexOf("_"c)
					If underscorePos > 0 Then version = version.Substring(underscorePos + 1)
					Return version
				Next
			Next
			Return Nothing
		End Function
		Private Shared Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
			Return AssemblyResolve(args.Name, Nothing)
		End Function
		Private Shared Function AssemblyResolve(ByVal fullName As String, ByVal name As String) As Assembly
			Dim result As Assembly = Nothing
			SyncLock LoadedAssemblies
			' Monitor locks are re-entrant, so a nested request for the same name on this thread
			' finds the Nothing placeholder set below and stops instead of recursing.
			If LoadedAssemblies.TryGetValue(fullName, result) Then Return result
			LoadedAssemblies(fullName) = Nothing
			Dim fileName As String
			If String.IsNullOrEmpty(name) Then
				Dim firstComma As Integer = fullName.IndexOf(","c)
				name = If(firstComma >= 0, fullName.Substring(0, firstComma), fullName)
			End If
			fileName = Nothing
			' Looks up the simple name among the base-directory DLLs, whose keys also exist
			' without the extension.
			If AssemblyFiles.TryGetValue(name, fileName) Then
				Try
					result = Assembly.LoadFile(fileName)
				Catch ex As Exception
				End Try
			ElseIf fullName = "Microsoft.SqlServer.Types, Version=10.0.0.0, Culture=neutral, PublicKeyToken=89845dcd8080cc91" Then
				If SqlServerTypesNotAvailable Then Return Nothing
				If SqlServerTypesVersion Is Nothing Then SqlServerTypesVersion = FindInstalledSqlServerTypesVersion()
				name = If(SqlServerTypesVersion Is Nothing, "Microsoft.SqlServer.Types", fullName.Replace("10.0.0.0", SqlServerTypesVersion))
				Try
					result = Assembly.Load(name)
				Catch ex As Exception
					SqlServerTypesNotAvailable = True
				End Try
			ElseIf fullName = "EntityFramework, Version=4.4.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" Then
				Return Nothing
			ElseIf name.EndsWith("System.Data.SQLite.SEE.License") OrElse _
					name.EndsWith(".resources") OrElse _
					fullName.IndexOf("PublicKeyToken=null") > 0 Then

				' Resource satellites, the license assembly and unsigned names are never resolved
				' here; they are cached as Nothing.
				LoadedAssemblies(fullName) = Nothing
				Return Nothing
			ElseIf name = "Microsoft.ReportingServices.Interfaces" Then
				Return Nothing
			ElseIf name <> fullName Then
				Try
					result = Assembly.Load(name)
				Catch ex As Exception
				End Try
			End If
			LoadedAssemblies(fullName) = result
			If TraceDynamicAssemblyLoader.Enabled Then
			End If
			Return result
			End SyncLock
		End Function
		Private Shared Function AssemblyResolving(ByVal loadContext As AssemblyLoadContext, ByVal name As AssemblyName) As Assembly
			If TraceDynamicAssemblyLoader.Enabled Then
			End If
			' The load context already gives the simple name, so no comma parsing is needed.
			Return AssemblyResolve(name.FullName, name.Name)
		End Function
		Private Shared Function ResolvingUnmanagedDll(ByVal asm As Assembly, ByVal libraryName As String) As IntPtr
			If TraceDynamicAssemblyLoader.Enabled Then
			End If
			Dim fileName As String = Nothing
			' The library name must match a file name in the map exactly, for example a native
			' file copied from a runtime folder. Returning IntPtr.Zero lets the runtime carry on
			' with its default probing.
			If AssemblyFiles.TryGetValue(libraryName, fileName) Then
				Try
					Return NativeLibrary.Load(fileName)
				Catch ex As Exception
				End Try
			End If
			Return IntPtr.Zero
		End Function
		''' <summary>
		''' Adds the bare OS folder name, plus the architecture-specific name for the four listed
		''' architectures.
		''' </summary>
		Private Shared Sub AddApplicableRuntimeFolders(ByVal folders As ISet(Of String), ByVal os As String, ByVal a As Architecture)
			folders.Add(os)
			If a = Architecture.X64 Then
				folders.Add(os & "-x64")
			ElseIf a = Architecture.X86 Then
				folders.Add(os & "-x86")
			ElseIf a = Architecture.Arm Then
				folders.Add(os & "-arm")
			ElseIf a = Architecture.Arm64 Then
				folders.Add(os & "-arm64")
			End If
		End Sub
		''' <summary>
		''' For example, Linux on x64 gives {"unix", "unix-x64", "linux", "linux-x64"}. An unlisted
		''' OS gives an empty set, so no runtime folders are scanned.
		''' </summary>
		Private Shared Function GetApplicableRuntimeFolders() As ISet(Of String)
			Dim applicable As New HashSet(Of String)
			Dim arch As Architecture = RuntimeInformation.OSArchitecture
			If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
				AddApplicableRuntimeFolders(applicable, "win", arch)
			ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.Linux) Then
				AddApplicableRuntimeFolders(applicable, "unix", arch)
				AddApplicableRuntimeFolders(applicable, "linux", arch)
			ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.OSX) Then
				AddApplicableRuntimeFolders(applicable, "unix", arch)
				AddApplicableRuntimeFolders(applicable, "osx", arch)
			ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.FreeBSD) Then
				AddApplicableRuntimeFolders(applicable, "unix", arch)
				AddApplicableRuntimeFolders(applicable, "freebsd", arch)
			End If
			Return applicable
		End Function
		''' <summary>
		''' Subfolders are scanned before a folder's own files, so a file directly in a folder
		''' overwrites an entry with the same name from one of its subfolders.
		''' </summary>
		Private Shared Sub LoadRuntimesCore(ByVal folder As String)
			For Each f In Directory.GetDirectories(folder)
				LoadRuntimesCore(f)
			Next
			For Each fn In Directory.GetFiles(folder)
				AssemblyFiles(Path.GetFileName(fn)) = fn
			Next
		End Sub
		Private Shared Sub LoadRuntimesCore()
			Dim r As String = Path.Combine(Home, "runtimes")
			If Not Directory.Exists(r) Then Exit Sub
			Dim applicableFolders As ISet(Of String) = GetApplicableRuntimeFolders()
			For Each f In Directory.GetDirectories(r)
				' Only top-level folders whose names match this platform are scanned.
				If Not applicableFolders.Contains(Path.GetFileName(f)) Then Continue For
				LoadRuntimesCore(f)
			Next
		End Sub
		Private Shared Sub LoadRuntimes()
			' Base-directory DLLs are added first, so runtime-folder files with the same file name
			' replace them.
			AssemblyFiles = New Dictionary(Of String, String)
			For Each fn In Directory.GetFiles(Home, "*.dll")
				AssemblyFiles(Path.GetFileName(fn)) = fn
				AssemblyFiles(Path.GetFileNameWithoutExtension(fn)) = fn
			Next
			LoadRuntimesCore()
		End Sub
		Friend Shared Sub SetResolvers()
			SyncLock GetFactoryLock
			If ResolversEnabled Then
                Exit Sub
            End If
			' The flag is set before the handlers are added; the handlers are never removed.
			ResolversEnabled = True
			' Fills the map before any handler that reads it is attached.
			LoadRuntimes()
			AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
			AddHandler AssemblyLoadContext.Default.Resolving, AddressOf AssemblyResolving
			AddHandler AssemblyLoadContext.Default.ResolvingUnmanagedDll, AddressOf ResolvingUnmanagedDll
			End SyncLock
		End Sub
		''' <summary>
		''' Tries a fixed list of providers and caches only the ones that load. Failures are
		''' swallowed and not cached, so GetFactory can still try those names later.
		''' </summary>
		Friend Shared Sub RegisterFactories()
			If FactoriesRegistered Then
                Exit Sub
            End If
			FactoriesRegistered = True
			RegisterKnownFactory("System.Data.Odbc", "System.Data.Odbc.dll")
			RegisterKnownFactory("System.Data.SqlClient", "System.Data.SqlClient.dll")
			RegisterKnownFactory("Microsoft.Data.SqlClient", "Microsoft.Data.SqlClient.dll")
			RegisterKnownFactory("System.Data.SQLite", "System.Data.SQLite.dll")
			RegisterKnownFactory("Npgsql", "Npgsql.dll")
			RegisterKnownFactory("MySql.Data.MySqlClient", "MySql.Data.dll")
			RegisterKnownFactory("MySqlConnector", "MySqlConnector.dll")
			RegisterKnownFactory("Oracle.ManagedDataAccess.Client", "Oracle.ManagedDataAccess.dll")
			RegisterKnownFactory("IBM.Data.DB2.Core", "IBM.Data.DB2.Core.dll")
			RegisterKnownFactory("NuoDb.Data.Client", "NuoDb.Data.ClientCore.dll")
		End Sub
		Friend Shared Sub RegisterKnownFactory(ByVal providerName As String, ByVal fileName As String)
			Dim df As DbProviderFactory = Nothing
			Try
				df = RegisterFactory(providerName, fileName)
			Catch ex As Exception
			End Try
			If Not df Is Nothing Then
				SyncLock GetFactoryLock
					LoadedFactories(providerName) = df
				End SyncLock
			End If
		End Sub
		''' <summary>
		''' Resolves fileName through the file map first, or else as a path under the base
		''' directory. The first usable factory is returned, and it is also registered with
		''' DbProviderFactories under providerName. Exceptions from loading the assembly reach the
		''' caller.
		''' </summary>
		Friend Shared Function RegisterFactory(ByVal providerName As String, ByVal fileName As String) As DbProviderFactory
			If String.IsNullOrEmpty(providerName) OrElse String.IsNullOrEmpty(fileName) Then Return Nothing
			SetResolvers()
			Dim aFileName As String = Nothing
			If AssemblyFiles.TryGetValue(fileName, aFileName) Then
				fileName = aFileName
			Else
				fileName = Path.Combine(Home, fileName)
				If Not File.Exists(fileName) Then Return Nothing
			End If
			Dim loadedAssembly As Assembly = Assembly.LoadFrom(fileName)

			' Try well-known factory name
			Dim factoryName As String = GetDbProviderFactoryName(loadedAssembly.GetName.Name)
			If Not factoryName Is Nothing Then
				Dim factoryType As Type = loadedAssembly.GetType(factoryName)
				If Not factoryType Is Nothing Then
					Dim f As DbProviderFactory = GetFactoryFromType(factoryType, providerName)
					If Not f Is Nothing Then Return f
				End If
			End If

			' Look for provider factory using the naming convention
			Dim types As Type() = loadedAssembly.GetExportedTypes
			For Each t As Type In types
				Dim name As String = t.Name
				If name.EndsWith("Factory", StringComparison.Ordinal) Then
					Dim f As DbProviderFactory = GetFactoryFromType(t, providerName)
					If Not f Is Nothing Then Return f
				End If
			Next
			Return Nothing
		End Function
		''' <summary>
		''' Maps an assembly's simple name to the full name of its factory type. Several entries
		''' also accept the namespace form of the name, and an unknown name returns Nothing, which
		''' makes RegisterFactory scan the exported types.
		''' </summary>
		Private Shared Function GetDbProviderFactoryName(ByVal assemblyName As String) As String
			Select Case assemblyName
				Case "System.Data.SqlClient"
					Return "System.Data.SqlClient.SqlClientFactory"
				Case "Microsoft.Data.SqlClient"
					Return "Microsoft.Data.SqlClient.SqlClientFactory"
				Case "System.Data.SQLite"
					Return "System.Data.SQLite.SQLiteFactory"
				Case "Npgsql"
					Return "Npgsql.NpgsqlFactory"
				Case "MySqlConnector"
					Return "MySqlConnector.MySqlConnectorFactory"
				Case "System.Data.Odbc"
					Return "System.Data.Odbc.OdbcFactory"
				Case "System.Data.OleDb"
					Return "System.Data.OleDb.OleDbFactory"
				Case "MySql.Data", "MySql.Data.MySqlClient"
					Return "MySql.Data.MySqlClient.MySqlClientFactory"
				Case "Oracle.ManagedDataAccess", "Oracle.ManagedDataAccess.Client"
					Return "Oracle.ManagedDataAccess.Client.OracleClientFactory"
				Case "Oracle.DataAccess", "Oracle.DataAccess.Client"
					Return "Oracle.DataAccess.Client.OracleClientFactory"
				Case "IBM.Data.DB2.Core"
					Return "IBM.Data.DB2.Core.DB2Factory"
				Case "IBM.Data.DB2"
					Return "IBM.Data.DB2.DB2Factory"
				Case "NuoDb.Data.Client", "NuoDb.Data.ClientCore"
					Return "NuoDb.Data.Client.NuoDbProviderFactory"
				Case "Snowflake.Data", "Snowflake.Data.Client"
					Return "Snowflake.Data.Client.SnowflakeDbFactory"
				Case "System.Data.SqlServerCe", "System.Data.SqlServerCe.4.0"
					Return "System.Data.SqlServerCe.SqlCeProviderFactory"
				Case "Galtario.Data.Web"
					Return "Galtario.Data.Web.HttpDbFactory"
			End Select
			Return Nothing
		End Function
		Friend Shared Property HideSQLiteMessage As Boolean = True
		''' <summary>
		''' Needs a public static field named Instance, declared on the type itself, whose type
		''' derives from DbProviderFactory; a field typed exactly as DbProviderFactory does not
		''' qualify.
		''' </summary>
		Private Shared Function GetFactoryFromType(ByVal factoryType As Type, ByVal providerName As String) As DbProviderFactory
			Dim fi As FieldInfo = factoryType.GetField("Instance", BindingFlags.DeclaredOnly Or BindingFlags.Static Or BindingFlags.Public)
            If fi Is Nothing OrElse Not fi.FieldType.IsSubclassOf(GetType(DbProviderFactory)) Then
                Return Nothing
            End If
			Dim i As Object
			' For that one provider name, all trace listeners are removed while Instance is read,
			' so output written during the type's initialization is dropped. The Finally block
			' puts them back even if the read throws.
			If HideSQLiteMessage AndAlso providerName = "System.Data.SQLite" Then
				Dim traceListeners As New List(Of TraceListener)
				For n As Integer = 0 To Trace.Listeners.Count - 1
					traceListeners.Add(Trace.Listeners(n))
				Next
				Trace.Listeners.Clear()
				Try
					i = fi.GetValue(Nothing)
				Finally
					For n As Integer = 0 To traceListeners.Count - 1
						Trace.Listeners.Add(traceListeners(n))
					Next
				End Try
			Else
				i = fi.GetValue(Nothing)
			End If

			Dim df As DbProviderFactory = TryCast(i, DbProviderFactory)
			If Not df Is Nothing Then
				Try
					' If registration throws, Nothing is returned even though an instance was
					' obtained.
					DbProviderFactories.RegisterFactory(providerName, df)
					If TraceDynamicAssemblyLoader.Enabled Then
					End If
					Return df
				Catch ex As Exception
				End Try
			End If
			Return Nothing
		End Function
		''' <summary>
		''' Builds the failure message from the provider name, the exception text, the installed
		''' provider list and the executing assembly's path.
		''' </summary>
		Private Shared Function GetFactoryException(ByVal providerName As String, ByVal ex As Exception) As String
			Dim exePath As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath
			Return String.Format(CultureInfo.InvariantCulture, "GetFactory {0} Exception: {1}", providerName, ex.Message) & GetNetProviderList() & " Executable: " & exePath
		End Function
		''' <summary> Returns a string containing a list of .NET providers </summary>
		Private Shared Function GetNetProviderList() As String
			Dim dt As DataTable = DbProviderFactories.GetFactoryClasses
			Dim sb As New Text.StringBuilder
			sb.Append(" Installed .NET Providers: ")
			For Each r As DataRow In dt.Rows
				sb.Append(CStr(r("InvariantName")))
				sb.Append(","c)
			Next
			' Drops the comma appended after the last provider name.
			sb.Remove(sb.Length - 1, 1) ' Remove the last ','
			Return sb.ToString
		End Function
		Public Sub New()
			MyBase.New
		End Sub

	End Class

End Namespace
