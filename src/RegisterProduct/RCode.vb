' Builds a registration code from a product code and a licensee name, and checks a given code
' against them. PCode supplies a product number and a 32-bit key. Key bytes are interleaved with
' one-byte XOR checksums of the licensee, Processor, System and the first Ethernet MAC address to
' form eight bytes. Those bytes are printed as two zero-padded 10-digit numbers after the 3-digit
' product number. Verify first compares whole strings, then unpacks the digits and accepts a code
' when product, key, licensee checksum and System checksum match.
Imports System.Globalization
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace RegisterProduct
  Friend NotInheritable Class RCode

    Private Sub New()
    End Sub

    Friend Shared Function Code(ByVal productCode As String, ByVal Licensee As String) As String
      Dim pc = New PCode(productCode)
      Dim pkb = BitConverter.GetBytes(pc.Key)
      Dim b = New Byte(7) {}
      b(0) = pkb(0)
      b(1) = pkb(1)
      b(2) = CalcCRC(Licensee)
      b(3) = CalcCRC(Processor)
      b(4) = pkb(2)
      b(5) = pkb(3)
      b(6) = CalcCRC(System)
      b(7) = CalcCRC(MacAddress)
      ' Dashes are inserted from the highest position down so earlier positions do not shift. The
      ' 23 digits end up grouped 5-5-5-5-3.
      Return (pc.Product.ToString(CultureInfo.InvariantCulture).PadLeft(3, "0"c) & BitConverter.ToUInt32(b, 0).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c) & BitConverter.ToUInt32(b, 4).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c)).Insert(20, "-").Insert(15, "-").Insert(10, "-").Insert(5, "-")
    End Function

    Friend Shared Function Verify(ByVal productCode As String, ByVal regCode As String, ByVal Licensee As String) As Boolean
      Try
        Dim requiredCode = Code(productCode, Licensee)
        'Common case
        If requiredCode = regCode Then Return True
        ' Without dashes, digits 0-2 are the product, 3-12 the first UInt32 and 13-22 the second,
        ' matching the layout built by Code.
        regCode = regCode.Replace("-", "")
        Dim pc As Byte = Byte.Parse(regCode.Substring(0, 3), CultureInfo.InvariantCulture)
        Dim pk As UInt32
        Dim c1, c2 As Byte
        Dim a As UInt32 = UInt32.Parse(regCode.Substring(3, 10), CultureInfo.InvariantCulture)
        Dim b As UInt32 = UInt32.Parse(regCode.Substring(13, 10), CultureInfo.InvariantCulture)
        Dim baca As Byte() = BitConverter.GetBytes(a)
        Dim bacb As Byte() = BitConverter.GetBytes(b)
        ' This undoes Code's layout: byte 2 of each half holds the licensee and System checksums.
        ' Key bytes 2 and 3 sit at bytes 0-1 of the second half and are copied back into the first
        ' half to rebuild the key.
        c1 = baca(2)
        c2 = bacb(2)
        baca(2) = bacb(0)
        baca(3) = bacb(1)
        pk = BitConverter.ToUInt32(baca, 0)
        Dim pc2 = New PCode(productCode)
        Dim res As Integer = 0
        ' Each match adds its own bit, so 15 means all four match. The processor and MAC checksums
        ' are never compared on this path.
        res += If(pc = pc2.Product, 1, 0)
        res += If(pk = pc2.Key, 2, 0)
        res += If(c1 = CalcCRC(Licensee), 4, 0)
        res += If(c2 = CalcCRC(System), 8, 0)
        If res = 15 Then Return True
      Catch exc As ArgumentException
      Catch exc As NullReferenceException
      Catch exc As InvalidCastException
      End Try
      Return False
    End Function

    ''' <summary>
    ''' XORs the ASCII bytes with spaces removed, so "A B" and "AB" both give 0x41 xor 0x42 = 3.
    ''' Nothing and the empty string both give 0.
    ''' </summary>
    Private Shared Function CalcCRC(ByVal s As String) As Byte
      CalcCRC = Nothing
      If s Is Nothing Then Exit Function
      Dim enc As ASCIIEncoding = New ASCIIEncoding()
      Dim b As Byte() = enc.GetBytes(s.Replace(" ", ""))
      Dim i As Integer
      For i = 0 To b.Length - 1
        CalcCRC = CalcCRC Xor b(i)
      Next
    End Function

    Private Shared Function CalcCRC(ByVal bytes As Byte()) As Byte
      CalcCRC = Nothing
      If bytes Is Nothing Then Exit Function
      Dim i As Integer
      For i = 0 To bytes.Length - 1
        CalcCRC = CalcCRC Xor bytes(i)
      Next
    End Function

    Friend Shared Function GetInstallId(ByVal dt As Date) As Integer
      ' The date checksum fills bits 8-15 and the processor checksum bits 0-7, so the result lies
      ' in 0..65535.
      Return (CInt(CalcCRC(BitConverter.GetBytes(dt.ToBinary()))) << 8) + CalcCRC(Processor)
    End Function

    Friend Shared Function VerifyInstallId(ByVal dt As Date, ByVal installId As Integer) As Boolean
      Return installId = GetInstallId(dt)
    End Function

    Private Shared ReadOnly Property Processor() As String
      Get
        Return String.Empty
      End Get
    End Property

    Private Shared ReadOnly Property System() As String
      Get
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Uses the first Ethernet adapter in enumeration order. When no adapter is found it returns
    ''' Nothing, which CalcCRC turns into 0.
    ''' </summary>
    Private Shared ReadOnly Property MacAddress() As Byte()
      Get
        Dim NICs As NetworkInterface()
        Try
          NICs = NetworkInterface.GetAllNetworkInterfaces
        Catch exc As NetworkInformationException
          Return Nothing
        End Try

        If NICs Is Nothing Then Return Nothing
        If NICs.Length < 1 Then Return Nothing
        For Each adapter As NetworkInterface In NICs
          If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
            'Return only the first MAC address
            Dim phy = adapter.GetPhysicalAddress
            Return phy.GetAddressBytes()
          End If
        Next

        Return Nothing
      End Get
    End Property

  End Class

End Namespace
