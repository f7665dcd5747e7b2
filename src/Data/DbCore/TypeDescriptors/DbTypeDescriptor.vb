Namespace Data.DbCore

    ''' <summary>
    ''' Describes how one server data type is stored, read and written: the type the client sees,
    ''' the bindings for .NET, ODBC and OLE DB providers, and the casts used in SELECT and UPDATE
    ''' texts ({0} stands for the column or value). The per-server subclasses live in
    ''' Data.DbCore.TypeDescriptors; DbTypeDescriptors holds their shared instances.
    ''' </summary>
    Friend Class DbTypeDescriptor

        ''' <summary>
        ''' Client types of binary columns (Binary, Image, RAW, BLOB and the like) and of 16-byte
        ''' binary columns. Descriptors copy them when they are built, so a change applies to
        ''' descriptors created after it.
        ''' </summary>
        Friend Shared Property ClientBinaryType As DbTypeEx = DbTypeEx.Binary
        Friend Shared Property ClientBinary16Type As DbTypeEx = DbTypeEx.Binary

        ''' <summary>
        ''' Every binding starts as the stored type; subclasses change the ones that differ.
        ''' </summary>
        Friend Sub New(dbType As DbTypeEx)
            Me.ClientType = dbType
            Me.NetDbType = dbType
            Me.OdbcType = dbType
            Me.OleDbType = dbType
        End Sub

        ''' <summary>
        ''' The type values are given to the client as. Object leaves them as the reader returns
        ''' them.
        ''' </summary>
        Friend Property ClientType As DbTypeEx
        Friend Property NetDbType As DbTypeEx
        Friend Property OdbcType As DbTypeEx
        Friend Property OleDbType As DbTypeEx

        ''' <summary>
        ''' Value of the provider's own type enumeration, set through the parameter property named
        ''' by NativeDbTypePropertyName (for example NpgsqlDbType or OracleDbType). 0 means none.
        ''' </summary>
        Friend Property NativeDbType As Integer
        Friend Property NativeDbTypePropertyName As String

        Friend Property SelectCastFormat As String
        Friend Property UpdateCastFormat As String
        Friend Property OdbcSelectCastFormat As String
        Friend Property OdbcUpdateCastFormat As String
        Friend Property OleDbSelectCastFormat As String
        ''' <summary>
        ''' Appended to a parameter name in command texts, for example "::varchar".
        ''' </summary>
        Friend Property ParameterSuffix As String

        Friend Property Orderable As Boolean = True
        Friend Property SkipSelect As Boolean
        Friend Property [ReadOnly] As Boolean
        Friend Property OdbcReadOnly As Boolean
        Friend Property IsRefCursor As Boolean
        Friend Property IsSpecialCase As Boolean
        ''' <summary>
        ''' 0 for none; 1 spatial text, 2 hierarchyid text, 3 PostgreSQL timestamptz, 4 SQLite
        ''' dates.
        ''' </summary>
        Friend Property SpecialCase As Integer

        ''' <summary>
        ''' Returns the descriptor that fits the given length, precision and scale of the column.
        ''' </summary>
        Friend Overridable Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor
            Return Me
        End Function

        Protected Overridable Function GetNetUpdateCastFormat(maxLength As Long?, scale As Integer?, precision As Integer?) As String
            Return UpdateCastFormat
        End Function

        ''' <summary>
        ''' Finds the descriptor of a server type name, for example "timestamp" for PostgreSQL or
        ''' "datetime2" for SQL Server, then narrows it by length, precision and scale. Never
        ''' returns Nothing: an unknown name gives a descriptor whose ClientType is Object.
        ''' </summary>
        Friend Shared Function GetTypeDescriptor(dataType As String, maxLength As Long?, precision As Integer?, scale As Integer?, serverType As DbServerType) As DbTypeDescriptor
            Return TypeDescriptors.DbTypeDescriptors.Instance.GetDescriptor(dataType, serverType).GetSubclass(maxLength, precision, scale)
        End Function

    End Class

End Namespace
