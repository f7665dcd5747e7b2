' Describes an Excel workbook as a file source queried with SQL. The constructor passes the Excel
' server type to the base, sets capability flags, bracketed naming and SQL Server style
' parameters, and ends by calling RegisterDataTypes to rebuild the type table. It differs from the
' CSV source in accepting a password, in having no query list, and in a smaller type table that
' adds Number, Decimal and Varchar.
#Region " Imports "

Imports System
Imports System.Data

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' Microsoft Excel workbook (.xls,.xlsx,.xlsm,.xlsb)
    ''' </summary>
    Friend Class DbServerExcel
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.Excel)

            Me.Name = "Excel"

            'Connection
            Me.IsServerSupported = False
            Me.IsServerRequired = False
            Me.IsServerNameCaseSensitive = False
            Me.IsDatabaseSupported = False
            Me.IsDatabaseDiscoverable = False
            Me.IsIntegratedSecuritySupported = True
            Me.IsIntegratedSecurityByDefault = True
            Me.IsUserNameSupported = False
            ' Of the file sources here, only the workbook accepts a password, and that password is
            ' optional.
            Me.IsPasswordSupported = True
            Me.IsPasswordRequired = False

            'FileName
            Me.IsFileNameSupported = True
            ' The single *.xls* wildcard covers every extension that starts with xls, such as
            ' .xls, .xlsx, .xlsm and .xlsb.
            Me.FileNameFilter = "Excel Files (*.xls*)|*.xls*|All files (*.*)|*.*"

            'Query
            Me.IsSqlDB = True
            Me.IsStoredProcedureSupported = False
            Me.IsTransactionSupported = False
            Me.IsMultiCommandsSupported = False
            Me.IsFrameworkSupported = False
            ' Unlike the CSV and DBF sources, workbooks offer no query list.
            Me.IsQueryListSupported = False
            Me.IsSavingChangesSupported = False

            'Schema
            Me.IsSchemaRequired = False
            Me.IsSchemaSupported = False
            Me.IsDatabaseObjectInUppercase = False
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            'Queries
            Me.DelimitedChar = "]"
            ' Sheet and column names are wrapped in brackets, so a sheet named Q1 Sales becomes
            ' [Q1 Sales]. DelimitedChar above is the matching closing bracket.
            Me.ObjectNameFormat = "[{0}]"
            Me.ColumnNameFormat = "[{0}]"
            Me.ParameterNameFormat = ""
            Me.CodeParameterFormat = "@{0}"
            Me.SqlParameterPattern = SqlServerParameterPattern
            Me.SqlParameterRegex = DbServer.SqlServerParameterRegex
            Me.SelectTopFormat = AnsiSelectFormat
            ' With [Q1 Sales] as {0} and [Region] as {1}, this gives SELECT DISTINCT [Region] FROM
            ' [Q1 Sales] ORDER BY [Region].
            Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1}"

            ' Returns one row whose NAME column holds Excel, since a workbook has no database name
            ' to query.
            Me.GetDatabaseName = "SELECT 'Excel' AS NAME"

            Me.RegisterDataTypes()
        End Sub

        Protected Overrides Sub RegisterDataTypes()

            'Clear the existing ones
            Me.CreateDataTypes()

            '                         Name,                 Type                         , DbType              , Format, ParameterFormat   Quoted , Writer    , Reader
            Me.DataTypes.AddDataType("Boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Logical", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Double", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Number", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            ' Decimal is the only entry here that uses slots 2 and 3 of the type format, so
            ' Decimal with 18 and 4 gives Decimal(18,4). Number, Double and Float map to Double
            ' with no arguments.
            Me.DataTypes.AddDataType("Decimal", DbExcelType.Double, DbTypeEx.Decimal, "{0}({2},{3})", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("DateTime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            ' Date maps to DbTypeEx.DateTime with the same full date-and-time reader as DateTime,
            ' and differs only in its DbExcelType.
            Me.DataTypes.AddDataType("Date", DbExcelType.Date, DbTypeEx.DateTime, "{0}", "[{0}]", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            ' String, Char, WChar and Varchar take one argument, so Varchar with 255 gives
            ' Varchar(255), and their values are written in single quotes.
            Me.DataTypes.AddDataType("String", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Char", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("WChar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Varchar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "[{0}]", True, "{0}", Nothing)

        End Sub

    End Class

End Namespace
