' Shared, replaceable delegates through which authentication data protects and unprotects secrets.
' Each defaults to an identity function, so until a caller assigns other implementations every
' value passes through unchanged.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Data.WebAuth
Friend Class AuthSecurity

  Public Delegate Function ProtectFunction(value As String) As String
  Public Delegate Function UnprotectFunction(edata As String, ByRef data As String) As Boolean

  Friend Shared Protect As ProtectFunction = AddressOf NonEncryptedValue
  Friend Shared Unprotect As UnprotectFunction = AddressOf NonEncryptedValue
  Friend Shared GetAppProtectedValue As ProtectFunction = AddressOf NonEncryptedValue
  Friend Shared GetUserProtectedValue As ProtectFunction = AddressOf NonEncryptedValue
  Friend Shared GetUnprotectedValue As ProtectFunction = AddressOf NonEncryptedValue

  Private Shared Function NonEncryptedValue(value As String) As String
    Return value
  End Function

  ''' <summary>
  ''' Default unprotect copies the input to the output and always reports success.
  ''' </summary>
  Private Shared Function NonEncryptedValue(edata As String, ByRef data As String) As Boolean
    data = edata
    Return True
  End Function

End Class
End Namespace
