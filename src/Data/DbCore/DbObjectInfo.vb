' Holds the identity of a queryable object (schema, name, code and type name) with its edit
' procedures and translated texts, plus string helpers that pack and unpack these values.
' DbObjectInfo stores the identity fields and derives FriendlyName and TranslatedName from them.
' After construction, SetQueryObject replaces that identity and calls the QueryObjectChanged hook
' only when a value actually differs. DbObjectType keeps a type name and a DbObjectTypeKind in
' step and answers kind and capability questions. ArrayValueHelper converts between array text and
' value lists, in a ribbon form with square brackets and an SQL form with parentheses.
Namespace Data.DbCore

    ''' <summary>
    ''' Orders DbObjectInfo instances by FriendlyName, ordinal and ignoring case, so "sales.Orders"
    ''' and "SALES.orders" compare as 0.
    ''' </summary>
    Friend Class DbObjectInfoComparer
        Implements IComparer(Of DbObjectInfo)

        '----------------------
        '-- Public Methods
        '   
        Public Function Compare(x As DbObjectInfo, y As DbObjectInfo) As Integer Implements IComparer(Of DbObjectInfo).Compare
            ' A Nothing argument throws instead of sorting first, so a list sorted with this
            ' comparer must not contain Nothing entries.
            If x Is Nothing Then Throw New ArgumentNullException(NameOf(x))
            If y Is Nothing Then Throw New ArgumentNullException(NameOf(y))
            ' FriendlyName itself can be Nothing after the parameterless constructor;
            ' String.Compare orders a Nothing name before any string.
            Return String.Compare(x.FriendlyName, y.FriendlyName, StringComparison.OrdinalIgnoreCase)
        End Function
        '   
        '-- Public Methods
        '----------------------

    End Class

    ''' <summary>
    ''' Identity of one query object plus its procedures and translations. Schema, name and code
    ''' change only through the constructors, SetQueryObject and ClearObjectCode, and FriendlyName
    ''' is recomputed wherever schema or name is assigned.
    ''' </summary>
    Friend Class DbObjectInfo
        Implements IDbObjectInfo

        '----------------------
        '-- Private Members
        '   
        Private _FriendlyName As String
        Private _ObjectSchema As String
        Private _ObjectName As String
        Private _ObjectCode As String
        ''' <summary>
        ''' Created once in a constructor and never replaced; SetQueryObject changes its TypeName in
        ''' place, and ObjectType hands out this same instance.
        ''' </summary>
        Private _ObjectType As DbObjectType
        ''' <summary>
        ''' Raw translation as set; Nothing or empty makes the TranslatedName getter derive a name,
        ''' while SourceTranslatedName exposes this raw value.
        ''' </summary>
        Private _TranslatedName As String

        ''' <summary>
        ''' A space before a carriage return and a line feed followed by a space; ConvertLineBreaks
        ''' removes one such space on each side of a break.
        ''' </summary>
        Private Const PrefixedCr As String = " " & vbCr
        Private Const SuffixedLf As String = vbLf & " "
        '   
        '-- Private Members
        '----------------------

        '----------------------
        '-- Constructors
        '   
        Friend Sub New()
            ' CType selects the String overload. Passing Nothing leaves the type empty: the
            ' TypeName setter sees no change from Nothing, the kind stays at its default value and
            ' IsEmpty is True.
            _ObjectType = New DbObjectType(CType(Nothing, String))
        End Sub

        ''' <summary>
        ''' Assigns the fields directly, without the change check of SetQueryObject, so
        ''' QueryObjectChanged is never called during construction.
        ''' </summary>
        Friend Sub New(schema As String, name As String, code As String, typeName As String)
            _ObjectSchema = schema
            _ObjectName = name
            _ObjectCode = code
            _ObjectType = New DbObjectType(typeName)
            ' Example: schema "sales" and name "Orders" give "sales.Orders"; an empty or Nothing
            ' schema gives "Orders". SetQueryObject repeats the same rule and the two must stay
            ' identical.
            _FriendlyName = If(String.IsNullOrEmpty(schema), name, schema & "." & name)
        End Sub

        ''' <summary>
        ''' Copies only the identity (schema, name, code, type name); procedures, translations and
        ''' routine names come across only through CopyFromObjectInfo. A Nothing argument gives an
        ''' object whose four values are Nothing and whose type is empty.
        ''' </summary>
        Friend Sub New(objectInfo As IDbObjectInfo)
            Me.New(
                    If(objectInfo Is Nothing, Nothing, objectInfo.ObjectSchema),
                    If(objectInfo Is Nothing, Nothing, objectInfo.ObjectName),
                    If(objectInfo Is Nothing, Nothing, objectInfo.ObjectCode),
                    If(objectInfo Is Nothing, Nothing, objectInfo.ObjectType.TypeName))
        End Sub
        '   
        '-- Constructors
        '----------------------

        '----------------------
        '-- Private Methods
        '   
        Private Protected Overridable Sub QueryObjectChanged()
        End Sub
        '   
        '-- Private Methods
        '----------------------

        '----------------------
        '-- Friend Methods
        '   
        Friend Sub CopyFromObjectInfo(objectInfo As IDbObjectInfo)
            ' Nothing leaves this object unchanged.
            If objectInfo Is Nothing Then Return

            InsertProcedure = objectInfo.InsertProcedure
            UpdateProcedure = objectInfo.UpdateProcedure
            DeleteProcedure = objectInfo.DeleteProcedure
            ' The source's TranslatedName getter is read. When the source is a DbObjectInfo
            ' without its own translation, the derived name (for example "sales.Orders") is stored
            ' here as an explicit translation.
            TranslatedName = objectInfo.TranslatedName
            TranslatedDescription = objectInfo.TranslatedDescription
            TranslatedComment = objectInfo.TranslatedComment

            ' Identity goes through SetQueryObject, so the change check runs and
            ' QueryObjectChanged fires only when a value differs.
            SetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, objectInfo.ObjectCode, objectInfo.ObjectType.TypeName)
            ' Routine and specific names are assigned after SetQueryObject, so whatever a
            ' QueryObjectChanged override does to them, they end up equal to the source's values.
            Me.RoutineName = objectInfo.RoutineName
            Me.SpecificName = objectInfo.SpecificName
        End Sub

        ''' <summary>
        ''' Explicit interface member that forwards to the Friend method, so calls through
        ''' IDbObjectInfo and calls inside the assembly share one code path.
        ''' </summary>
        Private Sub IDbObjectInfo_CopyFromObjectInfo(objectInfo As IDbObjectInfo) Implements IDbObjectInfo.CopyFromObjectInfo
            CopyFromObjectInfo(objectInfo)
        End Sub

        ''' <summary>
        ''' Replaces the whole identity at once. With typeName omitted, the type is cleared, so
        ''' callers must pass the current type name to keep it.
        ''' </summary>
        Friend Sub SetQueryObject(schema As String, name As String, code As String, Optional typeName As String = Nothing)
            ' Every value is compared with Ordinal, so a change only in letter case counts as a
            ' change. For the type name this still resets the other fields and calls the hook, but
            ' the TypeName setter ignores case and keeps its old spelling.
            Dim reset As Boolean = Not (String.Equals(_ObjectName, name, StringComparison.Ordinal) AndAlso
            String.Equals(_ObjectCode, code, StringComparison.Ordinal) AndAlso
            String.Equals(_ObjectSchema, schema, StringComparison.Ordinal)) OrElse
            Not String.Equals(ObjectType.TypeName, typeName, StringComparison.Ordinal)

            If Not reset Then Return

            _ObjectSchema = schema
            _ObjectName = name
            _ObjectCode = code
            ' Setting TypeName recomputes the kind through DbObjectTypes.GetTypeKind. This
            ' DbObjectType was built without a change handler, so no TypeChanged callback runs.
            ObjectType.TypeName = typeName
            _FriendlyName = If(String.IsNullOrEmpty(schema), name, schema & "." & name)
            ' QueryObjectChanged is an empty overridable hook here; Private Protected lets only
            ' derived classes in the same assembly override it. It runs last, after FriendlyName
            ' is updated, so an override sees the complete new identity.
            QueryObjectChanged()
        End Sub

        Private Sub IDbObjectInfo_SetQueryObject(schema As String, name As String, code As String, typeName As String) _
            Implements IDbObjectInfo.SetQueryObject
            SetQueryObject(schema, name, code, typeName)
        End Sub

        ''' <summary>
        ''' Drops only the code; FriendlyName does not depend on it, and QueryObjectChanged is not
        ''' called.
        ''' </summary>
        Friend Sub ClearObjectCode()
            _ObjectCode = Nothing
        End Sub
        '   
        '-- Friend Methods
        '----------------------

        '----------------------
        '-- Public Properties:
        '   
        Public ReadOnly Property FriendlyName() As String
            Get
                Return _FriendlyName
            End Get
        End Property

        Public ReadOnly Property ObjectSchema() As String Implements IDbObjectInfo.ObjectSchema
            Get
                Return _ObjectSchema
            End Get
        End Property

        Public ReadOnly Property ObjectName() As String Implements IDbObjectInfo.ObjectName
            Get
                Return _ObjectName
            End Get
        End Property

        Public ReadOnly Property ObjectCode() As String Implements IDbObjectInfo.ObjectCode
            Get
                Return _ObjectCode
            End Get
        End Property

        ''' <summary>
        ''' Returns the shared DbObjectType instance. Setting its TypeName or TypeKind through this
        ''' property changes this object's type without SetQueryObject's check and without calling
        ''' QueryObjectChanged.
        ''' </summary>
        Friend ReadOnly Property ObjectType As DbObjectType Implements IDbObjectInfo.ObjectType
            Get
                Return _ObjectType
            End Get
        End Property

        ''' <summary>
        ''' Plain stored values, copied by CopyFromObjectInfo; nothing here derives them from schema
        ''' or name.
        ''' </summary>
        Public Property RoutineName() As String Implements IDbObjectInfo.RoutineName

        Public Property SpecificName() As String Implements IDbObjectInfo.SpecificName

        ''' <summary>
        ''' For REST settings these three hold URL text packed by SetRestSettings instead of
        ''' procedure names; GetRestSettings and ParseUrl unpack them.
        ''' </summary>
        Public Property InsertProcedure() As String Implements IDbObjectInfo.InsertProcedure

        Public Property UpdateProcedure() As String Implements IDbObjectInfo.UpdateProcedure

        Public Property DeleteProcedure() As String Implements IDbObjectInfo.DeleteProcedure

        ''' <summary>
        ''' True when all three procedures match ignoring case. Three Nothing values count as equal,
        ''' but Nothing and an empty string do not.
        ''' </summary>
        Public ReadOnly Property SameEditProcedures As Boolean
            Get
                Return String.Equals(InsertProcedure, UpdateProcedure, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(InsertProcedure, DeleteProcedure, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Stored translation without the fallback that TranslatedName applies; Nothing when none
        ''' was set.
        ''' </summary>
        Public ReadOnly Property SourceTranslatedName As String
            Get
                Return _TranslatedName
            End Get
        End Property

        Public Property TranslatedName() As String Implements IDbObjectInfo.TranslatedName
            Get
                ' An explicit translation always wins over the derived name.
                If Not String.IsNullOrEmpty(_TranslatedName) Then Return _TranslatedName

                ' An empty or Nothing name is returned as it is, even when a schema is set.
                If String.IsNullOrEmpty(ObjectName) Then Return ObjectName

                ' For schema "sales" and name "Orders": a kind that reaches the
                ' IsExcludeSchemaFromTranslatedName test without being OData or a database object,
                ' and passes it, gives "Orders". Every other path, including an empty schema's
                ' "Orders", gives "sales.Orders" when a schema is set. The OData and
                ' database-object branches return the same text as the final branch.
                If String.IsNullOrEmpty(_ObjectSchema) Then
                    Return ObjectName

                ElseIf ObjectType.IsOData Then
                    Return _ObjectSchema & "." & _ObjectName

                ElseIf ObjectType.IsDbObject Then
                    Return _ObjectSchema & "." & _ObjectName

                ElseIf ObjectType.IsExcludeSchemaFromTranslatedName Then
                    Return ObjectName

                Else

                    Return _ObjectSchema & "." & _ObjectName

                End If
            End Get
            Set(value As String)
                ' Storing Nothing or an empty string brings back the derived name on the next
                ' read.
                _TranslatedName = value
            End Set
        End Property

        Public Property TranslatedDescription() As String Implements IDbObjectInfo.TranslatedDescription

        Public Property TranslatedComment() As String Implements IDbObjectInfo.TranslatedComment

        ''' <summary>
        ''' Translated description with escaped and space-padded line breaks normalized by
        ''' ConvertLineBreaks; DisplayComment does the same for the comment.
        ''' </summary>
        Friend ReadOnly Property DisplayDescription As String
            Get
                Return ConvertLineBreaks(TranslatedDescription)
            End Get
        End Property

        Friend ReadOnly Property DisplayComment As String
            Get
                Return ConvertLineBreaks(TranslatedComment)
            End Get
        End Property

        ''' <summary>
        ''' Type text for display: Nothing for an empty type name, the unchanged type name for OData
        ''' kinds, the fixed text "custom code" for custom code, otherwise the type name in lower
        ''' case, so "Table" becomes "table".
        ''' </summary>
        Public ReadOnly Property TranslatedType As String Implements IDbObjectInfo.TranslatedType
            Get
                If _ObjectType.IsEmpty Then
                    Return Nothing
                ElseIf _ObjectType.IsOData Then
                    Return _ObjectType.TypeName
                ElseIf _ObjectType.IsCustomCode Then
                    Return "custom code"
                Else
                    Return ObjectType.TypeName.ToLowerInvariant
                End If
            End Get
        End Property
        '   
        '-- Public Properties
        '----------------------

        Public Overrides Function ToString() As String
            ' Same text as FriendlyName, so bound lists show "schema.name".
            Return FriendlyName
        End Function

        '----------------------
        '-- Public Shared Methods
        '   
        Friend Shared Function ConvertLineBreaks(value As String) As String
            ' Nothing or empty is returned unchanged.
            If String.IsNullOrEmpty(value) Then Return value
            ' Visual Basic does not process backslash escapes, so the first Replace matches the
            ' four characters backslash, r, backslash, n and turns them into CR LF. That runs
            ' first so the next two replacements also trim spaces next to the new breaks. Example:
            ' "a \r\n b" written with literal backslashes becomes a, CR, LF, b. Each Replace is
            ' one pass, so only one space on each side of a break is removed.
            Return value _
                .Replace("\r\n", vbCrLf) _
                .Replace(PrefixedCr, vbCr) _
                .Replace(SuffixedLf, vbLf)
        End Function

        Friend Shared Function GetBaseUrl(url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing

            ' https is searched first, so its position wins even when an http address appears
            ' earlier in the text.
            Dim startIndex As Integer = url.IndexOf("https://", StringComparison.Ordinal)
            If startIndex < 0 Then startIndex = url.IndexOf("http://", StringComparison.Ordinal)
            ' Without a scheme, scanning for a delimiter starts at the beginning of the text.
            If startIndex < 0 Then startIndex = 0

            Dim endIndex As Integer = url.IndexOfAny({"?"c, "#"c, ";"c, "$"c, " "c, ControlChars.Cr, ControlChars.Lf}, startIndex)
            ' No scheme and no delimiter: the text is returned as it is, without TrimEnd.
            If startIndex = 0 AndAlso endIndex < 0 Then Return url
            If endIndex < 0 Then endIndex = url.Length

            ' Example: "GET " followed by an https address and "?id=1" gives start 4 and end at
            ' the '?', so the result is the address alone.
            url = url.Substring(startIndex, endIndex - startIndex).TrimEnd()
            Return url
        End Function

        Friend Shared Function ExpandUrl(url As String, baseUrl As String) As String
            ' Replaces every "{$url}" token with the base address. An empty url or baseUrl returns
            ' url unchanged, so an unset base leaves the token in place.
            If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(baseUrl) Then Return url
            Return url.Replace("{$url}", baseUrl)
        End Function

        Friend Sub SetRestSettings(createUrl As String, updateUrl As String, deleteUrl As String, body As String, columns As String)
            ' Example: columns "id,name" and body "B" give mid ";columns=id,name" followed by LF,
            ' LF and "B". Concatenating Nothing yields an empty string, so absent parts add
            ' nothing; ParseUrl splits these same markers back out.
            Dim mid As String = If(String.IsNullOrEmpty(columns), Nothing, ";columns=" & columns) & If(String.IsNullOrEmpty(body), Nothing, vbLf & vbLf & body)

            ' Create and update both carry the columns and body. A Nothing URL with a non-empty
            ' mid stores mid alone.
            InsertProcedure = If(String.IsNullOrEmpty(mid), createUrl, createUrl & mid)
            UpdateProcedure = If(String.IsNullOrEmpty(mid), updateUrl, updateUrl & mid)
            ' Delete gets its URL only; no columns or body are appended to it.
            DeleteProcedure = deleteUrl
        End Sub

        ''' <summary>
        ''' Reverses SetRestSettings. ParseUrl writes body and columns only when it finds them, so
        ''' values in the update URL overwrite those from the create URL, and the caller's incoming
        ''' values survive when neither URL has them. The delete URL is returned as stored.
        ''' </summary>
        Friend Sub GetRestSettings(ByRef createUrl As String, ByRef updateUrl As String, ByRef deleteUrl As String, ByRef body As String, ByRef columns As String)
            createUrl = InsertProcedure : updateUrl = UpdateProcedure : deleteUrl = DeleteProcedure
            ParseUrl(createUrl, body, columns)
            ParseUrl(updateUrl, body, columns)
        End Sub

        ''' <summary>
        ''' Splits packed request text in place. The URL keeps only its first line, cut before "
        ''' HTTP/1.1" and before the first ';'. Text after the first blank line goes to body, and
        ''' the value of a ";columns=" parameter goes to columns. An output is left untouched when
        ''' its part is absent.
        ''' </summary>
        Friend Shared Sub ParseUrl(ByRef url As String, ByRef body As String, ByRef columns As String)
            If String.IsNullOrEmpty(url) Then Return

            ' The first line break decides the separator: LF alone, CR followed by LF, or CR
            ' alone. A break at position 0 is not treated as a separator, so such text is not
            ' split into lines.
            Dim index As Integer = url.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            If index > 0 Then
                Dim sep As String = If(url(index) = ControlChars.Lf, vbLf, If(index >= url.Length - 1 OrElse url(index + 1) <> ControlChars.Lf, vbCr, vbCrLf))
                ' A doubled separator marks the blank line; with LF this is the LF LF that
                ' SetRestSettings writes before the body.
                index = url.IndexOf(sep & sep)
                If index > 0 Then
                    ' Skips both separators and trims, so body excludes the blank line and
                    ' surrounding whitespace.
                    body = url.Substring(index + sep.Length + sep.Length).Trim
                    url = url.Substring(0, index)
                End If

                ' Any lines after the first, such as headers, are dropped from the URL.
                index = url.IndexOf(sep)
                If index > 0 Then
                    url = url.Substring(0, index)
                End If
            End If

            index = url.IndexOf(" HTTP/1.1", StringComparison.Ordinal)
            ' Drops " HTTP/1.1" and everything after it from a request line.
            If index > 0 Then url = url.Substring(0, index).TrimEnd()

            index = url.IndexOf(";"c)
            If index < 0 Then Return

            ' The URL is cut at the first ';' even when no columns parameter follows, so any other
            ' ';' parameters are discarded.
            Dim rest As String = url.Substring(index)
            url = url.Substring(0, index)

            index = rest.IndexOf(";columns=", StringComparison.OrdinalIgnoreCase)
            If index < 0 Then Return
            ' 9 is the length of ";columns=". Example: rest ";columns=id,name;x=1" gives columns
            ' "id,name".
            columns = rest.Substring(index + 9)
            index = columns.IndexOf(";"c)
            If index > 0 Then columns = columns.Substring(0, index)
        End Sub

        ''' <summary>
        ''' These comparisons accept Nothing: a Nothing object counts as having Nothing schema,
        ''' name, code and type, so two Nothing arguments are equal. Names, schemas and code are
        ''' compared case-sensitively; types are compared by type name ignoring case.
        ''' </summary>
        Friend Shared Function EqualSchemaNameTypeCode(objA As IDbObjectInfo, objB As IDbObjectInfo) As Boolean
            Return EqualSchemaNameType(objA, objB) AndAlso
            String.Equals(If(objA Is Nothing, Nothing, objA.ObjectCode),
            If(objB Is Nothing, Nothing, objB.ObjectCode),
            StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Name, schema and type; code is ignored.
        ''' </summary>
        Friend Shared Function EqualSchemaNameType(objA As IDbObjectInfo, objB As IDbObjectInfo) As Boolean
            Return String.Equals(If(objA Is Nothing, Nothing, objA.ObjectName),
            If(objB Is Nothing, Nothing, objB.ObjectName),
            StringComparison.Ordinal) AndAlso
            EqualSchemaType(objA, objB)
        End Function

        ''' <summary>
        ''' Schema and name only; type and code are ignored.
        ''' </summary>
        Friend Shared Function EqualSchemaName(objA As IDbObjectInfo, objB As IDbObjectInfo) As Boolean
            Return String.Equals(If(objA Is Nothing, Nothing, objA.ObjectName),
            If(objB Is Nothing, Nothing, objB.ObjectName),
            StringComparison.Ordinal) AndAlso
            String.Equals(If(objA Is Nothing, Nothing, objA.ObjectSchema),
            If(objB Is Nothing, Nothing, objB.ObjectSchema),
            StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' DbObjectType.Equals treats a Nothing type like a type with a Nothing name.
        ''' </summary>
        Friend Shared Function EqualSchemaType(objA As IDbObjectInfo, objB As IDbObjectInfo) As Boolean
            Return DbObjectType.Equals(If(objA Is Nothing, Nothing, objA.ObjectType),
            If(objB Is Nothing, Nothing, objB.ObjectType)) AndAlso
            String.Equals(If(objA Is Nothing, Nothing, objA.ObjectSchema),
            If(objB Is Nothing, Nothing, objB.ObjectSchema),
            StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' After an exact match fails, both texts are compared with all spaces removed, so "a = 1"
        ''' equals "a=1". Tabs and line breaks still count, and Nothing never equals an empty
        ''' string.
        ''' </summary>
        Friend Shared Function EqualCommandText(objA As String, objB As String) As Boolean
            If String.Equals(objA, objB, StringComparison.Ordinal) Then Return True
            If String.IsNullOrEmpty(objA) OrElse String.IsNullOrEmpty(objB) Then Return False
            Return String.Equals(objA.Replace(" ", ""), objB.Replace(" ", ""), StringComparison.Ordinal)
        End Function
        '   
        '-- Public Shared Methods
        '----------------------

    End Class

    ''' <summary>
    ''' Keeps a type name and its DbObjectTypeKind in step: setting either recomputes the other, and
    ''' a handler given to the constructor runs after each real change. Kind tests read the kind;
    ''' IsEmpty and IsUpdatableView read the name.
    ''' </summary>
    <DebuggerDisplay("{TypeName}")>
    Friend Class DbObjectType
        ''' <summary>
        ''' Set only by the constructor that takes a handler; when it is Nothing, changes raise no
        ''' callback.
        ''' </summary>
        Private ReadOnly TypeChanged As Action

        ''' <summary>
        ''' Compares type names ignoring case. Nothing types compare as Nothing names, so two
        ''' Nothing arguments are equal, and so are a Nothing type and a type with no name.
        ''' </summary>
        Public Overloads Shared Function Equals(typeA As DbObjectType, typeB As DbObjectType) As Boolean
            Return String.Equals(typeA?.TypeName, typeB?.TypeName, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overloads Function Equals(objectType As DbObjectType) As Boolean
            Return Equals(Me, objectType)
        End Function

        Public Overloads Function [Equals](typeName As String) As Boolean
            Return String.Equals(_TypeName, typeName, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Leaves the name Nothing and the kind at its default value.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(typeName As String)
            Me.TypeName = typeName
        End Sub

        ''' <summary>
        ''' When typeKind equals the default kind, the setter sees no change and the name stays
        ''' Nothing.
        ''' </summary>
        Public Sub New(typeKind As DbObjectTypeKind)
            Me.TypeKind = typeKind
        End Sub

        ''' <summary>
        ''' Assigns the fields directly, so the handler is not called for the initial value, and the
        ''' kind is computed even for a Nothing name.
        ''' </summary>
        Public Sub New(typeName As String, typeChangedHandler As Action)
            _TypeName = typeName
            _TypeKind = DbObjectTypes.GetTypeKind(typeName)
            TypeChanged = typeChangedHandler
        End Sub

        Public Overrides Function ToString() As String
            Return TypeName
        End Function

        '----------------------
        '-- Db AS-IS
        '------
        Public Property TypeName() As String
            Get
                Return _TypeName
            End Get
            Set(value As String)
                ' The check ignores case, so a change only in letter case keeps the old spelling
                ' and kind and raises no callback.
                If Not String.Equals(value, _TypeName, StringComparison.OrdinalIgnoreCase) Then
                    _TypeName = value
                    ' The kind is always derived from the name through DbObjectTypes.GetTypeKind.
                    _TypeKind = DbObjectTypes.GetTypeKind(value)
                    ' Runs after both fields are updated, so the handler sees a matching name and
                    ' kind.
                    If TypeChanged IsNot Nothing Then TypeChanged()
                End If
            End Set
        End Property
        Private _TypeName As String

        Public Property TypeKind() As DbObjectTypeKind
            Get
                Return _TypeKind
            End Get
            Set(value As DbObjectTypeKind)
                ' Setting the current kind changes nothing. A new kind replaces the name with the
                ' kind's Name, dropping any custom spelling.
                If value <> _TypeKind Then
                    _TypeKind = value
                    _TypeName = _TypeKind.Name
                    If TypeChanged IsNot Nothing Then TypeChanged()
                End If
            End Set
        End Property
        Private _TypeKind As DbObjectTypeKind
        '------
        '-- Db AS-IS
        '----------------------

        '------------------------------
        '-- Compatible with database --
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' Empty means the type name is Nothing or empty; the kind is not consulted.
                Return String.IsNullOrEmpty(_TypeName)
            End Get
        End Property

        Public ReadOnly Property IsQueryListSupported() As Boolean
            Get
                ' Database objects, code, OData kinds and an unset type.
                Return IsDbObject OrElse
                IsCode OrElse
                IsOData OrElse
                IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' The query-list kinds plus custom code, HTTP and text; Cmd and Macro return False.
        ''' </summary>
        Public ReadOnly Property IsMetadataSupported() As Boolean
            Get
                Return IsDbObject OrElse
                IsCode OrElse
                IsCustomCode OrElse
                IsOData OrElse
                IsHttp OrElse
                IsText OrElse
                IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' The metadata kinds plus Cmd and Macro, but an empty type returns False here.
        ''' </summary>
        Public ReadOnly Property IsCommandValuesSupported() As Boolean
            Get
                Return IsDbObject OrElse
                IsCode OrElse
                IsCustomCode OrElse
                IsOData OrElse
                IsHttp OrElse
                IsText OrElse
                IsCmd OrElse
                IsMacro
            End Get
        End Property

        ''' <summary>
        ''' Database objects, code, OData, HTTP and text; custom code returns False.
        ''' </summary>
        Public ReadOnly Property IsFieldsSupported() As Boolean
            Get
                Return IsDbObject OrElse
                IsCode OrElse
                IsOData OrElse
                IsHttp OrElse
                IsText
            End Get
        End Property

        ''' <summary>
        ''' Routines, OData function and action imports, code, custom code, HTTP, text, Cmd and
        ''' Macro; tables, views and entity sets return False.
        ''' </summary>
        Public ReadOnly Property IsParametersSupported() As Boolean
            Get
                Return IsRoutine OrElse
                IsOperationImport OrElse
                IsCode OrElse
                IsCustomCode OrElse
                IsHttp OrElse
                IsText OrElse
                IsCmd OrElse
                IsMacro
            End Get
        End Property

        ''' <summary>
        ''' Same kinds as parameter support, without Cmd and Macro.
        ''' </summary>
        Public ReadOnly Property IsParameterInfoSupported() As Boolean
            Get
                Return IsRoutine OrElse
                IsOperationImport OrElse
                IsCode OrElse
                IsCustomCode OrElse
                IsHttp OrElse
                IsText
            End Get
        End Property

        ''' <summary>
        ''' Code, HTTP, text, Cmd and Macro; custom code and database objects return False.
        ''' </summary>
        Public ReadOnly Property IsObjectCodeSupported() As Boolean
            Get
                Return IsCode OrElse
                IsHttp OrElse
                IsText OrElse
                IsCmd OrElse
                IsMacro
            End Get
        End Property

        ''' <summary>
        ''' Negative test: every kind except text, HTTP and the OData kinds returns True, including
        ''' an empty type.
        ''' </summary>
        Public ReadOnly Property IsQueryTableSupported() As Boolean
            Get
                Return Not IsText AndAlso
                Not IsWeb
            End Get
        End Property

        ''' <summary>
        ''' Looked up by type name through DbObjectTypes.IsDbUpdatableView, not by kind.
        ''' </summary>
        Public ReadOnly Property IsUpdatableView As Boolean
            Get
                Return DbObjectTypes.IsDbUpdatableView(_TypeName)
            End Get
        End Property

        ''' <summary>
        ''' Kinds for which DbObjectInfo.TranslatedName may drop the schema.
        ''' </summary>
        Public ReadOnly Property IsExcludeSchemaFromTranslatedName As Boolean
            Get
                Return IsMacro OrElse
                IsCmd OrElse
                IsOutlookAppointment OrElse
                IsOutlookEmail OrElse
                IsOutlookTask OrElse
                IsShowSheets OrElse
                IsHideSheets OrElse
                IsSelectSheet
            End Get
        End Property
        '------
        '-- Compatible with database --
        '------------------------------

        '----------------------
        '-- Db Kinds
        '------
        Public ReadOnly Property IsTableOrView() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Table OrElse
                        _TypeKind = DbObjectTypeKind.View
            End Get
        End Property

        Public ReadOnly Property IsRoutine() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Procedure OrElse
                        _TypeKind = DbObjectTypeKind.Function
            End Get
        End Property

        Public ReadOnly Property IsRoutineOrCode() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Procedure OrElse
                        _TypeKind = DbObjectTypeKind.Function OrElse
                        _TypeKind = DbObjectTypeKind.Code
            End Get
        End Property

        ''' <summary>
        ''' Tables, views, procedures and functions.
        ''' </summary>
        Public ReadOnly Property IsDbObject() As Boolean
            Get
                Return IsTableOrView OrElse IsRoutine
            End Get
        End Property

        ''' <summary>
        ''' Database objects plus queries, code and custom code.
        ''' </summary>
        Public ReadOnly Property IsDb() As Boolean
            Get
                Return IsTableOrView OrElse IsRoutine OrElse IsQuery OrElse IsCode OrElse IsCustomCode
            End Get
        End Property

        Public ReadOnly Property IsOperationImport() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.FunctionImport OrElse
                        _TypeKind = DbObjectTypeKind.ActionImport
            End Get
        End Property

        ''' <summary>
        ''' Entity sets and both import kinds; IsOperationImport is this set without entity sets.
        ''' </summary>
        Public ReadOnly Property IsOData() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.EntitySet OrElse
                        _TypeKind = DbObjectTypeKind.FunctionImport OrElse
                        _TypeKind = DbObjectTypeKind.ActionImport
            End Get
        End Property

        ''' <summary>
        ''' HTTP plus all OData kinds; IsQueryTableSupported returns False for these.
        ''' </summary>
        Public ReadOnly Property IsWeb() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Http OrElse
                        IsOData
            End Get
        End Property

        Public ReadOnly Property IsTable() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Table
            End Get
        End Property

        Public ReadOnly Property IsView() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.View
            End Get
        End Property

        Public ReadOnly Property IsProcedure() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Procedure
            End Get
        End Property

        Public ReadOnly Property IsFunction() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Function
            End Get
        End Property

        Public ReadOnly Property IsCode() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Code
            End Get
        End Property

        Public ReadOnly Property IsHttp() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Http
            End Get
        End Property

        Public ReadOnly Property IsText() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Text
            End Get
        End Property

        Public ReadOnly Property IsEntitySet() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.EntitySet
            End Get
        End Property

        Public ReadOnly Property IsFuncionImport() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.FunctionImport
            End Get
        End Property

        Public ReadOnly Property IsActionImport() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.ActionImport
            End Get
        End Property

        Public ReadOnly Property IsCustomCode() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.CustomCode
            End Get
        End Property

        Public ReadOnly Property IsQuery() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Query
            End Get
        End Property

        Public ReadOnly Property IsRange() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Range
            End Get
        End Property

        Public ReadOnly Property IsValues() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Values
            End Get
        End Property

        Public ReadOnly Property IsMenuSeparator() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.MenuSeparator
            End Get
        End Property

        Public ReadOnly Property IsCmd() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Cmd
            End Get
        End Property

        Public ReadOnly Property IsMacro() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Macro
            End Get
        End Property

        Public ReadOnly Property IsShowSheets() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.ShowSheets
            End Get
        End Property

        Public ReadOnly Property IsHideSheets() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.HideSheets
            End Get
        End Property

        Public ReadOnly Property IsSelectSheet() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.SelectSheet
            End Get
        End Property

        Public ReadOnly Property IsRefresh() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Refresh
            End Get
        End Property

        Public ReadOnly Property IsPDF() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Pdf
            End Get
        End Property

        Public ReadOnly Property IsReport() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.Report
            End Get
        End Property

        Public ReadOnly Property IsOutlookAppointment() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.OutlookAppointment
            End Get
        End Property

        Public ReadOnly Property IsOutlookTask() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.OutlookTask
            End Get
        End Property

        Public ReadOnly Property IsOutlookEmail() As Boolean
            Get
                Return _TypeKind = DbObjectTypeKind.OutlookEmail
            End Get
        End Property
        '------
        '-- Db Kinds
        '----------------------

    End Class

    ''' <summary>
    ''' Lightweight list entry. QueryObject joins schema and name by the same rule as
    ''' DbObjectInfo.FriendlyName, and TranslatedName falls back to QueryObject without any
    ''' type-based rules.
    ''' </summary>
    Friend Class DbQueryListInfo
        Implements IDbQueryListInfo

        Public Sub New()

        End Sub

        Public Property ObjectSchema As String Implements IDbQueryListInfo.ObjectSchema
        Public Property ObjectName As String Implements IDbQueryListInfo.ObjectName
        Public Property Version As String Implements IDbQueryListInfo.Version

        Public ReadOnly Property QueryObject As String Implements IDbQueryListInfo.QueryObject
            Get
                ' Example: schema "sales" and name "Orders" give "sales.Orders"; an empty schema
                ' gives "Orders".
                If String.IsNullOrEmpty(ObjectSchema) Then
                    Return ObjectName
                Else
                    Return ObjectSchema & "." & ObjectName
                End If
            End Get
        End Property

        Private _TranslatedName As String
        Public Property TranslatedName As String Implements IDbQueryListInfo.TranslatedName
            Get
                ' An empty or Nothing translation falls back to QueryObject, so a translation set
                ' to "" cannot be read back.
                If String.IsNullOrEmpty(_TranslatedName) Then
                    Return QueryObject
                Else
                    Return _TranslatedName
                End If
            End Get
            Set(value As String)
                _TranslatedName = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return QueryObject
        End Function

    End Class

    ''' <summary>
    ''' Converts between array text and value lists. The ribbon form uses square brackets and a
    ''' double or single quote, and strips quotes from items; the SQL form uses parentheses and
    ''' single quotes and keeps them. Parsing for both forms goes through ParseArrayString.
    ''' </summary>
    Friend NotInheritable Class ArrayValueHelper

        '----------------------
        '-- Constructors
        '   
        Public Sub New()

        End Sub
        '   
        '-- Constructors
        '----------------------

        '--------------------------------------------------------------------------------
        '-- Public Methods
        '------
        Friend Shared Function GetRibbonArrayStringValues(value As String) As IList(Of String)
            ' Nothing or empty gives an empty list, not a list with one empty item.
            If String.IsNullOrEmpty(value) Then Return New List(Of String)()

            ' The first quote character found decides the quote style, so "['a','b']" is parsed
            ' with single quotes. A quote at position 0 is ignored, and double quote is the
            ' default.
            Dim index As Integer = value.IndexOfAny({""""c, "'"c})
            Dim quote As Char = If(index > 0, value(index), """"c)
            Return GetArrayStringValues(value, "["c, "]"c, quote, True)
        End Function

        Friend Shared Function GetSqlArrayStringValues(value As String) As IList(Of String)
            If String.IsNullOrEmpty(value) Then Return New List(Of String)()

            ' SQL items keep their quotes: "('a','b')" gives "'a'" and "'b'".
            Return GetArrayStringValues(value, "("c, ")"c, "'"c, False)
        End Function

        ''' <summary>
        ''' Clears values first, then converts each item with ExcelValueHelper.ParseSqlValue for the
        ''' given Excel type; values must not be Nothing.
        ''' </summary>
        Friend Shared Sub ParseRibbonArray(value As String, excelType As DbExcelType, values As IList(Of Object))
            values.Clear()

            Dim strValues As IList(Of String) = ArrayValueHelper.GetRibbonArrayStringValues(value)
            For Each v As String In strValues
                values.Add(ExcelValueHelper.ParseSqlValue(v, excelType))
            Next
        End Sub

        ''' <summary>
        ''' Same steps as ParseRibbonArray, using the SQL form.
        ''' </summary>
        Friend Shared Sub ParseSqlArray(value As String, excelType As DbExcelType, values As IList(Of Object))
            values.Clear()

            Dim strValues As IList(Of String) = ArrayValueHelper.GetSqlArrayStringValues(value)
            For Each v As String In strValues
                values.Add(ExcelValueHelper.ParseSqlValue(v, excelType))
            Next
        End Sub

        Friend Shared Function GetArrayStringValues(value As String,
                                                            openBracket As Char, closeBracket As Char,
                                                            quote As Char, replaceQuotes As Boolean
                                                            ) As IList(Of String)
            ' Wraps ParseArrayString with a new list.
            Dim values As New List(Of String)()
            ParseArrayString(value, openBracket, closeBracket, quote, replaceQuotes, values)
            Return values
        End Function

        ''' <summary>
        ''' Text that is empty gives no items. Text that does not end with the close bracket, does
        ''' not start with the open bracket (or "IN (" for parentheses), or has no comma gives one
        ''' item with the whole text, brackets included, so "[a]" gives "[a]".
        ''' </summary>
        Friend Shared Sub ParseArrayString(value As String,
                                                        openBracket As Char, closeBracket As Char,
                                                        quote As Char, replaceQuotes As Boolean,
                                                        values As IList(Of String))
            values.Clear()
            If String.IsNullOrEmpty(value) Then Return

            If Not value.EndsWith(closeBracket, StringComparison.Ordinal) Then
                values.Add(value)
                Return
            End If

            ' Index of char next to bracket/quote
            Dim startIndex As Integer = 1
            ' For parentheses a leading IN keyword is accepted. For "IN (1,2)", the blank after IN
            ' is skipped and the '(' at index 3 makes startIndex 4. Any other character before '('
            ' stops the scan.
            If Not value.StartsWith(openBracket, StringComparison.Ordinal) Then
                ' Handle unescaped Excel IN statement
                If openBracket = "("c AndAlso value.StartsWith("IN", StringComparison.OrdinalIgnoreCase) _
                    Then
                    For i As Integer = 2 To value.Length - 1
                        If value(i) = openBracket Then
                            startIndex = i + 1
                            Exit For
                        ElseIf Not Char.IsWhiteSpace(value(i)) Then
                            Exit For
                        End If
                    Next
                End If
                ' startIndex is still 1 only when no bracket was found, since a found '(' lies at
                ' index 2 or later.
                If startIndex = 1 Then
                    values.Add(value)
                    Return
                End If
            End If

            ' Without a comma even bracketed text stays a single item, brackets included.
            If value.IndexOf(","c) < 0 Then
                values.Add(value)
                Return
            End If

            ' Without quotes, items are the comma-split inner text, each trimmed: "[1, 2,]" gives
            ' "1", "2" and an empty string, not Nothing.
            If value.IndexOf(quote) < 0 Then
                Dim parts As String() = value.Substring(startIndex, value.Length - startIndex - 1).Split(","c)
                For Each part As String In parts
                    values.Add(part.Trim)
                Next
                Return
            End If

            ' prevEndIndex holds the position of the last quote seen; comparing it with startIndex
            ' tells whether the current item contained a quote.
            Dim prevEndIndex As Integer = 0
            Dim quoteOpen As Boolean
            ' The loop stops before the closing bracket.
            For i As Integer = startIndex To value.Length - 2
                If value(i) = quote Then
                    ' A doubled quote inside an item toggles the state twice, so the item stays
                    ' open and commas inside it are kept.
                    quoteOpen = Not quoteOpen
                    ' With replaceQuotes, an item's first opening quote moves the start past it,
                    ' dropping that quote and any blanks before it.
                    If quoteOpen AndAlso replaceQuotes AndAlso prevEndIndex < startIndex Then startIndex = i + 1
                    prevEndIndex = i
                ElseIf Not quoteOpen Then
                    Select Case value(i)
                        Case ","c
                            ' An empty slot such as ",," gives Nothing.
                            If startIndex = i Then
                                values.Add(Nothing)
                            ElseIf prevEndIndex < startIndex Then
                                ' An item without quotes is taken raw, without trimming.
                                values.Add(value.Substring(startIndex, i - startIndex))
                            ElseIf replaceQuotes Then
                                ' Text between the opening quote and the last closing quote, with
                                ' doubled quotes collapsed; characters after the closing quote are
                                ' dropped.
                                values.Add(value.Substring(startIndex, prevEndIndex - startIndex).Replace(quote & quote, quote))
                            Else
                                ' Keeps both quotes: from the item start through the last quote.
                                values.Add(value.Substring(startIndex, prevEndIndex - startIndex + 1))
                            End If
                            startIndex = i + 1
                    End Select
                End If

            Next

            ' The last item ends at the bracket instead of a comma, and a trailing comma gives
            ' Nothing. Example: ["x",,"y""z"] with replaceQuotes gives "x", Nothing and y"z.
            If startIndex = value.Length - 1 Then
                values.Add(Nothing)
            ElseIf prevEndIndex < startIndex Then
                values.Add(value.Substring(startIndex, value.Length - 1 - startIndex))
            ElseIf replaceQuotes Then
                values.Add(value.Substring(startIndex, prevEndIndex - startIndex).Replace(quote & quote, quote))
            Else
                values.Add(value.Substring(startIndex, prevEndIndex - startIndex + 1))
            End If

        End Sub

        ''' <summary>
        ''' Writes the ribbon form that GetRibbonArrayStringValues reads back. No values give
        ''' Nothing, and a single value gives its plain text without brackets or quotes. Otherwise
        ''' items go inside square brackets. A Nothing item leaves an empty slot, and a string
        ''' holding a double quote or comma is wrapped in double quotes, with inner quotes doubled.
        ''' Example: {"a,b", 5, Nothing} gives ["a,b",5,], which parses back to "a,b", "5" and
        ''' Nothing.
        ''' </summary>
        Friend Shared Function GetArrayString(Of T)(values As IList(Of T)) As String
            If values Is Nothing OrElse values.Count = 0 Then Return Nothing
            If values.Count = 1 Then Return If(values(0) Is Nothing, Nothing, values(0).ToString())

            Dim sb As New Text.StringBuilder()
            sb.Append("["c)
            For Each v As T In values
                ' TryCast through Object sends non-string values such as numbers to
                ' Append(Object), which writes their ToString text.
                Dim strValue As String = TryCast(CObj(v), String)
                If v Is Nothing Then
                ElseIf strValue Is Nothing Then
                    sb.Append(v)
                ElseIf strValue.IndexOf(""""c) >= 0 Then
                    sb.Append(""""c)
                    sb.Append(strValue.Replace("""", """"""))
                    sb.Append(""""c)
                ElseIf strValue.IndexOf(","c) >= 0 Then
                    sb.Append(""""c)
                    sb.Append(strValue)
                    sb.Append(""""c)
                Else
                    sb.Append(strValue)
                End If
                ' Every item, empty or not, is followed by a comma; the last comma is removed
                ' after the loop.
                sb.Append(","c)
            Next
            '  remove the last comma
            sb.Remove(sb.Length - 1, 1)
            sb.Append("]"c)

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' SQL counterpart: an empty list gives "()". Every value, even a single one, is formatted
        ''' by DbSqlValueHelper.FormatSqlValue and placed inside parentheses.
        ''' </summary>
        Friend Shared Function GetSqlArrayString(values As IList(Of Object), dataTypeProperties As DbDataTypeProperties) As String
            If values.Count = 0 Then Return "()"

            Dim sb As New Text.StringBuilder()
            sb.Append("("c)
            For Each v As Object In values
                Dim strValue As String = DbSqlValueHelper.FormatSqlValue(v, dataTypeProperties, True)
                sb.Append(strValue)
                sb.Append(","c)
            Next
            '  remove the last comma
            sb.Remove(sb.Length - 1, 1)
            sb.Append(")"c)

            Return sb.ToString()
        End Function
        '------
        '-- Public Methods
        '--------------------------------------------------------------------------------

    End Class

End Namespace
