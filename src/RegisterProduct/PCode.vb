Imports System.Security.Cryptography

Namespace RegisterProduct
  ''' <summary>
  ''' Parses an 18-character code, ignoring dashes, into a product byte, two keys and a check byte.
  ''' IsCrcOk records whether the check byte matches, and VerifyCode also tests Key2 against a SHA-1
  ''' hash of Key1 and the product.
  ''' </summary>
  Friend Class PCode

    Friend Sub New(ByVal value As String)
      IsCrcOk = ParseCode(value)
    End Sub

    Private _Product As Byte
    Private _Key1 As UInteger
    Private _Key2 As UInteger
    Private _CRC As Byte

    Friend ReadOnly Property IsCrcOk As Boolean

    Friend ReadOnly Property Product As Byte
      Get
        Return _Product
      End Get
    End Property

    Friend ReadOnly Property Key As UInteger
      Get
        Return _Key1
      End Get
    End Property

    Private Function ParseCode(ByVal code As String) As Boolean
      If String.IsNullOrWhiteSpace(code) Then Return False

      code = code.Trim().Replace("-", "")
      ' Layout: 2 characters for the product, 7 for Key1, 7 for Key2, 2 for the check byte.
      If code.Length <> 18 Then Return False

      Try
        ' Extract product and key from coupon
        _Product = CByte(Base32ToDec(code.Substring(0, 2)))
        _Key1 = Base32ToDec(code.Substring(2, 7))
        _Key2 = Base32ToDec(code.Substring(9, 7))
        _CRC = CByte(Base32ToDec(code.Substring(16, 2)))

        ' Check CRC
        Return (_CRC = CalcCRC(code))

      Catch ex As ArgumentException
        ' Something is missing
      Catch ex As OverflowException
        ' Base32 value out of range
      Catch ex As NullReferenceException
        ' No value received
      End Try
      Return False

    End Function

    Friend Function VerifyCode() As Boolean

      If Not IsCrcOk Then Return False

      ' Reconstruct Key1 value
      Dim d() As Byte = BitConverter.GetBytes(_Key1)
      ' Grows the four Key1 bytes to five so the product becomes the last hashed byte;
      ' BitConverter uses the machine's byte order.
      ReDim Preserve d(4)
      d(4) = _Product

      ' Calculate Key2 value
      Using sha As SHA1 = SHA1.Create()

        ' Calculate the hash value
        Dim h() As Byte = sha.ComputeHash(d)

        ' Compare the hash part
        If BitConverter.ToUInt32(h, 1) <> _Key2 Then
          Return False
        End If

      End Using

      Return True

    End Function

    Private Shared Function CalcCRC(ByVal value As String) As Byte
      Dim d() As Byte
      Dim r As Byte

      r = 0
      If value Is Nothing Then Return r

      ' XOR of the ASCII bytes of the first 16 characters, excluding the two check characters;
      ' dashes are already gone by this point.
      d = Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))

      Dim ctd As Integer = d.Length - 1
      Dim i As Integer = 0

      Do While i <= ctd
        r = r Xor d(i)
        i += 1
      Loop

      Return r

    End Function

    Private Shared Function Base32ToDec(ByVal value As String) As UInteger
      Dim s As String = "2346789BCDFGHJKMPQRTVWXY" '24 chars
      Dim r As UInteger = 0

      Dim vtd As Integer = value.Length - 1
      Dim i As Integer = 0

      Do While i <= vtd
        ' The base is the alphabet length, 24, so "23" gives 0*24+0=0, then 0*24+1=1. Arithmetic
        ' widens to Long, and CUInt throws OverflowException when a seven-character value exceeds
        ' the UInteger range, which ParseCode catches.
        r = CUInt(r * s.Length)
        r = CUInt(r + s.IndexOf(value(i)))
        i += 1
      Loop

      Return r

    End Function

  End Class
End Namespace
