' Describes dBase tables as a file source queried with SQL, and serves as the base for FoxPro
' through the constructor that accepts a server type. The constructor sets capability flags and
' formats, then calls RegisterDataTypes. That method rebuilds the type table in lower-case mode
' and pairs most long dBase type names with a one-letter code for the same mapping. Unlike the
' bracketed sources, names are left bare and parameters use a colon prefix, matched by the Oracle
' style pattern.
#Region " Imports "

Imports System

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' DBase III, IV 
    ''' </summary>
    Friend Class DbServerDbf
        Inherits DbServer

        ''' <summary>
        ''' MyClass.New runs this class's own constructor below with the DBF type, so every setting
        ''' is written in one place.
        ''' </summary>
        Friend Sub New()
            MyClass.New(DbServerType.DBF)
        End Sub

        ''' <summary>
        ''' Takes the server type so a derived source such as FoxPro gets all the DBF settings while
        ''' the base records its own type. Name and FileNameFilter set here are plain assignments
        ''' that a derived constructor can overwrite afterwards.
        ''' </summary>
        Friend Sub New(serverType As DbServerType)
            MyBase.New(serverType)

            Me.Name = "DBF"

            'Connection
            Me.IsServerSupported = False
            Me.IsServerRequired = False
            Me.IsServerNameCaseSensitive = False
            Me.IsDatabaseSupported = False
            Me.IsDatabaseDiscoverable = False
            Me.IsIntegratedSecuritySupported = True
            Me.IsIntegratedSecurityByDefault = True
            Me.IsUserNameSupported = False
            Me.IsPasswordSupported = False
            Me.IsPasswordRequired = False
            Me.IsCommandTimeoutSupported = False
            Me.IsFolderAsDatabase = True

            'FileName
            Me.IsFileNameSupported = True
            Me.FileNameFilter = "DBF Files (*.dbf)|*.dbf|All files (*.*)|*.*"

            'Query
            Me.IsSqlDB = True
            Me.IsStoredProcedureSupported = False
            Me.IsTransactionSupported = False
            Me.IsMultiCommandsSupported = False
            Me.IsFrameworkSupported = False
            Me.IsQueryListSupported = True
            Me.IsSavingChangesSupported = False

            'Schema
            Me.IsSchemaRequired = False
            Me.IsSchemaSupported = False
            Me.IsDatabaseObjectInUppercase = False
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            'Queries
            Me.ObjectNameFormat = "{0}"
            Me.ColumnNameFormat = "{0}"
            Me.ParameterNameFormat = ""
            ' Parameters take a colon prefix, so Id becomes :Id. They are matched by the Oracle
            ' style pattern and regex from DbServer, so the three settings need to agree.
            Me.CodeParameterFormat = ":{0}"
            Me.SqlParameterPattern = OracleParameterPattern
            Me.SqlParameterRegex = DbServer.OracleParameterRegex
            Me.SelectTopFormat = AnsiSelectFormat
            Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1}"

            ' Returns one row whose NAME column holds DBF. FoxPro inherits this unchanged, so it
            ' reports DBF as well.
            Me.GetDatabaseName = "SELECT 'DBF' AS NAME"

            ' Called from this constructor, so a derived class that does not override
            ' RegisterDataTypes, as FoxPro does not, gets this same table.
            Me.RegisterDataTypes()
        End Sub

        Protected Overrides Sub RegisterDataTypes()

            'Clear the existing ones
            Me.CreateDataTypes()

            ' Set right after the table is recreated, so the lower-case mode applies to the
            ' collection the registrations below fill.
            Me.DataTypes.IsDataTypeInLowercase = True

            '                         Name,                 Type                         , DbType              , Format, ParameterFormat   Quoted , Writer    , Reader
            Me.DataTypes.AddDataType("Integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Int", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("I", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Logical", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("L", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Double", DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("B", DbExcelType.Double, DbTypeEx.Double, "{0}", "{0}", True, "{0}", "G")
            ' Numeric, Num, N, Float and F map to Decimal and fill slots 2 and 3 of the type
            ' format, so Numeric with 10 and 2 there gives Numeric(10,2). Double and B map to
            ' Double with no arguments.
            Me.DataTypes.AddDataType("Numeric", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Num", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("N", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Float", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("F", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Currency", DbExcelType.Double, DbTypeEx.Currency, "{0}", "{0}", True, "{0}", "G")
            Me.DataTypes.AddDataType("Y", DbExcelType.Double, DbTypeEx.Currency, "{0}", "{0}", True, "{0}", "G")
            ' Date and D map to DbTypeEx.Date and read as year-month-day only, while DateTime and
            ' T keep the time part. All four write values between # signs.
            Me.DataTypes.AddDataType("Date", DbExcelType.Date, DbTypeEx.Date, "{0}", "{0}", True, "#{0}#", "yyyy-MM-dd")
            Me.DataTypes.AddDataType("D", DbExcelType.Date, DbTypeEx.Date, "{0}", "{0}", True, "#{0}#", "yyyy-MM-dd")
            Me.DataTypes.AddDataType("DateTime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "{0}", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            Me.DataTypes.AddDataType("T", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "{0}", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            ' C, Char, Character and WChar take one argument in slot 1, so C with 20 gives C(20).
            Me.DataTypes.AddDataType("C", DbExcelType.String, DbTypeEx.String, "{0}({1})", "{0}", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Char", DbExcelType.String, DbTypeEx.String, "{0}({1})", "{0}", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Character", DbExcelType.String, DbTypeEx.String, "{0}({1})", "{0}", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("WChar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "{0}", True, "'{0}'", Nothing)
            ' Memo and M are the only text types with Quoted set to False, although their writer
            ' still wraps values in single quotes.
            Me.DataTypes.AddDataType("Memo", DbExcelType.String, DbTypeEx.String, "{0}", "{0}", False, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("M", DbExcelType.String, DbTypeEx.String, "{0}", "{0}", False, "'{0}'", Nothing)
            ' Binary and W have no parameter format, writer or reader, and map to
            ' DbExcelType.NotSupported.
            Me.DataTypes.AddDataType("Binary", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}", Nothing, False, Nothing, Nothing)
            Me.DataTypes.AddDataType("W", DbExcelType.NotSupported, DbTypeEx.Binary, "{0}", Nothing, False, Nothing, Nothing)
            ' General, G and Variant share the Object mapping.
            Me.DataTypes.AddDataType("General", DbExcelType.Object, DbTypeEx.Object, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("G", DbExcelType.Object, DbTypeEx.Object, "{0}", "{0}", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "{0}", True, "{0}", Nothing)

        End Sub

    End Class

End Namespace
