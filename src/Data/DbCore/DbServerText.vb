' Describes delimited and markup text files as a source that is not SQL. The constructor passes
' the Text server type to the base, names a default provider, and turns off security, schema and
' query features. It reuses the bare names and URL style parameters of the OData source. It sets a
' file filter covering several formats and contains no RegisterDataTypes call of its own.
#Region " Imports "

Imports System

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' Text files (CSV, HTML, JSON, TXT, XML)
    ''' </summary>
    Friend Class DbServerText
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.Text)

            Me.Name = "Text"
            Me.DefaultProvider = "Galtario.Data.Text"

            'Connection
            Me.IsServerSupported = False
            Me.IsServerRequired = True
            Me.IsServerNameCaseSensitive = False
            Me.IsDatabaseSupported = False
            Me.IsDatabaseDiscoverable = False
            Me.IsIntegratedSecuritySupported = False
            Me.IsIntegratedSecurityByDefault = False
            Me.IsUserNameSupported = False
            Me.IsPasswordSupported = False
            Me.IsPasswordRequired = False
            Me.IsCommandTimeoutSupported = False
            Me.IsSavingChangesSupported = False

            'FileName
            Me.IsFileNameSupported = True
            ' All files is the first entry, followed by one entry per format. HTML takes two
            ' patterns joined by a semicolon.
            Me.FileNameFilter = "All files (*.*)|*.*|CSV files (*.csv)|*.csv|HTML files (*.htm;*.html)|*.htm;*.html|JSON files (*.json)|*.json|Text files (*.txt)|*.txt|XML files (*.xml)|*.xml"

            'Query
            Me.IsSqlDB = False
            Me.IsStoredProcedureSupported = False
            Me.IsTransactionSupported = False
            Me.IsMultiCommandsSupported = False
            Me.IsFrameworkSupported = False
            Me.IsQueryListSupported = False

            'Schema
            Me.IsSchemaRequired = False
            Me.IsSchemaSupported = False
            Me.IsDatabaseObjectInUppercase = False
            Me.IsDatabaseObjectInLowercase = False
            Me.IsColumnNameInUppercase = False
            Me.IsColumnNameInLowercase = False

            'Queries 
            Me.DelimitedChar = " "
            Me.ObjectNameFormat = "{0}"
            Me.ColumnNameFormat = "{0}"
            ' These are the same parameter forms as OData: top becomes top= in a name and {top} in
            ' code, and both are detected by the URL style pattern and regex.
            Me.ParameterNameFormat = "{0}="
            Me.CodeParameterFormat = "{{{0}}}"
            Me.SqlParameterPattern = UrlParameterPattern
            Me.SqlParameterRegex = DbServer.UrlParameterRegex
        End Sub


    End Class

End Namespace
