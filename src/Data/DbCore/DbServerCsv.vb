' Describes comma-separated and plain text files as a source that is queried with SQL. The
' constructor passes the CSV server type to the base, then fills in fixed capability flags,
' bracketed naming formats and query templates. It ends by calling RegisterDataTypes, which
' rebuilds the data type table with the column types this source knows. No server, database, user
' name, password, schema, transactions or saving of changes are offered, and a file is chosen
' through the file filter.
#Region " Imports "

Imports System
Imports System.Data

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' CSV and text files
    ''' </summary>
    Friend Class DbServerCsv
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.CSV)

            Me.Name = "CSV"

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
            ' Pairs of description and pattern separated by pipes, in the form file dialogs take.
            ' There are two entries here, and the txt and csv patterns share the first one through
            ' the semicolon.
            Me.FileNameFilter = "Text Files (*.txt;*.csv)|*.txt;*.csv|All files (*.*)|*.*"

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
            Me.DelimitedChar = "]"
            ' Object and column names are wrapped in square brackets, so a file named Sales.csv
            ' becomes [Sales.csv], keeping the dot and any spaces inside one identifier.
            ' DelimitedChar above matches the closing bracket.
            Me.ObjectNameFormat = "[{0}]"
            Me.ColumnNameFormat = "[{0}]"
            Me.ParameterNameFormat = ""
            Me.CodeParameterFormat = "@{0}"
            ' Parameters are written in code with an @ prefix, so Id becomes @Id. They are found
            ' with the SQL Server style pattern and regex shared from DbServer, so these three
            ' settings need to agree.
            Me.SqlParameterPattern = SqlServerParameterPattern
            Me.SqlParameterRegex = DbServer.SqlServerParameterRegex
            Me.SelectTopFormat = AnsiSelectFormat
            ' Template for the distinct values of one column: {0} is the object and {1} the
            ' column, used twice so the list is sorted by that same column. With [Sales.csv] and
            ' [Region] it yields SELECT DISTINCT [Region] FROM [Sales.csv] ORDER BY [Region].
            Me.SelectFieldValues = "SELECT DISTINCT {1} FROM {0} ORDER BY {1}"

            ' A file source has no database name to look up, so a constant select returns one row
            ' whose NAME column holds CSV.
            Me.GetDatabaseName = "SELECT 'CSV' AS NAME"

            Me.RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Each entry maps a type name to a DbExcelType and a DbTypeEx, and several names share one
        ''' mapping. For example, Double, Float, Currency and Single all map to Double.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()

            'Clear the existing ones
            Me.CreateDataTypes()

            '                         Name,                 Type                         , DbType              , Format, ParameterFormat   Quoted , Writer    , Reader
            Me.DataTypes.AddDataType("Boolean", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Bit", DbExcelType.Boolean, DbTypeEx.Boolean, "{0}", "[{0}]", True, "{0}", Nothing)
            Me.DataTypes.AddDataType("Integer", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Byte", DbExcelType.Integer, DbTypeEx.Byte, "{0}", "[{0}]", True, "{0}", "G")
            ' Short is registered with DbTypeEx.Int32, the same mapping as Integer.
            Me.DataTypes.AddDataType("Short", DbExcelType.Integer, DbTypeEx.Int32, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Long", DbExcelType.Integer, DbTypeEx.Int64, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Double", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Float", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Currency", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            Me.DataTypes.AddDataType("Single", DbExcelType.Double, DbTypeEx.Double, "{0}", "[{0}]", True, "{0}", "G")
            ' Date and DateTime both map to DbTypeEx.DateTime and share one reader pattern of
            ' year-month-day and 24-hour time. Their writer wraps the value between # signs.
            Me.DataTypes.AddDataType("Date", DbExcelType.Date, DbTypeEx.DateTime, "{0}", "[{0}]", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            Me.DataTypes.AddDataType("DateTime", DbExcelType.DateTime, DbTypeEx.DateTime, "{0}", "[{0}]", True, "#{0}#", "yyyy-MM-dd HH:mm:ss")
            ' String, Char and WChar put a second argument into the type format, so String with 50
            ' gives String(50). Text, Memo and LongChar below take only the name, and all six
            ' write values in single quotes.
            Me.DataTypes.AddDataType("String", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Char", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("WChar", DbExcelType.String, DbTypeEx.String, "{0}({1})", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Text", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("Memo", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", True, "'{0}'", Nothing)
            Me.DataTypes.AddDataType("LongChar", DbExcelType.String, DbTypeEx.String, "{0}", "[{0}]", True, "'{0}'", Nothing)
            ' Variant is the catch-all Object mapping, written without quotes and with no reader
            ' pattern.
            Me.DataTypes.AddDataType("Variant", DbExcelType.Object, DbTypeEx.Object, "{0}", "[{0}]", True, "{0}", Nothing)

        End Sub

    End Class

End Namespace
