' Declares Snowflake type descriptors that each hand a DbTypeEx to the base constructor: array,
' object and variant map to String, and timestamp with time zone to DateTimeOffset.
Namespace Data.DbCore.TypeDescriptors

    Friend Class DbTypeTimeStampTzSnowflake
        Inherits DbTypeDescriptor

#Region "Constructors"

        Public Sub New()
            MyBase.New(DbTypeEx.DateTimeOffset)
            ' Over ODBC the value is read as text in this pattern: FF7 gives seven fraction digits
            ' and TZH:TZM the zone offset.
            OdbcSelectCastFormat = "TO_VARCHAR({0}, 'YYYY-MM-DDTHH24:MI:SS.FF7TZH:TZM')"
            OdbcType = DbTypeEx.String
        End Sub

#End Region

    End Class


    Friend Class DbTypeArraySnowflake
        Inherits DbTypeDescriptor

#Region "Constructors"

        Public Sub New()
            MyBase.New(DbTypeEx.String)
        End Sub

#End Region

    End Class


    Friend Class DbTypeObjectSnowflake
        Inherits DbTypeDescriptor

#Region "Constructors"

        Public Sub New()
            MyBase.New(DbTypeEx.String)
        End Sub

#End Region

    End Class


    Friend Class DbTypeVariantSnowflake
        Inherits DbTypeDescriptor

#Region "Constructors"

        Public Sub New()
            MyBase.New(DbTypeEx.String)
        End Sub

#End Region

    End Class


End Namespace
