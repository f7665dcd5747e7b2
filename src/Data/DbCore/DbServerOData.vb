' Describes an OData web service as a source that is not SQL. The constructor passes the OData
' server type to the base, names a default provider, and requires a case-sensitive server name. It
' turns on schema, stored procedures and saving changes, and switches names and parameters to bare
' text with URL style placeholders. RegisterDataTypes then fills the type table in three groups:
' EDM primitive type names, System.Data.DbType values for the .NET types, and a few bare aliases.
' No file filter, distinct-value template or database name query is set here.
#Region " Imports "

Imports System

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' OData Server
    ''' </summary>
    Friend Class DbServerOData
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.OData)

            Me.Name = "OData"
            ' Only this source and the Text source in these files set a default provider.
            Me.DefaultProvider = "Galtario.Data.Web"

            'Connection
            Me.IsServerSupported = True
            Me.IsServerRequired = True
            ' The server name is case-sensitive here, unlike every other source in these files.
            Me.IsServerNameCaseSensitive = True
            Me.IsDatabaseSupported = False
            Me.IsDatabaseDiscoverable = False
            Me.IsIntegratedSecuritySupported = True
            Me.IsIntegratedSecurityByDefault = True
            Me.IsUserNameSupported = False
            Me.IsPasswordSupported = False
            Me.IsPasswordRequired = False
            Me.IsCommandTimeoutSupported = True

            'Query
            Me.IsSqlDB = False
            Me.IsStoredProcedureSupported = True
            Me.IsTransactionSupported = False
            Me.IsMultiCommandsSupported = False
            ' This is the only source here with framework support and saving of changes turned on.
            Me.IsFrameworkSupported = True
            Me.IsQueryListSupported = True
            Me.IsSavingChangesSupported = True

            'Schema
            Me.IsSchemaRequired = True
            ' Schema is both supported and required, the only source here where either flag is
            ' True.
            Me.IsSchemaSupported = True
            Me.IsDatabaseObjectInUppercase = False
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            'Queries 
            Me.DelimitedChar = " "
            ' Names pass through without wrapping, and DelimitedChar above is a space rather than
            ' a bracket.
            Me.ObjectNameFormat = "{0}"
            Me.ColumnNameFormat = "{0}"
            ' A parameter name is followed by an equals sign, so top becomes top=, the
            ' query-string form of a name.
            Me.ParameterNameFormat = "{0}="
            ' In String.Format the doubled braces are escapes, so the outer pairs become literal
            ' braces and Id becomes {Id}. This form matches the URL style pattern and regex set
            ' next.
            Me.CodeParameterFormat = "{{{0}}}"
            Me.SqlParameterPattern = UrlParameterPattern
            Me.SqlParameterRegex = DbServer.UrlParameterRegex

            ' Runs last, after every flag and format has been set.
            Me.RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' The same DbTypeEx can appear under an EDM name, a DbType value and an alias. For
        ''' example, Int32 is registered as Edm.Int32, as DbType.Int32 and as Integer.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()

            'EDM primitive types
            'http://www.odata.org/documentation/odata-version-3-0/common-schema-definition-language-csdl/

            'Clear the existing ones
            Me.CreateDataTypes()

            '                         Name,                 Type                         , DbType              , Format, ParameterFormat   Quoted , Writer    , Reader
            Me.DataTypes.AddDataType("Edm.Boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Edm.Int32", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Int16", DbExcelType.Integer, DbTypeEx.Int16, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Int64", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.SByte", DbExcelType.Integer, DbTypeEx.SByte, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Byte", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "{0}", True, "{0}", "G")
            ' Edm.Double, Edm.Float and Edm.Single all map to DbTypeEx.Double, while Edm.Decimal
            ' keeps Decimal. No entry in this group takes type arguments.
            Me.DataTypes.AddDataType("Edm.Double", DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Float", DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Single", DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Edm.Guid", DbExcelType.Guid, DbTypeEx.Guid, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Edm.Date", DbExcelType.Date, DbTypeEx.Date, "{0}", "{0}", True, "{0}", "yyyy-MM-dd")
            Me.DataTypes.AddDataType("Edm.DateTime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "{0}", True, "{0}", "yyyy-MM-dd HH:mm:ss")
            ' The zzz specifier appends the UTC offset in hours and minutes, so a value two hours
            ' east of UTC ends in +02:00.
            Me.DataTypes.AddDataType("Edm.DateTimeOffset", DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "{0}", True, "{0}", "yyyy-MM-dd HH:mm:ss zzz")
            ' The colons are quoted because TimeSpan custom formats need literal separators
            ' escaped. Applied to 13 hours 5 minutes 9 seconds, the pattern yields 13:05:09.
            Me.DataTypes.AddDataType("Edm.Time", DbExcelType.Time, DbTypeEx.Time, "{0}", "{0}", True, "{0}", "hh':'mm':'ss")  'EDM.TimeOfDay=EDM.Time
            Me.DataTypes.AddDataType("Edm.TimeOfDay", DbExcelType.Time, DbTypeEx.Time, "{0}", "{0}", True, "{0}", "hh':'mm':'ss")  'EDM.TimeOfDay=EDM.Time
            Me.DataTypes.AddDataType("Edm.String", DbExcelType.String, DbTypeEx.String, "{0}", "{0}", True, "{0}", Nothing)
            ' Edm.Binary is the only EDM entry with Quoted set to False.
            Me.DataTypes.AddDataType("Edm.Binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "{0}", False, "{0}", Nothing)

            'System.Data.DbType

            'Primitive .Net types
            Me.DataTypes.AddDataType(DbType.Boolean, DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.Byte, DbExcelType.Integer, DbTypeEx.Byte, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.SByte, DbExcelType.Integer, DbTypeEx.SByte, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Int16, DbExcelType.Integer, DbTypeEx.Int16, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Int32, DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Int64, DbExcelType.Integer, DbTypeEx.Int64, "{0}", "{0}", True, "{0}", "G")
            ' The unsigned DbType values map to unsigned DbTypeEx members but share
            ' DbExcelType.Integer with the signed ones.
            Me.DataTypes.AddDataType(DbType.UInt32, DbExcelType.Integer, DbTypeEx.UInt32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.UInt16, DbExcelType.Integer, DbTypeEx.UInt16, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.UInt64, DbExcelType.Integer, DbTypeEx.UInt64, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Time, DbExcelType.Time, DbTypeEx.Time, "{0}", "{0}", True, "{0}", "hh':'mm':'ss")
            Me.DataTypes.AddDataType(DbType.Date, DbExcelType.Date, DbTypeEx.Date, "{0}", "{0}", True, "{0}", "yyyy-MM-dd")
            Me.DataTypes.AddDataType(DbType.DateTime, DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "{0}", True, "{0}", "yyyy-MM-dd HH:mm:ss")
            Me.DataTypes.AddDataType(DbType.DateTime2, DbExcelType.DateTime, DbTypeEx.DateTime2, "{0}", "{0}", True, "{0}", "yyyy-MM-dd HH:mm:ss")
            Me.DataTypes.AddDataType(DbType.DateTimeOffset, DbExcelType.DateTimeOffset, DbTypeEx.DateTimeOffset, "{0}", "{0}", True, "{0}", "yyyy-MM-dd HH:mm:ss zzz")
            Me.DataTypes.AddDataType(DbType.Double, DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Single, DbExcelType.Double, DbTypeEx.Single, "{0}", "{0}", True, "{0}", "G")
            ' Decimal and VarNumeric fill slots 2 and 3 of the type format, unlike Edm.Decimal
            ' above, which formats as the bare name.
            Me.DataTypes.AddDataType(DbType.Decimal, DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.Currency, DbExcelType.Double, DbTypeEx.Currency, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType(DbType.VarNumeric, DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            ' The four string DbType values take one argument in slot 1 and keep separate DbTypeEx
            ' members for ANSI and fixed-length text.
            Me.DataTypes.AddDataType(DbType.String, DbExcelType.String, DbTypeEx.String, "{0}({1})", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.AnsiString, DbExcelType.String, DbTypeEx.AnsiString, "{0}({1})", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.StringFixedLength, DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.AnsiStringFixedLength, DbExcelType.String, DbTypeEx.AnsiStringFixedLength, "{0}({1})", "{0}", True, "{0}", Nothing)
            ' Xml and Binary are the only DbType entries with Quoted set to False, and Binary also
            ' takes one argument in its format.
            Me.DataTypes.AddDataType(DbType.Xml, DbExcelType.String, DbTypeEx.Xml, "{0}", "{0}", False, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.Object, DbExcelType.Object, DbTypeEx.Object, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.Guid, DbExcelType.Guid, DbTypeEx.Guid, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType(DbType.Binary, DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", "{0}", False, "{0}", Nothing)

            'Others
            Me.DataTypes.AddDataType("Integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "{0}", True, "{0}", Nothing)

        End Sub

    End Class

End Namespace
