Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Classe di risorse fortemente tipizzata per la ricerca di stringhe localizzate, e così via.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Restituisce l'istanza di ResourceManager nella cache utilizzata da questa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Esegue l'override della proprietà CurrentUICulture del thread corrente per tutte le
        '''  ricerche di risorse eseguite utilizzando questa classe di risorse fortemente tipizzata.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property BadFormatFile() As String
            Get
                Return ResourceManager.GetString("BadFormatFile", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CannotFindProvider() As String
            Get
                Return ResourceManager.GetString("CannotFindProvider", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CommandTimeout() As String
            Get
                Return ResourceManager.GetString("CommandTimeout", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ConnectionTimeout() As String
            Get
                Return ResourceManager.GetString("ConnectionTimeout", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DatabaseObjectNotExists() As String
            Get
                Return ResourceManager.GetString("DatabaseObjectNotExists", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DirectoryNotExists() As String
            Get
                Return ResourceManager.GetString("DirectoryNotExists", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EnterpriseEditionRequired() As String
            Get
                Return ResourceManager.GetString("EnterpriseEditionRequired", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ExecutionError() As String
            Get
                Return ResourceManager.GetString("ExecutionError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property FromFilesMustContainParameters() As String
            Get
                Return ResourceManager.GetString("FromFilesMustContainParameters", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property HelpDefault() As String
            Get
                Return ResourceManager.GetString("HelpDefault", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property HelpShort() As String
            Get
                Return ResourceManager.GetString("HelpShort", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property IncorrectVersion() As String
            Get
                Return ResourceManager.GetString("IncorrectVersion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NotEnoughParameters() As String
            Get
                Return ResourceManager.GetString("NotEnoughParameters", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property NotFound() As String
            Get
                Return ResourceManager.GetString("NotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ParameterIsNotAllowed() As String
            Get
                Return ResourceManager.GetString("ParameterIsNotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PressAnyKeyToQuit() As String
            Get
                Return ResourceManager.GetString("PressAnyKeyToQuit", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RegisterProductWizard() As String
            Get
                Return ResourceManager.GetString("RegisterProductWizard", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RegisterProductWizardNotFound() As String
            Get
                Return ResourceManager.GetString("RegisterProductWizardNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TableNotFound() As String
            Get
                Return ResourceManager.GetString("TableNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TableRequired() As String
            Get
                Return ResourceManager.GetString("TableRequired", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TaskFileConfict() As String
            Get
                Return ResourceManager.GetString("TaskFileConfict", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TaskFileMustHaveFileName() As String
            Get
                Return ResourceManager.GetString("TaskFileMustHaveFileName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TaskFileMustHaveURL() As String
            Get
                Return ResourceManager.GetString("TaskFileMustHaveURL", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ToFilesMustContainOutputFileName() As String
            Get
                Return ResourceManager.GetString("ToFilesMustContainOutputFileName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownConfigurationName() As String
            Get
                Return ResourceManager.GetString("UnknownConfigurationName", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownConnection() As String
            Get
                Return ResourceManager.GetString("UnknownConnection", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownConnectionParameter() As String
            Get
                Return ResourceManager.GetString("UnknownConnectionParameter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownMode() As String
            Get
                Return ResourceManager.GetString("UnknownMode", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownOAuthVersion() As String
            Get
                Return ResourceManager.GetString("UnknownOAuthVersion", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownOption() As String
            Get
                Return ResourceManager.GetString("UnknownOption", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnknownOutputFormat() As String
            Get
                Return ResourceManager.GetString("UnknownOutputFormat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnregisteredEditionSqlWarning() As String
            Get
                Return ResourceManager.GetString("UnregisteredEditionSqlWarning", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnregisteredVersionActivateTrial() As String
            Get
                Return ResourceManager.GetString("UnregisteredVersionActivateTrial", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnsupportedDatabaseObject() As String
            Get
                Return ResourceManager.GetString("UnsupportedDatabaseObject", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnsupportedMode() As String
            Get
                Return ResourceManager.GetString("UnsupportedMode", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
