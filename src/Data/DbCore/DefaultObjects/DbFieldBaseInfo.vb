' Holds the metadata of one column or routine parameter: name, type, size, key and null flags, and
' an optional value-query object. Name drops a leading "@" only when IsField is False, and
' TranslatedName falls back to that trimmed name. DataTypeProperties is looked up once from the
' connection's provider and cached, and DisplayDataType and ExcelDataType are built from it.
' Connection, DataType, MaxLength, Precision, Scale and ColumnDefault should therefore be set
' before DataTypeProperties is first read, since later changes to them are not picked up.
Imports System.Data.Common

Namespace Data.DbCore.DefaultObjects

    Friend Class DbFieldBaseInfo
        Implements IDbQueryBuilderField, IDbFieldInfo

        ''' <summary>
        ''' Shared object that ValueQueryType returns when no value-query object is set, so
        ''' HasValueQuery can call IsEmpty without a null check.
        ''' </summary>
        Friend Shared ReadOnly EmptyType As New DbObjectType

        Public Sub New()
            Me.SkipSelect = False
            Me.DoNotSave = False
            ' Everything starts as nullable, while IsPrimaryKey, IsIdentity, IsComputed and
            ' IsUnique start False.
            Me.IsNullable = True
        End Sub

        ''' <summary>
        ''' True unless a subclass clears it through the protected setter; Name trimming and
        ''' IsContextParameter both depend on it.
        ''' </summary>
        Private _IsField As Boolean = True

        Public Property IsField As Boolean
            Get
                Return Me._IsField
            End Get
            Protected Set(value As Boolean)
                Me._IsField = value
            End Set
        End Property

        Friend Property Connection As DbObjectConnection


        Public Property OrdinalPosition As Integer Implements IDbQueryBuilderField.OrdinalPosition

        Friend Property SourceName As String Implements IDbQueryBuilderField.SourceName


        Public Property DataType As String Implements IDbQueryBuilderField.DataType

        Public Property MaxLength As Long? Implements IDbQueryBuilderField.MaxLength
        Public Property Precision As Integer? Implements IDbQueryBuilderField.Precision
        Public Property Scale As Integer? Implements IDbQueryBuilderField.Scale

        Public Property TranslatedDescription As String Implements IDbFieldInfo.TranslatedDescription

        Private ValueQueryObjectInfo As DbObjectInfo

        Friend Sub SetValueQueryObject(schema As String, name As String, code As String, typeName As String) Implements IDbFieldInfo.SetValueQueryObject
            ' The object is kept when name or code is non-empty, or when typeName is non-empty;
            ' with only a schema given, it is cleared and all ValueQuery properties return
            ' Nothing.
            If (String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(code)) = False OrElse (String.IsNullOrEmpty(typeName) = False) Then
                Me.ValueQueryObjectInfo = New DbObjectInfo(schema, name, code, typeName)
            Else
                Me.ValueQueryObjectInfo = Nothing
            End If
        End Sub

        Public ReadOnly Property ValueQuerySchema As String Implements IDbFieldInfo.ValueQuerySchema
            Get
                Return Me.ValueQueryObjectInfo?.ObjectSchema
            End Get
        End Property

        Public ReadOnly Property ValueQueryName As String Implements IDbFieldInfo.ValueQueryName
            Get
                Return Me.ValueQueryObjectInfo?.ObjectName
            End Get
        End Property

        Public ReadOnly Property ValueQueryCode As String Implements IDbFieldInfo.ValueQueryCode
            Get
                Return Me.ValueQueryObjectInfo?.ObjectCode
            End Get
        End Property

        Friend ReadOnly Property ValueQueryType As DbObjectType
            Get
                ' The null-conditional read gives Nothing when no object is set, and If then
                ' substitutes the shared EmptyType.
                Return If(Me.ValueQueryObjectInfo?.ObjectType, EmptyType)
            End Get
        End Property

        Public Property SkipSelect As Boolean Implements IDbQueryBuilderField.SkipSelect

        Public Property DoNotSave As Boolean Implements IDbQueryBuilderField.DoNotSave

        Public Property Name As String Implements IDbQueryBuilderField.Name
            Get
                ' Left returns "" for a Nothing name, so an unset name is returned as is. For a
                ' parameter, "@UserId" reads as "UserId", while a field named "@x" keeps its "@".
                If Left(Me._Name, 1) = "@" AndAlso Me._IsField = False Then
                    Return Me._Name.Substring(1)
                Else
                    Return Me._Name
                End If
            End Get
            Set(value As String)
                Me._Name = value
            End Set
        End Property
        Private _Name As String

        Public Property TranslatedName As String Implements IDbFieldInfo.TranslatedName
            Get
                ' An empty or Nothing translation falls back to Name, so a parameter with no
                ' translation shows its name without "@".
                If String.IsNullOrEmpty(Me._TranslatedName) Then
                    Return Me.Name
                Else
                    Return Me._TranslatedName
                End If
            End Get
            Set(value As String)
                Me._TranslatedName = value
            End Set
        End Property
        Private _TranslatedName As String

        Public ReadOnly Property DisplayDataType As String
            Get
                ' DataTypeProperties is Nothing when there is no Connection, and then the raw
                ' DataType text is shown.
                If Me.DataTypeProperties Is Nothing Then
                    Return Me.DataType
                Else
                    Return Me.DataTypeProperties.FormatDataType(Me.MaxLength, Me.Precision, Me.Scale)
                End If
            End Get
        End Property

        Public ReadOnly Property ExcelDataType As DbExcelType
            Get
                If Me.DataTypeProperties Is Nothing Then
                    Return DbExcelType.Object
                Else
                    Return Me.DataTypeProperties.ExcelType
                End If
            End Get
        End Property
        Private _DataTypeProperties As DbDataTypeProperties
        Friend ReadOnly Property DataTypeProperties As DbDataTypeProperties Implements IDbQueryBuilderField.DataTypeProperties
            Get
                ' The first non-Nothing result is cached. Without a Connection, Nothing is
                ' returned and nothing is cached, so a later read after Connection is set still
                ' resolves.
                If Me._DataTypeProperties Is Nothing Then
                    If Me.Connection Is Nothing Then Return Nothing
                    Me._DataTypeProperties = DbDataTypes.GetDataTypeProperties(Me.Connection.Provider, False, Me.DataType, Me.MaxLength, Me.Precision, Me.Scale, Me.ColumnDefault)
                End If
                Return Me._DataTypeProperties
            End Get
        End Property

        Public ReadOnly Property HasValueQuery As Boolean
            Get
                ' Reads through ValueQueryType, so it never dereferences a missing value-query
                ' object.
                Return Not ValueQueryType.IsEmpty
            End Get
        End Property

        Public ReadOnly Property CharacterMaxLength As Long
            Get
                ' A Nothing MaxLength gives 0.
                Return Me.MaxLength.GetValueOrDefault
            End Get
        End Property

        Public Overridable ReadOnly Property IsContextParameter As Boolean Implements IDbQueryBuilderField.IsContextParameter
            Get
                ' Padding both the list and the name with spaces forces a whole-word match. For
                ' example, "@TableName" trims to "TableName" and matches case-insensitively, while
                ' "table" does not match. A field is never a context parameter.
                Return Me.IsField = False AndAlso " datalanguage sheetname databasename tablename columnname eventname cellvalue ".IndexOf(" " & Me.Name & " ", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public Property ParameterMode As String Implements IDbFieldInfo.ParameterMode
            Get
                ' Returned upper-cased, while the stored value keeps its original case.
                Return UCase(Me._ParameterMode)
            End Get
            Set(value As String)
                Me._ParameterMode = value
            End Set
        End Property
        Private _ParameterMode As String

        Friend Property HasEmptyValue As Boolean?

        Public ReadOnly Property IsInputParameter As Boolean
            Get
                ' An empty mode counts as input. The substring test makes "INOUT" both input and
                ' output, while "OUT" is output only.
                Return String.IsNullOrEmpty(Me.ParameterMode) OrElse Me.ParameterMode.IndexOf("IN", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public ReadOnly Property IsOutputParameter As Boolean Implements IDbQueryBuilderField.IsOutputParameter
            Get
                Return String.IsNullOrEmpty(Me.ParameterMode) = False AndAlso Me.ParameterMode.IndexOf("OUT", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

        Public Property HasValueNames As Boolean Implements IDbFieldInfo.HasValueNames

        Friend Property FilterColumnName As String

        ''' <summary>
        ''' The base version ignores the values; overriding types may use them.
        ''' </summary>
        Public Overridable Sub SetValues(values As IList(Of Tuple(Of Object, Object, Object))) Implements IDbFieldInfo.SetValues
        End Sub

        ''' <summary>
        ''' Set by whoever fills the metadata; only IsNullable has a non-False default from the
        ''' constructor.
        ''' </summary>
        Friend Property IsPrimaryKey As Boolean Implements IDbQueryBuilderField.IsPrimaryKey
        Friend Property IsIdentity As Boolean Implements IDbQueryBuilderField.IsIdentity
        Friend Property IsNullable As Boolean Implements IDbQueryBuilderField.IsNullable
        Friend Property IsComputed As Boolean Implements IDbQueryBuilderField.IsComputed
        Friend Property IsUnique As Boolean Implements IDbQueryBuilderField.IsUnique
        Friend Property ColumnDefault As String Implements IDbQueryBuilderField.ColumnDefault

    End Class

End Namespace
