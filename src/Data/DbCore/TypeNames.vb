' Holds one string constant per value type, spelled as .NET's Type.Name gives it for the platform
' types, for example Int32 for Integer. Keyword names such as Byte and String are bracketed so
' they can be member names.
Imports System.Runtime.CompilerServices
Namespace Data.DbCore

Friend Class TypeNames
  Public Const [Byte] As String = "Byte"
  Public Const [SByte] As String = "SByte"
  Public Const Int16 As String = "Int16"
  Public Const Int32 As String = "Int32"
  Public Const Int64 As String = "Int64"
  Public Const UInt16 As String = "UInt16"
  Public Const UInt32 As String = "UInt32"
  Public Const UInt64 As String = "UInt64"
  Public Const [Single] As String = "Single"
  Public Const [Double] As String = "Double"
  Public Const [Decimal] As String = "Decimal"
  Public Const [String] As String = "String"
  Public Const [Boolean] As String = "Boolean"
  Public Const DateTime As String = "DateTime"
  Public Const DateTimeOffset As String = "DateTimeOffset"
  Public Const TimeSpan As String = "TimeSpan"
  Public Const Guid As String = "Guid"
  ''' <summary>
  ''' A byte array's Type.Name keeps the brackets, so this is Byte[] and not Byte.
  ''' </summary>
  Public Const Bytes As String = "Byte[]"
  Public Const BitArray As String = "BitArray"
  Public Const MySqlDateTime As String = "MySqlDateTime"

End Class

End Namespace
