' Converts GUIDs between the .NET Guid and a 16-byte layout holding the text-order bytes with the
' first three groups reordered as third, second, first. ParseMySqlUuid1 builds the bytes and
' FormatMySqlUuid1 turns them back into text; values of any other shape pass through unchanged.
Namespace Data.DbCore

    Friend Class MySqlConvert
        Friend Shared Function FormatMySqlUuid1(value As Object) As Object
            Dim bin = TryCast(value, Byte())
            ' Only a 16-byte array is converted; anything else, including Nothing, is returned as
            ' it is.
            If bin IsNot Nothing AndAlso bin.Length = 16 Then
                Dim uuid = BinToUuid1(bin)
                Return uuid.ToString()
            Else
                Return value
            End If
        End Function

        Friend Shared Function ParseMySqlUuid1(value As Object) As Object
            If value Is Nothing Then
                Return Nothing
            End If
            If TypeOf value Is Guid Then
                Return UuidToBin1(CType(value, Guid))
            Else
                Dim str = TryCast(value, String)
                Dim uuid As Guid
                If str IsNot Nothing AndAlso Guid.TryParse(str, uuid) Then
                    Return UuidToBin1(uuid)
                Else
                    Return value
                End If
            End If
        End Function

        Friend Shared Function BinToUuid1(b As Byte()) As Guid
            If b.Length = 16 Then
                ' Inverse of UuidToBin1: reversing bytes 0 to 7 turns the stored third, second and
                ' first groups into the little-endian groups the Guid constructor reads.
                Return New Guid(New Byte() {b(7), b(6), b(5), b(4), b(3), b(2), b(1), b(0), b(8), b(9), b(10), b(11), b(12), b(13), b(14), b(15)})
            Else
                Return New Guid(b)
            End If
        End Function

        Friend Shared Function UuidToBin1(g As Guid) As Byte()
            ' The first four swaps undo the little-endian first three groups, the next four move
            ' the 4-byte group after the two 2-byte groups, and the last two put the third group
            ' first. Example: aabbccdd-eeff-1122 becomes 11 22 ee ff aa bb cc dd, with bytes 8 to
            ' 15 untouched.
            Dim b = g.ToByteArray()
            SwapBytes(b, 0, 3)
            SwapBytes(b, 1, 2)
            SwapBytes(b, 4, 5)
            SwapBytes(b, 6, 7)
            SwapBytes(b, 0, 4)
            SwapBytes(b, 1, 5)
            SwapBytes(b, 2, 6)
            SwapBytes(b, 3, 7)
            SwapBytes(b, 0, 2)
            SwapBytes(b, 1, 3)
            Return b
        End Function

        Private Shared Sub SwapBytes(bytes As Byte(), offset1 As Integer, offset2 As Integer)
            Dim b As Byte = bytes(offset1)
            bytes(offset1) = bytes(offset2)
            bytes(offset2) = b
        End Sub
    End Class
End Namespace
