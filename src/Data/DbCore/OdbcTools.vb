' Resolves settings of named ODBC data sources, looking first in the Windows registry under
' ODBC.INI and then in db2cli.ini in the user profile, which is read through
' GetPrivateProfileString. Most Dsn* methods pass a list of vendor-specific key names for one
' setting to DsnProperty. DsnProperty tries every key in the registry before trying any key in the
' ini file, so a registry match on a later key beats an ini match on an earlier one. Most lookups
' accept either a bare name or a "DSN=" prefixed name. Off Windows, registry lookups yield
' Nothing.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Namespace Data.DbCore

    Friend NotInheritable Class OdbcTools

        ''' <summary>
        ''' Buffer capacity in characters, passed to GetPrivateProfileString as nSize.
        ''' </summary>
        Private Const MAX_ENTRY As Integer = 32768

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the first non-empty value among the listed keys. Failing that, it takes the text
        ''' after the first '@' in Dbname, e.g. "sales@dbhost" gives "dbhost". An '@' at index 0 is
        ''' ignored and yields Nothing.
        ''' </summary>
        Friend Shared Function DsnServer(dsnName As String) As String

            Dim value = DsnProperty(dsnName, "Server", "DBAlias", "DBQ", "ServerName", "Hostname")
            If Not String.IsNullOrEmpty(value) Then
                Return value
            End If

            ' Firebird etc.
            value = DsnProperty(dsnName, "Dbname")
            If value IsNot Nothing AndAlso value.IndexOf("@"c) > 0 Then
                Return value.Substring(value.IndexOf("@"c) + 1)
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Mirror of DsnServer: from Dbname it keeps the part before '@', e.g. "sales@dbhost" gives
        ''' "sales". Without an '@', the whole Dbname value is returned, which may be Nothing or
        ''' empty.
        ''' </summary>
        Friend Shared Function DsnDatabase(dsnName As String) As String

            Dim value = DsnProperty(dsnName, "Database", "DBAlias", "Initial Catalog")
            If Not String.IsNullOrEmpty(value) Then
                Return value
            End If

            ' Firebird etc.
            value = DsnProperty(dsnName, "Dbname")
            If value IsNot Nothing AndAlso value.IndexOf("@"c) > 0 Then
                Return value.Substring(0, value.IndexOf("@"c))
            End If

            Return value

        End Function

        ''' <summary>
        ''' Reads only the registry. The first key with a non-empty value decides alone: "YES",
        ''' "True" or "T" (any case) gives True, and any other text gives False without checking the
        ''' next key. No value at all gives False.
        ''' </summary>
        Friend Shared Function DsnIntegratedSecurity(dsnName As String) As Boolean

            For Each key In {"Trusted_Connection", "Integrated Security"}

                Dim value = DsnRegistryProperty(dsnName, key)

                If Not String.IsNullOrEmpty(value) Then
                    ' Trusted_Connection: "YES" (Default), "NO"
                    If String.Equals(value, "YES", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(value, "True", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(value, "T", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            Next

            Return False

        End Function

        Friend Shared Function DsnAuthentication(dsnName As String) As String

            ' DB2: https://www.ibm.com/support/knowledgecenter/SSEPGG_9.7.0/com.ibm.db2.luw.apdv.cli.doc/doc/r0000969.html
            Return DsnProperty(dsnName, "Authentication")

        End Function

        Friend Shared Function DsnUserName(dsnName As String) As String

            ' Microsoft: UID
            ' Oracle: User ID, UserID
            ' DB2: UserID
            ' Sybase: UserName, Username
            ' Teradata: LastUser, UserName
            Return DsnProperty(dsnName, "UID", "User ID", "UserID", "UserName", "LastUser", "User")

        End Function

        ''' <summary>
        ''' Registry PWD, then Password. Only PWD is tried in db2cli.ini, so the result may be an
        ''' empty string when the ini has no entry.
        ''' </summary>
        Friend Shared Function DsnPassword(dsnName As String) As String

            For Each key In {"PWD", "Password"}

                ' DB2 store password encrypted in registry:
                ' * Encrypted password stored in file %UserProfile%\db2cli.ini 

                Dim value = DsnRegistryProperty(dsnName, key)

                If Not String.IsNullOrEmpty(value) Then
                    Return value
                End If

            Next

            Return DsnDB2Property(dsnName, "PWD")

        End Function


        ''' <summary>
        ''' Example with "DSN=Sales" and keys Server, DBQ: HKCU/HKLM Sales\Server, then Sales\DBQ,
        ''' then [Sales] Server and [Sales] DBQ in db2cli.ini. Returns Nothing when every lookup is
        ''' empty.
        ''' </summary>
        Friend Shared Function DsnProperty(dsnName As String,
                                    ParamArray propertyNames As String()) As String

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

            ' Windows registry first.

            Dim value As String
            For Each key In propertyNames

                value = DsnRegistryProperty(dsnName, key)

                If Not String.IsNullOrEmpty(value) Then
                    Return value
                End If

            Next

            ' Db2Cli.ini
            Dim fileName As String = DB2IniFile()
            ' Without db2cli.ini the ini pass is skipped entirely.
            If String.IsNullOrEmpty(fileName) Then Return Nothing

            For Each key In propertyNames

                value = IniReadString(fileName, dsnName, key, Nothing)

                If Not String.IsNullOrEmpty(value) Then
                    Return value
                End If

            Next

            Return Nothing

        End Function

        Friend Shared Function DsnRegistryProperty(dsnName As String,
                                            propertyName As String) As String

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

            ' Windows registry first.

            Dim value As String = Nothing

            If OperatingSystem.IsWindows() Then

                ' The HKCU lookup comes first, so a per-user DSN overrides a system DSN of the
                ' same name. A missing key or value comes back as Nothing.
                value = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
                If String.IsNullOrEmpty(value) Then value = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
                Return value

            End If

            Return value

        End Function

        Friend Shared Function DsnDB2Property(dsnName As String,
                                    propertyName As String) As String

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

            ' Section name is the DSN without its prefix.
            Dim fileName As String = DB2IniFile()
            If String.IsNullOrEmpty(fileName) Then Return Nothing

            Return IniReadString(fileName, dsnName, propertyName, Nothing)

        End Function

        ''' <summary>
        ''' The path is built with a backslash separator. It is returned only if the file exists;
        ''' otherwise Nothing, which makes callers skip their ini lookups.
        ''' </summary>
        Friend Shared Function DB2IniFile() As String

            ' Db2Cli.ini
            ' https://www.ibm.com/support/knowledgecenter/en/SSEPGG_9.7.0/com.ibm.db2.luw.apdv.cli.doc/doc/c0004404.html
            ' https://www.ibm.com/support/knowledgecenter/en/SSEPGG_9.7.0/com.ibm.db2.luw.apdv.cli.doc/doc/r0006498.html

            Dim fileName = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\db2cli.ini"
            If File.Exists(fileName) Then Return fileName
            Return Nothing

        End Function

        ''' <summary>
        ''' Reads the "ODBC Data Sources" list, where each value name is a DSN and its data names
        ''' the driver. A null or empty argument returns Nothing before the prefix is stripped.
        ''' </summary>
        Friend Shared Function DsnDriver(dsnName As String) As String

            If String.IsNullOrEmpty(dsnName) Then Return Nothing

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

            ' Windows registry first.

            Dim value As String = Nothing

            If OperatingSystem.IsWindows() Then

                value = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
                If String.IsNullOrEmpty(value) Then value = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
                Return value

            End If

            Return value

        End Function

        ''' <summary>
        ''' The argument, after prefix stripping, is used as a subkey of ODBCINST.INI, and that
        ''' subkey's Driver value is read. The Wow6432Node view is tried when the direct key yields
        ''' nothing.
        ''' </summary>
        Friend Shared Function OdbcDriverFile(dsnName As String) As String

            If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

            ' Windows registry first.

            Dim value As String = Nothing

            If OperatingSystem.IsWindows() Then

                value = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
                If String.IsNullOrEmpty(value) Then value = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing)) ' 64 bit OS
                Return value

            End If

            Return value

        End Function

        ''' <summary>
        ''' Unicode marshalling lets the StringBuilder receive UTF-16 text directly.
        ''' </summary>
        Private NotInheritable Class NativeMethods

            <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
            Friend Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String,
                                                           ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
            End Function

            Private Sub New()
            End Sub

        End Class

        ''' <summary>
        ''' A zero return gives String.Empty rather than defVal or Nothing. DsnProperty skips such
        ''' results with IsNullOrEmpty, but DsnDB2Property passes them through.
        ''' </summary>
        Private Shared Function IniReadString(fileName As String, section As String, key As String, defVal As String) As String

            Dim builder = New StringBuilder(MAX_ENTRY)

            ' Returns the number of characters copied to the buffer;
            ' 0 if the buffer is too small (or entry doesn't exist).
            If NativeMethods.GetPrivateProfileString(section, key, defVal, builder, MAX_ENTRY, fileName) = 0 Then Return String.Empty

            Return builder.ToString()

        End Function

    End Class

End Namespace
