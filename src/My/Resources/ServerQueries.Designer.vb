Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Classe di risorse fortemente tipizzata per la ricerca di stringhe localizzate, e così via.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class ServerQueries
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Restituisce l'istanza di ResourceManager nella cache utilizzata da questa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(GetType(ServerQueries).FullName.Replace("My.Resources.", ""), GetType(ServerQueries).Assembly)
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
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Db2GetFields() As String
            Get
                Return ResourceManager.GetString("Db2GetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Db2GetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("Db2GetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Db2GetParameters() As String
            Get
                Return ResourceManager.GetString("Db2GetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MySqlGetFields() As String
            Get
                Return ResourceManager.GetString("MySqlGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MySqlGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("MySqlGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MySqlGetParameters() As String
            Get
                Return ResourceManager.GetString("MySqlGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MySqlGetParamList() As String
            Get
                Return ResourceManager.GetString("MySqlGetParamList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NuoDbGetFields() As String
            Get
                Return ResourceManager.GetString("NuoDbGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NuoDbGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("NuoDbGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NuoDbGetParameters() As String
            Get
                Return ResourceManager.GetString("NuoDbGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OraGetFields() As String
            Get
                Return ResourceManager.GetString("OraGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OraGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("OraGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OraGetParameters() As String
            Get
                Return ResourceManager.GetString("OraGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostgreSql8GetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("PostgreSql8GetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostgreSqlGetFields() As String
            Get
                Return ResourceManager.GetString("PostgreSqlGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostgreSqlGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("PostgreSqlGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostgreSqlGetParameters() As String
            Get
                Return ResourceManager.GetString("PostgreSqlGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Sql2000GetFields() As String
            Get
                Return ResourceManager.GetString("Sql2000GetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Sql2000GetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("Sql2000GetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlCeGetFields() As String
            Get
                Return ResourceManager.GetString("SqlCeGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlCeGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("SqlCeGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlCeGetParameters() As String
            Get
                Return ResourceManager.GetString("SqlCeGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlGetDatabasesAzure() As String
            Get
                Return ResourceManager.GetString("SqlGetDatabasesAzure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlGetFields() As String
            Get
                Return ResourceManager.GetString("SqlGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("SqlGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SqlGetParameters() As String
            Get
                Return ResourceManager.GetString("SqlGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SQLiteGetFields() As String
            Get
                Return ResourceManager.GetString("SQLiteGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SQLiteGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("SQLiteGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SQLiteGetParameters() As String
            Get
                Return ResourceManager.GetString("SQLiteGetParameters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SnowflakeGetFields() As String
            Get
                Return ResourceManager.GetString("SnowflakeGetFields", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SnowflakeGetObjectsWhereDefault() As String
            Get
                Return ResourceManager.GetString("SnowflakeGetObjectsWhereDefault", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SnowflakeGetParameters() As String
            Get
                Return ResourceManager.GetString("SnowflakeGetParameters", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
