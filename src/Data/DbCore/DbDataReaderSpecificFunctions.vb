Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Text

Namespace Data.DbCore

    ''' <summary>
    ''' Readers and converters for values of one provider. No provider assembly is referenced: its
    ''' types are reached by name and reflection, as in DbDataReaderWrapper. One instance serves
    ''' one wrapper, so the instance members may keep state about its reader. MySqlConvert holds
    ''' the MySQL UUID converters.
    ''' </summary>
    Friend Class DbDataReaderSpecificFunctions

        ''' <summary>
        ''' Set by the detector when a SQL Server ODBC time or datetimeoffset column has been
        ''' switched to binary by FixOdbcSchema, so its values arrive as the driver's structures.
        ''' </summary>
        Friend Property SqlServerOdbcTimeTypeFixed As Boolean

        ''' <summary>
        ''' Set once the reader has failed to build a user-defined type object (its assembly is
        ''' missing); later values are read as bytes at once.
        ''' </summary>
        Private ReadUdtAsBytes As Boolean

        Private ReadOnly LocalTimeZone As TimeZoneInfo = TimeZoneInfo.Local

#Region "SQL Server"

        ''' <summary>
        ''' Text of a user-defined type value such as geography or hierarchyid: the object's own
        ''' text when the reader can build it, else its bytes in SQL Server binary form.
        ''' </summary>
        Friend Function ReadSqlServerObjectOrBytes(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return Nothing
            If Not ReadUdtAsBytes Then
                Try
                    Return DbDataReaderCommonFunctions.ConvertToString(reader.GetValue(ordinal))
                Catch ex As Exception
                    ReadUdtAsBytes = True
                End Try
            End If
            ' SqlDataReader.GetSqlBytes gives the serialized value of any user-defined type.
            Dim sqlBytes = reader.GetType().GetMethod("GetSqlBytes", {GetType(Integer)}).Invoke(reader, {ordinal})
            Return DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer(CType(sqlBytes, SqlTypes.SqlBytes).Value)
        End Function

        ''' <summary>
        ''' Decodes SQL_SS_TIMESTAMPOFFSET_STRUCT: year, month, day, hour, minute, second as
        ''' 16-bit numbers, the fraction in nanoseconds as a 32-bit number at byte 12, then the
        ''' offset hours and minutes.
        ''' </summary>
        Friend Function ReadSqlServerOdbcDateTimeOffset(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return Nothing
            Dim value As Object = reader.GetValue(ordinal)
            Dim b = TryCast(value, Byte())
            If Not SqlServerOdbcTimeTypeFixed OrElse b Is Nothing OrElse b.Length < 20 Then Return value
            Dim offset As New TimeSpan(BitConverter.ToInt16(b, 16), BitConverter.ToInt16(b, 18), 0)
            Dim result As New DateTimeOffset(BitConverter.ToInt16(b, 0), BitConverter.ToUInt16(b, 2), BitConverter.ToUInt16(b, 4),
                BitConverter.ToUInt16(b, 6), BitConverter.ToUInt16(b, 8), BitConverter.ToUInt16(b, 10), offset)
            Return result.AddTicks(BitConverter.ToUInt32(b, 12) \ 100)
        End Function

        ''' <summary>
        ''' Decodes SQL_SS_TIME2_STRUCT: hour, minute, second as 16-bit numbers, two padding bytes,
        ''' then the fraction in nanoseconds as a 32-bit number.
        ''' </summary>
        Friend Function ReadSqlServerOdbcTime(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return Nothing
            Dim value As Object = reader.GetValue(ordinal)
            Dim b = TryCast(value, Byte())
            If Not SqlServerOdbcTimeTypeFixed OrElse b Is Nothing OrElse b.Length < 12 Then Return value
            Dim result As New TimeSpan(BitConverter.ToUInt16(b, 0), BitConverter.ToUInt16(b, 2), BitConverter.ToUInt16(b, 4))
            Return result.Add(TimeSpan.FromTicks(BitConverter.ToUInt32(b, 8) \ 100))
        End Function

        ''' <summary>
        ''' sql_variant values through MSOLEDBSQL: binary values get the SQL Server binary text,
        ''' the others are kept.
        ''' </summary>
        Friend Shared Function ConvertMsOleDbSqlObject(value As Object) As Object
            If TypeOf value Is Byte() Then Return DbDataReaderCommonFunctions.ConvertByteArrayToStringSqlServer(value)
            Return value
        End Function

#End Region

#Region "PostgreSQL"

        ''' <summary>
        ''' "10.0.0.0/8". Npgsql gives NpgsqlCidr, whose text has that form, or in older versions
        ''' a tuple of address and mask.
        ''' </summary>
        Friend Shared Function ConvertCidrToString(value As Object) As Object
            If TypeOf value Is ValueTuple(Of IPAddress, Integer) Then
                Dim cidr = CType(value, ValueTuple(Of IPAddress, Integer))
                Return cidr.Item1.ToString() & "/" & cidr.Item2.ToString(CultureInfo.InvariantCulture)
            End If
            Return DbDataReaderCommonFunctions.ConvertToString(value)
        End Function

        ''' <summary>
        ''' PostgreSQL form "08:00:2b:01:02:03"; PhysicalAddress text has no separators.
        ''' </summary>
        Friend Shared Function ConvertMacaddrToString(value As Object) As Object
            Dim address = TryCast(value, PhysicalAddress)
            If address Is Nothing Then Return DbDataReaderCommonFunctions.ConvertToString(value)
            Return String.Join(":", Array.ConvertAll(address.GetAddressBytes(), Function(b) b.ToString("x2", CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>
        ''' PostgreSQL form of time with time zone: "13:45:30.5+02", or "+05:30" when the offset
        ''' has minutes.
        ''' </summary>
        Friend Shared Function ConvertPgSqlTimeTz(value As Object) As Object
            If TypeOf value IsNot DateTimeOffset Then Return DbDataReaderCommonFunctions.ConvertToString(value)
            Dim dto = CType(value, DateTimeOffset)
            Return dto.ToString(If(dto.Offset.Minutes = 0, "HH:mm:ss.FFFFFFFzz", "HH:mm:ss.FFFFFFFzzz"), CultureInfo.InvariantCulture)
        End Function

#End Region

#Region "MySQL"

        ''' <summary>
        ''' MySqlDateTime values of the MySQL providers; their members are read by reflection.
        ''' </summary>
        Private Shared Function IsMySqlDateTime(value As Object) As Boolean
            Return value IsNot Nothing AndAlso value.GetType().Name = "MySqlDateTime"
        End Function

        Private Shared Function GetMember(value As Object, name As String) As Object
            Return value.GetType().GetProperty(name).GetValue(value)
        End Function

        ''' <summary>
        ''' False for zero and partly zero dates such as "0000-00-00", which Date cannot hold.
        ''' </summary>
        Friend Shared Function TryParseMySqlDateTime(value As Object, ByRef result As Date) As Boolean
            If Not IsMySqlDateTime(value) OrElse Not CBool(GetMember(value, "IsValidDateTime")) Then Return False
            result = CDate(value.GetType().GetMethod("GetDateTime", Type.EmptyTypes).Invoke(value, Nothing))
            Return True
        End Function

        ''' <summary>
        ''' A Date, or the MySQL text of a date Date cannot hold ("0000-00-00").
        ''' </summary>
        Friend Shared Function ConvertMySqlDate(value As Object) As Object
            If Not IsMySqlDateTime(value) Then Return value
            Dim result As Date
            If TryParseMySqlDateTime(value, result) Then Return result.Date
            Return FormatMySqlDateTime(value).Substring(0, 10)
        End Function

        ''' <summary>
        ''' A Date, or the MySQL text of a value Date cannot hold ("0000-00-00 00:00:00").
        ''' </summary>
        Friend Shared Function ConvertMySqlDateTime(value As Object) As Object
            If Not IsMySqlDateTime(value) Then Return value
            Dim result As Date
            If TryParseMySqlDateTime(value, result) Then Return result
            Return FormatMySqlDateTime(value)
        End Function

        ''' <summary>
        ''' Always a Date: zero parts of a date Date cannot hold become 1, so "0000-00-00 00:00:00"
        ''' gives Date.MinValue.
        ''' </summary>
        Friend Shared Function ConvertMySqlDateTimeStrong(value As Object) As Object
            If Not IsMySqlDateTime(value) Then Return value
            Dim result As Date
            If TryParseMySqlDateTime(value, result) Then Return result
            Return New Date(Math.Max(1, CInt(GetMember(value, "Year"))), Math.Max(1, CInt(GetMember(value, "Month"))), Math.Max(1, CInt(GetMember(value, "Day"))),
                CInt(GetMember(value, "Hour")), CInt(GetMember(value, "Minute")), CInt(GetMember(value, "Second"))).AddTicks(CInt(GetMember(value, "Microsecond")) * 10L)
        End Function

        Private Shared Function FormatMySqlDateTime(value As Object) As String
            Dim text As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00}",
                GetMember(value, "Year"), GetMember(value, "Month"), GetMember(value, "Day"),
                GetMember(value, "Hour"), GetMember(value, "Minute"), GetMember(value, "Second"))
            Dim microsecond = CInt(GetMember(value, "Microsecond"))
            If microsecond <> 0 Then text &= "." & microsecond.ToString("000000", CultureInfo.InvariantCulture)
            Return text
        End Function

#End Region

#Region "Oracle"

        Private Shared OracleTimeStampTzMI As MethodInfo

        ''' <summary>
        ''' ODP.NET gives TIMESTAMP WITH TIME ZONE values as DateTime without the offset, so the
        ''' OracleTimeStampTZ of the column is read for its time and offset.
        ''' </summary>
        Friend Shared Function ReadOracleDateTimeOffset(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return Nothing
            Dim mi = OracleTimeStampTzMI
            If mi Is Nothing OrElse mi.ReflectedType IsNot reader.GetType() Then
                mi = reader.GetType().GetMethod("GetOracleTimeStampTZ", {GetType(Integer)})
                OracleTimeStampTzMI = mi
            End If
            If mi Is Nothing Then
                Dim value As Object = reader.GetValue(ordinal)
                If TypeOf value Is Date Then Return New DateTimeOffset(CDate(value))
                Return value
            End If
            Dim tstz As Object = mi.Invoke(reader, {ordinal})
            Dim dt = CDate(GetMember(tstz, "Value"))
            Dim offset = CType(tstz.GetType().GetMethod("GetTimeZoneOffset", Type.EmptyTypes).Invoke(tstz, Nothing), TimeSpan)
            Return New DateTimeOffset(Date.SpecifyKind(dt, DateTimeKind.Unspecified), offset)
        End Function

        ''' <summary>
        ''' INTERVAL YEAR TO MONTH, which ODP.NET gives as a number of months, in Oracle's text
        ''' form: 27 months give "+02-03".
        ''' </summary>
        Friend Shared Function ConvertOracleIntervalYM(value As Object) As Object
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Decimal
                    Dim months = CLng(value)
                    Dim sign As String = If(months < 0, "-", "+")
                    months = Math.Abs(months)
                    Return sign & (months \ 12).ToString("00", CultureInfo.InvariantCulture) & "-" & (months Mod 12).ToString("00", CultureInfo.InvariantCulture)
            End Select
            Return DbDataReaderCommonFunctions.ConvertToString(value)
        End Function

#End Region

#Region "DB2, NuoDB, Snowflake"

        ''' <summary>
        ''' DB2 XML text without a byte order mark; bytes are decoded by their byte order mark,
        ''' UTF-8 without one.
        ''' </summary>
        Friend Shared Function ConvertDb2Xml(value As Object) As Object
            Dim bytes = TryCast(value, Byte())
            If bytes IsNot Nothing Then
                Using sr As New StreamReader(New MemoryStream(bytes), Encoding.UTF8, True)
                    Return sr.ReadToEnd()
                End Using
            End If
            Dim s = TryCast(value, String)
            If s IsNot Nothing Then Return s.TrimStart(ChrW(&HFEFF))
            Return value
        End Function

        Friend Shared Function ConvertNuoDbTimeSpan(reader As DbDataReader, ordinal As Integer) As Object
            If reader.IsDBNull(ordinal) Then Return Nothing
            Return ToTimeSpan(reader.GetValue(ordinal))
        End Function

        Friend Shared Function ConvertSnowflakeTime(value As Object) As Object
            Return ToTimeSpan(value)
        End Function

        ''' <summary>
        ''' The time of day of a DateTime or DateTimeOffset, or a TimeSpan read from text.
        ''' </summary>
        Private Shared Function ToTimeSpan(value As Object) As Object
            If TypeOf value Is Date Then Return CDate(value).TimeOfDay
            If TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).TimeOfDay
            Return DbDataReaderCommonFunctions.ConvertTimeStringToTimeSpan(value)
        End Function

        ''' <summary>
        ''' TIMESTAMP_LTZ values as DateTime in this machine's time zone.
        ''' </summary>
        Friend Function ConvertSnowflakeTimestampLtzToDateTime(value As Object) As Object
            If TypeOf value Is DateTimeOffset Then Return TimeZoneInfo.ConvertTime(CType(value, DateTimeOffset), LocalTimeZone).DateTime
            If TypeOf value Is Date AndAlso CDate(value).Kind = DateTimeKind.Utc Then Return TimeZoneInfo.ConvertTimeFromUtc(CDate(value), LocalTimeZone)
            Return value
        End Function

#End Region

#Region "ODBC"

        ' Members of System.Data.Odbc's OdbcDataReader: its schema cache (DbCache) holds one
        ' DbSchemaInfo per column with the type name, the .NET type and the ODBC SQL type the
        ' reader reads the column as; GetSqlType returns the TypeMap of the column.
        Private Const OdbcFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Private Shared OdbcDataCacheFI As FieldInfo
        Private Shared OdbcGetSchemaMI As MethodInfo
        Private Shared OdbcGetSqlTypeMI As MethodInfo
        Private Shared OdbcSqlTypeFI As FieldInfo

        Private Shared Function GetOdbcSchemaInfo(reader As DbDataReader, ordinal As Integer) As Object
            If OdbcDataCacheFI Is Nothing Then
                OdbcDataCacheFI = reader.GetType().GetField("_dataCache", OdbcFlags)
                OdbcGetSchemaMI = OdbcDataCacheFI.FieldType.GetMethod("GetSchema", OdbcFlags, Nothing, {GetType(Integer)}, Nothing)
            End If
            Return OdbcGetSchemaMI.Invoke(OdbcDataCacheFI.GetValue(reader), {ordinal})
        End Function

        ''' <summary>
        ''' The name of the ODBC SQL type of the column, such as "WVARCHAR" or "TYPE_TIME". A
        ''' type the ODBC provider does not know gives its number.
        ''' </summary>
        Friend Shared Function GetDbType(reader As DbDataReader, ordinal As Integer) As String
            If OdbcGetSqlTypeMI Is Nothing Then
                OdbcGetSqlTypeMI = reader.GetType().GetMethod("GetSqlType", OdbcFlags, Nothing, {GetType(Integer)}, Nothing)
                OdbcSqlTypeFI = OdbcGetSqlTypeMI.ReturnType.GetField("_sql_type", OdbcFlags)
            End If
            Try
                Return OdbcSqlTypeFI.GetValue(OdbcGetSqlTypeMI.Invoke(reader, {ordinal})).ToString()
            Catch ex As TargetInvocationException
                Dim info = GetOdbcSchemaInfo(reader, ordinal)
                Return Convert.ToString(info.GetType().GetField("_dbtype", OdbcFlags).GetValue(info), CultureInfo.InvariantCulture)
            End Try
        End Function

        ''' <summary>
        ''' Makes the reader read the column as another ODBC SQL type (for example -3 VARBINARY,
        ''' 12 VARCHAR, -10 WLONGVARCHAR) and report the given .NET type and, unless Nothing, type
        ''' name. Used for columns whose own SQL type the ODBC provider cannot read.
        ''' </summary>
        Friend Shared Sub FixOdbcSchema(reader As DbDataReader, ordinal As Integer, odbcTypeCode As Short, typeName As String, type As Type)
            Dim info = GetOdbcSchemaInfo(reader, ordinal)
            Dim infoType = info.GetType()
            Dim dbTypeFI = infoType.GetField("_dbtype", OdbcFlags)
            dbTypeFI.SetValue(info, [Enum].ToObject(Nullable.GetUnderlyingType(dbTypeFI.FieldType), CInt(odbcTypeCode)))
            infoType.GetField("_type", OdbcFlags).SetValue(info, type)
            If typeName IsNot Nothing Then infoType.GetField("_typename", OdbcFlags).SetValue(info, typeName)
        End Sub

#End Region

    End Class

End Namespace
