Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Namespace Data.WebAuth
  Friend NotInheritable Class WebAuthSecurity

    ' Notes:
    ' This encryption has been implemented WITHOUT ANY SECURITY ASSESSMENT for simplicity of direct use within ADO.NET.
    ' It remains highly unsecure against targeted attacks, because it's easy to discover the key when all
    ' the components that contribute to it are part of your client source code or assembly.
    ' If you want to encrypt the value, you should use an encryption algorithm that suits your
    ' needs, including a secure key management.

#Region " Data protection "

    Private Shared ReadOnly Entropy As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

    Shared Sub New()
      ' Define WebAuthSecurity values
      DataComplete = True
      Salt = StringToSecureString("oYGHMeyKJuBq")
      Iterations = 1013
      IV = StringToSecureString("vbX7ZyRnIm8=")
      Password = StringToSecureString("WebAuthClient")
    End Sub

    Private Sub New()
      ' no instances, class for shared methods only
    End Sub

    <DebuggerStepThrough> _
    Public Shared Function StringToSecureString(ByVal value As String) As SecureString
      If String.IsNullOrEmpty(value) Then
        Return Nothing
      End If

      Dim password As SecureString = Nothing
      Try
        password = New SecureString
        For Each charValue As Char In value
          password.AppendChar(charValue)
        Next

        Return password

      Catch ex As Exception
        If password IsNot Nothing Then password.Dispose()
        Throw
      End Try

    End Function

    <DebuggerStepThrough> _
    Public Shared Function SecureStringToString(ByVal value As SecureString) As String
      If value Is Nothing Then
        Return Nothing
      End If

      Dim bStr As IntPtr = Marshal.SecureStringToBSTR(value)
      Dim retval As String = Marshal.PtrToStringBSTR(bStr)

      Marshal.ZeroFreeBSTR(bStr)
      Return retval
    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Protect(ByVal value As SecureString) As String

      If value Is Nothing OrElse value.Length = 0 Then Return Nothing
      Return Protect(SecureStringToString(value))

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Protect(ByVal value As String) As String

      If String.IsNullOrEmpty(value) Then Return Nothing
      Try
        If OperatingSystem.IsWindows() Then
          ' Not yet available, so no encrypting.
          Return value
        End If
        Return Nothing
      Catch ex As FormatException
        ' "There are invalid characters in the specified string."
      Catch ex As CryptographicException
        ' Catch exceptions such as badly formatted strings.
      Catch ex As ArgumentException
        ' "Value was invalid". Depends on the algorithm used.
      Catch ex As NotSupportedException
        ' For example "provider not available".
      Catch ex As OutOfMemoryException
        ' "Insufficient memory".
      End Try
      Return Nothing

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Unprotect(ByVal edata As String, ByRef data As SecureString) As Boolean

      If String.IsNullOrEmpty(edata) Then Return True

      ' Decrypt the value
      Dim value As String = Nothing
      If Not Unprotect(edata, value) Then
        Return False
      End If

      data = StringToSecureString(value)
      Return True

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Unprotect(ByVal edata As String, ByRef data As String) As Boolean

      If String.IsNullOrEmpty(edata) Then
        Return True
      End If

      Try
        If OperatingSystem.IsWindows() Then
          ' Not yet available, so no decrypting.
          Return False
        End If
        Return False
      Catch ex As FormatException
        ' "There are invalid characters in the specified string."
      Catch ex As CryptographicException
        ' Catch exceptions such as badly formatted strings.
      Catch ex As ArgumentException
        ' "Value was invalid". Depends on the algorithm used.
      Catch ex As NotSupportedException
        ' For example "provider not available".
      Catch ex As OutOfMemoryException
        ' "Insufficient memory".
      End Try
      Return False

    End Function

#End Region

#Region " Encryption code for User parameters encryption "

    Friend Shared Property DataComplete As Boolean

    Friend Shared Property Salt As SecureString

    Friend Shared Property Iterations As Integer

    Friend Shared Property IV As SecureString

    Friend Shared Property Password As SecureString

    <DebuggerStepThrough> _
    Friend Shared Function Encrypt(ByVal value As SecureString) As String

      If value Is Nothing OrElse value.Length = 0 Then Return Nothing
      Dim v As String = SecureStringToString(value)

      Return Encrypt(v)

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Encrypt(ByVal value As String) As String

      If String.IsNullOrEmpty(value) Then Return Nothing

      Dim uKey As Rfc2898DeriveBytes = Nothing
      Dim des As TripleDES = Nothing
      Dim m As MemoryStream = Nothing

      Try
        ' Prepare the key
        uKey = New Rfc2898DeriveBytes(SecureStringToString(Password),
                                      Convert.FromBase64String(SecureStringToString(Salt)),
                                      Iterations)
        des = TripleDES.Create()

        Dim cn As CryptoStream
        Dim cryptor As ICryptoTransform =
          des.CreateEncryptor(uKey.GetBytes(16), Convert.FromBase64String(SecureStringToString(IV)))

        ' Perform the Encryption process
        m = New MemoryStream()
        cn = New CryptoStream(m, cryptor, CryptoStreamMode.Write)

        Dim clearData As Byte() = Encoding.UTF8.GetBytes(value)
        cn.Write(clearData, 0, clearData.Length)
        cn.FlushFinalBlock()

        uKey.Reset()

        Dim data As Byte() = m.ToArray()
        m.Close()
        m = Nothing

        Return Convert.ToBase64String(data)

      Catch ex As FormatException
        ' "There are invalid characters in the specified string."
      Catch ex As CryptographicException
        ' Catch exceptions such as badly formatted strings.
      Catch ex As ArgumentException
        ' "Value was invalid". Depends on the algorithm used.
      Catch ex As NotSupportedException
        ' For example "provider not available".
      Finally
        If uKey IsNot Nothing Then uKey.Dispose()
        If des IsNot Nothing Then des.Dispose()
        If m IsNot Nothing Then m.Dispose()
      End Try
      Return Nothing

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Decrypt(ByVal edata As String, ByRef data As SecureString) As Boolean

      ' Decrypt the value
      Dim value As String = Nothing
      If Not Decrypt(edata, value) Then
        Return False
      End If

      data = StringToSecureString(value)
      Return True

    End Function

    <DebuggerStepThrough> _
    Friend Shared Function Decrypt(ByVal edata As String, ByRef data As String) As Boolean

      If String.IsNullOrEmpty(edata) Then
        data = Nothing
        Return True
      End If

      Dim uKey As Rfc2898DeriveBytes = Nothing
      Dim des As TripleDES = Nothing
      Dim m As MemoryStream = Nothing

      Try
        ' Prepare the key
        uKey = New Rfc2898DeriveBytes(SecureStringToString(Password),
                                      Convert.FromBase64String(SecureStringToString(Salt)),
                                      Iterations)
        des = TripleDES.Create()

        Dim cn As CryptoStream
        Dim cryptor As ICryptoTransform =
          des.CreateDecryptor(uKey.GetBytes(16), Convert.FromBase64String(SecureStringToString(IV)))

        ' Perform the Decryption process
        m = New MemoryStream()
        cn = New CryptoStream(m, cryptor, CryptoStreamMode.Write)

        Dim clearData As Byte() = Convert.FromBase64String(edata)
        cn.Write(clearData, 0, clearData.Length)
        cn.FlushFinalBlock()

        uKey.Reset()

        data = Encoding.UTF8.GetString(m.ToArray())
        m.Close()
        m = Nothing

        Return True

      Catch ex As FormatException
        ' "There are invalid characters in the specified string."
      Catch ex As CryptographicException
        ' Catch exceptions such as badly formatted strings.
      Catch ex As ArgumentException
        ' "Value was invalid". Depends on the algorithm used.
      Catch ex As NotSupportedException
        ' For example "provider not available".
      Finally
        If uKey IsNot Nothing Then uKey.Dispose()
        If des IsNot Nothing Then des.Dispose()
        If m IsNot Nothing Then m.Dispose()
      End Try
      data = Nothing
      Return False

    End Function

#End Region

#Region " Generic Encryption access methods "

    Private Const AppEncryptedPrefix As String = "AppEncrypted@"
    Private Const UserEncryptedPrefix As String = "UsrEncrypted@"
    Private Const EncryptedPrefixLength As Integer = 13 'AppEncrypted@ and UsrEncrypted@ have the same length

    Friend Shared Function GetAppProtectedValue(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return Nothing
      If value.StartsWith(AppEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then Return value 'no encryption for already protected data
      Dim uValue As String = Encrypt(value)
      If String.IsNullOrEmpty(uValue) Then Return Nothing
      Return AppEncryptedPrefix & uValue
    End Function

    Friend Shared Function GetUserProtectedValue(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return Nothing
      If value.StartsWith(UserEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then Return value 'no encryption for already protected data
      Dim uValue As String = Protect(value)
      If String.IsNullOrEmpty(uValue) Then Return Nothing
      Return UserEncryptedPrefix & uValue
    End Function

    Friend Shared Function GetUnprotectedValue(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return Nothing
      If value.Length < EncryptedPrefixLength OrElse value.Chars(EncryptedPrefixLength - 1) <> "@"c Then
        'Not encrypted with current format
        Return value
      ElseIf value.StartsWith(AppEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
        'Uses application encryption
        Dim uValue As String = Nothing
        If Decrypt(value.Substring(EncryptedPrefixLength), uValue) Then Return uValue
        Return Nothing
      ElseIf value.StartsWith(UserEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
        'Uses user encryption
        Dim uValue As String = Nothing
        If Unprotect(value.Substring(EncryptedPrefixLength), uValue) Then Return uValue
        Return Nothing
      End If
      'Not encrypted with current format
      Return value
    End Function

#End Region

#Region " Methods used to change encryption shared "

    Friend Shared Sub SetWebAuthSecurity()
      ' Redirect call to implemented data protection
      AuthSecurity.Protect = AddressOf Protect
      AuthSecurity.Unprotect = AddressOf Unprotect
      AuthSecurity.GetAppProtectedValue = AddressOf GetAppProtectedValue
      AuthSecurity.GetUserProtectedValue = AddressOf GetUserProtectedValue
      AuthSecurity.GetUnprotectedValue = AddressOf GetUnprotectedValue

      Salt.Clear()
      IV.Clear()
      Password.Clear()
      DataComplete = False

      Salt.AppendChar("4"c)
      IV.AppendChar("K"c)
      Password.AppendChar("8"c)
      Salt.AppendChar("n"c)
      IV.AppendChar("B"c)
      Password.AppendChar("h"c)
      Salt.AppendChar("C"c)
      IV.AppendChar("7"c)
      Password.AppendChar("C"c)
      Salt.AppendChar("T"c)
      IV.AppendChar("M"c)
      Password.AppendChar("T"c)
      Salt.AppendChar("N"c)
      IV.AppendChar("/"c)
      Password.AppendChar("/"c)
      Salt.AppendChar("I"c)
      IV.AppendChar("7"c)
      Password.AppendChar("7"c)
      Salt.AppendChar("G"c)
      IV.AppendChar("A"c)
      Password.AppendChar("A"c)
      Salt.AppendChar("f"c)
      IV.AppendChar("m"c)
      Password.AppendChar("f"c)

      Iterations += 21
      Salt.AppendChar("r"c)
      IV.AppendChar("r"c)
      Password.AppendChar("Y"c)
      Iterations -= 17
      Salt.AppendChar("f"c)
      IV.AppendChar("3"c)
      Password.AppendChar("="c)
      Iterations += 3

      Salt.AppendChar("Y"c)
      IV.AppendChar("A"c)
      Salt.AppendChar("A"c)
      IV.AppendChar("="c)

      DataComplete = True

    End Sub

#End Region

  End Class

End Namespace
