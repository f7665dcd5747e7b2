' Collects every data source the machine offers as pairs of a connection-string key and a display
' name, in a fixed order: registered ADO.NET factories, OLE DB providers, ODBC drivers, then
' system and user ODBC data sources. The OLE DB list comes from a provider enumerator found by
' reflection in the assembly of the System.Data.OleDb factory. The ODBC lists are value names read
' from the Windows registry. The ODBC part is skipped when the System.Data.Odbc factory cannot be
' obtained, and the registry reads give empty lists when not running on Windows.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Data.DbCore

Friend NotInheritable Class DbProviderList

	Private Sub New()
	End Sub

	''' <summary>
	''' Keys are invariant names for ADO.NET entries and connection-string fragments for the rest.
	''' Nothing is deduplicated, so a DSN defined for both the machine and the user appears twice.
	''' </summary>
	Friend Shared Function GetProviders(configureDBF As Boolean, configureExcel As Boolean) As IList(Of KeyValuePair(Of String, String))

		Dim list As New List(Of KeyValuePair(Of String, String))()
		Dim providers As IDictionary(Of String, String)

		' ADO.NET Providers
		providers = NetProviderFactoryClasses()
		For Each item As KeyValuePair(Of String, String) In providers
			list.Add(New KeyValuePair(Of String, String)(item.Key, item.Value))
		Next

		' OLE DB Providers
		providers = OleDbProviderDictionary()
		For Each item As KeyValuePair(Of String, String) In providers
			' Jet and ACE providers appear only as dBASE, Excel or delimited-text variants. With
			' both flags False they are left out entirely, and configureExcel adds two entries.
			If (String.Equals(item.Key, "Microsoft.Jet.OLEDB.4.0", StringComparison.OrdinalIgnoreCase) OrElse
				item.Key.StartsWith("Microsoft.ACE.OLEDB.", StringComparison.OrdinalIgnoreCase)) Then
				If configureDBF Then
					list.Add(New KeyValuePair(Of String, String)($"Provider={item.Key};Extended Properties=dBASE IV", item.Value))
				End If
				If configureExcel Then
					list.Add(New KeyValuePair(Of String, String)($"Provider={item.Key};Extended Properties=Excel 12.0", item.Value))
					list.Add(New KeyValuePair(Of String, String)($"Provider={item.Key};Extended Properties=""text;HDR=Yes;FMT=Delimited""", item.Value))
				End If
			Else
				list.Add(New KeyValuePair(Of String, String)($"Provider={item.Key}", item.Value))
			End If
		Next

		' ODBC Drivers
		If Not OdbcAvailable() Then
			Return list
		End If

		Dim driverList As IList(Of String) = OdbcDriverList()
		For Each item As String In driverList
			' A driver name that contains a semicolon is wrapped in braces so the semicolon is not
			' read as a connection-string separator, giving for example Driver={A;B}.
			If item.IndexOf(";"c) > 0 Then
				list.Add(New KeyValuePair(Of String, String)("Driver={" & item & "}", item))
			Else
				list.Add(New KeyValuePair(Of String, String)("Driver=" & item, item))
			End If
		Next

		' ODBC Sources
		Dim sourceList As IList(Of String) = OdbcSystemDsnList()
		For Each item As String In sourceList
			list.Add(New KeyValuePair(Of String, String)("DSN=" & item, item))
		Next
		sourceList = OdbcUserDsnList()
		For Each item As String In sourceList
			list.Add(New KeyValuePair(Of String, String)("DSN=" & item, item))
		Next
		Return list

	End Function


	'  *****  ADO.NET PROVIDER CONFIGURATION  *****

	''' <summary>
	''' List of available ADO.NET Providers. The list contains every provider that has been registered in the
	''' DbProviderFactories but also all informed providers in the configure files.
	''' </summary>
	Private Shared Function NetProviderFactoryClasses() As IDictionary(Of String, String)

		' Any exception, such as a repeated invariant name in Add, ends the scan and returns the
		' entries gathered so far. A display name may be Nothing when the fallback does not know
		' the provider.
		Dim providerDic As New Dictionary(Of String, String)
		Dim dt As DataTable

		Try
			dt = DbProviderFactories.GetFactoryClasses()
			For Each dr As DataRow In dt.Rows
				Dim invariantName As String = CStr(dr("InvariantName"))
				Dim providerName As String = CStr(dr("Name"))
				If String.IsNullOrEmpty(providerName) Then
					providerName = GetProviderName(invariantName)
				End If
				providerDic.Add(invariantName, providerName)
			Next
		Catch ex As Exception
		End Try

		Return providerDic

	End Function

	''' <summary>
	''' Supplies fallback display names for invariant names whose factory row has an empty Name;
	''' unlisted names give Nothing.
	''' </summary>
	Private Shared Function GetProviderName(invariantName As String) As String
		Select Case invariantName
			Case "System.Data.SqlClient"
				Return "SqlClient Data Provider"
			Case "Microsoft.Data.SqlClient"
				Return "Microsoft SqlClient Data Provider"
			Case "System.Data.SQLite"
				Return "SQLite Data Provider"
			Case "Npgsql"
				Return "Npgsql Data Provider"
			Case "MySqlConnector"
				Return "MySqlConnector"
			Case "MySql.Data", "MySql.Data.MySqlClient"
				Return "MySQL Data Provider"
			Case "Oracle.ManagedDataAccess", "Oracle.ManagedDataAccess.Client"
				Return "ODP.NET, Managed Driver"
			Case "Oracle.DataAccess", "Oracle.DataAccess.Client"
				Return "Oracle Data Provider for .NET"
			Case "IBM.Data.DB2.Core"
				Return "IBM.Data.DB2.Core.DB2Factory"
			Case "IBM.Data.DB2"
				Return "IBM.Data.DB2.DB2Factory"
			Case "NuoDb.Data.Client", "NuoDb.Data.ClientCore"
				Return "NuoDB Data Provider"
			Case "Snowflake.Data", "Snowflake.Data.Client"
				Return "Snowflake Connector for .NET"
			Case "System.Data.SqlServerCe", "System.Data.SqlServerCe.4.0"
				Return "Microsoft SQL Server Compact Data Provider 4.0"
			Case Else
				Return Nothing
		End Select
	End Function


	'  *****  OLE DB PROVIDER CONFIGURATION  *****

	''' <summary>
	''' Gets the list of all the OLE DB providers installed in the current machine
	''' </summary>
	Friend Shared Function OleDbProviderDictionary() As IDictionary(Of String, String)

		Dim providerDic As New Dictionary(Of String, String)
		Dim providerName As String = Nothing
		Dim dbFactory As DbProviderFactory = DynamicAssemblyLoader.GetFactory("System.Data.OleDb", providerName)

		If dbFactory Is Nothing Then
			Return providerDic
		End If

		' Gets the provider Enumerator in the dotnet private DLL
		Dim factoryType As Type = dbFactory.GetType()
		' The enumerator type is looked up by name in the factory's own assembly, so OLE DB
		' providers are listed only when that assembly exposes the type and its static
		' GetRootEnumerator method.
		Dim enumeratorType As Type = factoryType.Assembly.GetType("System.Data.OleDb.OleDbEnumerator")
		Dim getRootEnumerator As MethodInfo = If(enumeratorType Is Nothing, Nothing, DirectCast(enumeratorType.GetMethod("GetRootEnumerator"), MethodInfo))
		If getRootEnumerator Is Nothing Then
			Return providerDic
		End If

		' Get the list of providers with the enumeration
		Using rsProviders As IDataReader = TryCast(getRootEnumerator.Invoke(Nothing, Nothing), IDataReader)
		Do While rsProviders.Read()
			' Only rows whose SOURCES_TYPE is 1 are kept. Assigning through Item means a repeated
			' name keeps the last description.
			If CInt(rsProviders("SOURCES_TYPE")) = 1 Then
				providerDic.Item(CStr(rsProviders("SOURCES_NAME"))) = CStr(rsProviders("SOURCES_DESCRIPTION"))
			End If
		Loop
		End Using

		Return providerDic

	End Function


	'  *****  ODBC CONFIGURATION  *****

	Friend Shared Function OdbcAvailable() As Boolean
		Dim providerName As String = Nothing
		' ODBC counts as available only when the System.Data.Odbc factory can be obtained.
		Dim dbFactory As DbProviderFactory = DynamicAssemblyLoader.GetFactory("System.Data.Odbc", providerName)
		Return (dbFactory IsNot Nothing)
	End Function

	Friend Shared Function OdbcDriverList() As IList(Of String)
		Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers")
	End Function

	Friend Shared Function OdbcSystemDsnList() As IList(Of String)
		Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
	End Function

	Friend Shared Function OdbcUserDsnList() As IList(Of String)
		Return RegistryValueList("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources")
	End Function

	''' <summary>
	''' Walks the path one segment at a time, starting from the hive named by the first segment
	''' (matched without regard to case) and closing each parent once its child is opened. An
	''' unknown hive or a missing subkey gives an empty list. The result holds value names, not
	''' their data.
	''' </summary>
	Private Shared Function RegistryValueList(key As String) As IList(Of String)

		Dim resultList As New List(Of String)()

		If OperatingSystem.IsWindows Then
			Dim keys() As String = key.Split("\"c)
			Dim reg As Microsoft.Win32.RegistryKey
			Select Case UCase(keys(0))
				Case "HKEY_LOCAL_MACHINE"
					reg = Microsoft.Win32.Registry.LocalMachine
				Case "HKEY_CURRENT_USER"
					reg = Microsoft.Win32.Registry.CurrentUser
				Case "HKEY_CLASSES_ROOT"
					reg = Microsoft.Win32.Registry.ClassesRoot
				Case "HKEY_CURRENT_CONFIG"
					reg = Microsoft.Win32.Registry.CurrentConfig
				Case Else
					Return resultList
			End Select
			For i As Integer = 1 To keys.Length - 1
				Dim parentKey As Microsoft.Win32.RegistryKey = reg
				Try
					reg = parentKey.OpenSubKey(keys(i))
				Finally
					parentKey.Close()
				End Try
				If reg Is Nothing Then
					Return resultList
				End If
			Next
			Try
				For Each item As String In reg.GetValueNames()
					resultList.Add(item)
				Next
			Finally
				reg.Close()
			End Try
		End If

		Return resultList

	End Function

End Class

End Namespace
