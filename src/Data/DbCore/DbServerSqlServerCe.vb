' Describes SQL Server Compact, an engine reached through its .sdf file. It has no server name,
' database list, schemas, integrated security, user name or stored procedures, and it accepts an
' optional password. The constructor sets the same bracket quoting and paging templates as the
' full SQL Server definition, then registers a smaller type table. Unlike the full definition, it
' attaches no Excel variants and does not override GetSpecificDataTypes.
Imports System.Data.Common
Imports Galtario.Data.DbCore

Namespace Data.DbCore

Friend Class DbServerSqlServerCE
    Inherits DbServer

    Friend Sub New()
        MyBase.New(DbServerType.SqlServerCE)

        Name = "Microsoft SQL Server Compact"
        DefaultProvider = "System.Data.SqlServerCe.4.0"
        IsServerSupported = False
        IsServerRequired = False
        IsServerNameCaseSensitive = False
        IsDatabaseSupported = False
        IsDatabaseDiscoverable = False
        IsIntegratedSecuritySupported = False
        IsIntegratedSecurityByDefault = False
        IsUserNameSupported = False
        IsPasswordSupported = True
        IsPasswordRequired = False
        IsCommandTimeoutSupported = False
        IsFileNameSupported = True
        FileNameFilter = "Microsoft SQL Server Compact Databases (*.sdf)|*.sdf|All files (*.*)|*.*"

        IsSqlDB = True
        IsStoredProcedureSupported = False
        IsTransactionSupported = True
        IsMultiCommandsSupported = False

        IsFrameworkSupported = True
        IsQueryListSupported = True
        IsSavingChangesSupported = True

        IsSchemaRequired = False
        IsSchemaSupported = False

        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False

        DelimitedChar = "]"c
        ObjectNameFormat = "[{0}]"
        ColumnNameFormat = "[{0}]"
        CodeParameterFormat = "@{0}"
        CommandParameterNameFormat = "@P{0}"
        StringValueFormat = "N'{0}'"

        SqlParameterPattern = DbServer.SqlServerParameterPattern
        SqlParameterRegex = DbServer.SqlServerParameterRegex

        SelectTopFormat = "SELECT TOP ({4}){0}FROM{1}{2}{3}"
        SelectTopSkipFormat = "SELECT{0}FROM{1}{2}{3} OFFSET {5} ROWS FETCH NEXT {4} ROWS ONLY"
        SelectFieldValues = "SELECT DISTINCT TOP ({2}) {1} FROM {0} ORDER BY {1}"
        SelectIdentity = "SELECT @@IDENTITY AS LAST_ID"
        SelectRowNumberFormat = "ROW_NUMBER() OVER(ORDER BY {0})"

        InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & DbServer.CRLF
        InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & DbServer.CRLF

        ' Written as a SQL comment line rather than a GO batch with a print statement.
        PrintTotalFormat = "-- print Processed {0} total records" & DbServer.CRLF

        ' Returns a fixed name instead of querying the engine.
        GetDatabaseName = "SELECT 'SqlServerCE' AS NAME"

        ' No parameter metadata view is set. The format string leaves out PARAMETER_MODE and the
        ' length and precision columns.
        InformationSchemaObjectParameters = Nothing
        InformationSchemaObjectParameterFormatString = " N'{0}' AS SPECIFIC_SCHEMA, N'{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, N'{3}' AS PARAMETER_NAME, N'{4}' AS DATA_TYPE"

        DataTypeNameInt64 = "bigint"
        DataTypeNameDouble = "float"
        ' numeric is the decimal name here; no decimal type is registered in this table.
        DataTypeNameDecimal = "numeric"

        RegisterDataTypes()
    End Sub

    ''' <summary>
    ''' Builds a reduced table: only the Unicode string types, no date-only, time, offset, spatial
    ''' or xml types, and every select expression is the plain bracketed column.
    ''' </summary>
    Protected Overrides Sub RegisterDataTypes()
        CreateDataTypes()

        DataTypes.IsDataTypeInLowercase = True
        Dim C As String = ColumnNameFormat
        Dim isExcelPlatform As Boolean = DbDataTypes.IsExcelPlatform

        DataTypes.AddDataType("nvarchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "N'{0}'")
        DataTypes.AddDataType("nchar", DbExcelType.String, DbTypeEx.StringFixedLength, "{0}({1})", "[{0}]", True, "N'{0}'")
        DataTypes.AddDataType("ntext", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", False, "N'{0}'")

        DataTypes.AddDataType("bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}")

        DataTypes.AddDataType("int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("tinyint", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("smallint", DbExcelType.Integer, DbTypeEx.Int16, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("bigint", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "[{0}]", True, "{0}", "G")

        DataTypes.AddDataType("float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("real", DbExcelType.Double, DbTypeEx.Single, "{0}", "[{0}]", True, "{0}", "G")
        DataTypes.AddDataType("numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
        ' money maps to DbTypeEx.Currency here, whereas the full SQL Server table maps it to
        ' Decimal.
        DataTypes.AddDataType("money", DbExcelType.Double, DbTypeEx.Currency, "{0}", "[{0}]", True, "{0}", "G")

        ' Uses a dashed date with milliseconds, unlike the yyyyMMdd formats of the full SQL Server
        ' table.
        DataTypes.AddDataType("datetime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")

        Dim byType10 As DbDataTypeProperties = DataTypes.AddDataType("uniqueidentifier", DbExcelType.Guid, DbTypeEx.Guid, "{0}", "[{0}]", True, "'{0}'")

        Dim byType11 As DbDataTypeProperties = DataTypes.AddDataType("timestamp", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}")
        Dim byType12 As DbDataTypeProperties = DataTypes.AddDataType("rowversion", DbExcelType.Binary, DbTypeEx.Binary, "{0}", "[{0}]", False, "0x{0}")
        ' Both row-stamp types are marked read-only.
        byType11.IsReadOnly = True
        byType12.IsReadOnly = True

        Dim byType13 As DbDataTypeProperties = DataTypes.AddDataType("image", DbExcelType.Image, DbTypeEx.Image, "{0}", "[{0}]", False, "0x{0}")
        Dim byType14 As DbDataTypeProperties = DataTypes.AddDataType("binary", DbExcelType.Binary, DbTypeEx.Binary, "{0}({1})", "[{0}]", False, "0x{0}")
        Dim byType15 As DbDataTypeProperties = DataTypes.AddDataType("varbinary", DbExcelType.Image, DbTypeEx.Image, "{0}({1})", "[{0}]", False, "0x{0}")
        ' A length of -1 stands for max, so this key declares as varbinary(max).
        Dim byType16 As DbDataTypeProperties = DataTypes.AddDataType("varbinary(-1)", DbExcelType.Image, DbTypeEx.Image, "varbinary(max)", "[{0}]", False, "0x{0}")

        RegisterVariantDataType()
    End Sub

End Class

End Namespace
