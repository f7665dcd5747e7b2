' Checks an activation code against a registration code. The first three digits of the
' registration code give a product number, and that number decides whether the activation code
' must start with the current major version. An optional date inside the activation code must not
' have passed. Everything up to the last dot of the activation code is moved onto the front of the
' registration code. The text after that dot is decoded from Base64 and verified as an RSA PKCS#1
' signature over the SHA-1 hash of the combined string's ASCII bytes.
Imports System.Globalization
Imports System.Security.Cryptography

Namespace RegisterProduct
  Friend NotInheritable Class ACode

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when every format, version, date and signature check passes.
    ''' </summary>
    Friend Shared Function Verify(ByVal regCode As String, ByVal actCode As String, ByVal majorVersion As Integer) As Boolean
       If String.IsNullOrEmpty(regCode) OrElse String.IsNullOrEmpty(actCode) Then Return False
       Dim productNo As Byte
       ' The registration code must have at least three characters. "153…" gives product 153,
       ' while "300…" fails the Byte parse and returns False.
       If Not Byte.TryParse(regCode.Substring(0, 3), NumberStyles.Integer, CultureInfo.InvariantCulture, productNo) Then Return False  'Invalid product code

       'Check product version
       Dim mustCheck As Boolean = True
       ' Product numbers not listed keep mustCheck True. A listed group skips the version check
       ' only below its threshold: product 151 with major version 3 gives False, and with version
       ' 4 gives True.
       Select Case productNo
         Case 100, 101, 102
           mustCheck = majorVersion >= 7
         Case 120, 121, 122, 124, 145, 146, 147, 149
           mustCheck = majorVersion >= 5
         Case 151, 152, 153, 155, 156, 157
           mustCheck = majorVersion >= 4
         Case 168, 169, 172, 174, 180, 181, 182
           mustCheck = majorVersion >= 2
         Case 195, 196, 197, 200, 201, 202, 216, 217, 218, 223, 224
           mustCheck = True
       End Select


       ' The dot must come after the first character; a leading dot takes the ElseIf branch.
       Dim i As Integer = actCode.LastIndexOf("."c)
       If i > 0 Then 'Maybe version is inside the activation code
         Dim actVer As Boolean = actCode.StartsWith(String.Format(CultureInfo.InvariantCulture, "{0}.", majorVersion), StringComparison.Ordinal)

         If mustCheck AndAlso Not actVer Then Return False
         Dim parts = actCode.Split("."c)
         If parts.Length > 3 Then Return False  'Wrong action code format
         Dim dtStr As String = Nothing
         ' Three parts read as version.date.signature. Two parts without a version check read as
         ' date.signature. Two parts with a version check read as version.signature, with no date.
         If parts.Length = 3 Then
           dtStr = parts(1)
         ElseIf Not mustCheck Then
           dtStr = parts(0)
         End If
         If Not String.IsNullOrEmpty(dtStr) Then
           Dim dt As DateTime
           If Not DateTime.TryParseExact(dtStr, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return False    'Wrong action code format
           ' A code dated D is accepted until midnight at the end of D, because it is compared
           ' against D plus one day at 00:00.
           If DateTime.Compare(DateTime.Now, dt.AddDays(1)) > 0 Then Return False  'Code expired
         End If
         ' With actCode "7.SIG", the signed text becomes "7." plus the registration code, and only
         ' "SIG" is decoded as the signature.
         regCode = actCode.Substring(0, i + 1) & regCode
         actCode = actCode.Substring(i + 1)
       ElseIf mustCheck Then
         ' Without a dot no version can be read, so products that require one are rejected.
         Return False
       End If


       Try
         Dim publickey As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
         Dim rawBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(regCode)
         Dim hashBytes As Byte()
         Using SHA1 As SHA1 = SHA1.Create
           hashBytes = SHA1.ComputeHash(rawBytes)
         End Using

         Using RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider
           RSA.FromXmlString(publickey)
           Dim rsadf As RSAPKCS1SignatureDeformatter = New RSAPKCS1SignatureDeformatter(RSA)
           rsadf.SetHashAlgorithm("SHA1")
           ' Non-Base64 text throws FormatException here; it is caught below and turns into False.
           Dim byteSignature As Byte() = Convert.FromBase64String(actCode)
           Return rsadf.VerifySignature(hashBytes, byteSignature)
         End Using
       Catch exc As CryptographicException
       Catch exc As ArgumentException
       Catch exc As FormatException
       End Try

       Return False
    End Function

  End Class

End Namespace
