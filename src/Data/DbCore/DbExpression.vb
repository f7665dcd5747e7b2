' Represents one filter condition, either parsed from SQL-like or shorthand text by TryParse or
' built directly from range bounds. TryParse picks the operator and splits the raw operand text
' into SourceValue1 and SourceValue2. The two-argument constructor derives Kind from the operator
' through GetTypeKind. The Object and Date constructors fill Value1 and Value2 instead, turning a
' missing bound into a single-sided >= or <= comparison. Equality first compares the source text,
' then falls back to operator, operand text and typed values.
Namespace Data.DbCore
<DebuggerDisplay("{" & NameOf(DbExpression.SourceExpression) & "}")>
Friend Class DbExpression
    Implements IEquatable(Of DbExpression)
    Public Kind As DbExpressionType
    ''' <summary>
    ''' True only for expressions built by the (source, operation) constructor with operation IN.
    ''' That path also creates the empty Values list, which TryParse leaves unfilled.
    ''' </summary>
    Public ReadOnly Property IsArray As Boolean
    Public SourceExpression As String
    Public SourceValue1 As String
    Public SourceValue2 As String
    Public Operation As String
    Public Values As IList(Of Object)
    Public Value1, Value2 As Object
    Public Property Date1 As DateTime
        Get
            ' Returns Date.MinValue when Value1 is not a DateTime, the same sentinel the Date
            ' constructor treats as an open lower bound.
            Return If(TypeOf Value1 Is DateTime, CDate(Value1), Date.MinValue)
        End Get
        Set(value As DateTime)
            Value1 = value
        End Set
    End Property
    Public Property Date2 As DateTime
        Get
            ' Date.MaxValue is the open upper-bound sentinel, so a missing or non-date Value2
            ' reads as unbounded.
            Return If(TypeOf Value2 Is DateTime, CDate(Value2), Date.MaxValue)
        End Get
        Set(value As DateTime)
            Value2 = value
        End Set
    End Property

#Region "Constructor"
    Public Sub New(kind As DbExpressionType)
        Me.Kind = kind
    End Sub
    Public Sub New(operation As String)
        ' The operation text doubles as the source expression, so ToString and equality see the
        ' operator itself.
        Me.New(operation, operation)
    End Sub
    Public Sub New(sourceExpression As String, operation As String)
        Me.SourceExpression = sourceExpression
        Me.Operation = operation
        Kind = GetTypeKind(operation)
        If Kind = DbExpressionType.Array Then
            _IsArray = True
            Values = New List(Of Object)
        End If
    End Sub
    Public Sub New(sourceExpression As String, operation As String, sourceValue1 As String)
        Me.SourceExpression = sourceExpression
        Me.Operation = operation
        Me.SourceValue1 = sourceValue1
        ' Kind is Unary whatever operation is passed, unlike the two-argument constructor, which
        ' consults GetTypeKind.
        Kind = DbExpressionType.Unary
    End Sub
    Public Sub New(sourceExpression As String, operation As String, sourceValue1 As String, sourceValue2 As String)
        Me.SourceExpression = sourceExpression
        Me.Operation = operation
        Me.SourceValue1 = sourceValue1
        Me.SourceValue2 = sourceValue2
        Kind = DbExpressionType.Binary
    End Sub
    Public Sub New(value1 As Date, value2 As Date)
        ' MinValue and MaxValue become Nothing so they act as missing bounds. For example,
        ' (MinValue, d) becomes a Unary <= d.
        Me.New(If(value1 = Date.MinValue, Nothing, CObj(value1)), If(value2 = Date.MaxValue, Nothing, CObj(value2)))
    End Sub
    ''' <summary>
    ''' Both bounds give BETWEEN, and only one gives &gt;= or &lt;=. With neither, Kind is Unknown
    ''' and there is no operation. SourceExpression stays Nothing, so ToString returns Nothing and
    ''' equality falls through to the field comparison.
    ''' </summary>
    Public Sub New(value1 As Object, value2 As Object)
        If Not value1 Is Nothing AndAlso Not value2 Is Nothing Then
            Kind = DbExpressionType.Binary
            Operation = DbExpressionOperationNames.Between
            Me.Value1 = value1
            Me.Value2 = value2
        ElseIf Not value1 Is Nothing Then
            Kind = DbExpressionType.Unary
            Operation = DbExpressionOperationNames.Ge
            Me.Value1 = value1
        ElseIf Not value2 Is Nothing Then
            Kind = DbExpressionType.Unary
            Operation = DbExpressionOperationNames.Le
            ' The upper bound stays in Value2 even for a Unary comparison, so Date2 still reads
            ' it.
            Me.Value2 = value2
        Else
            Kind = DbExpressionType.Unknown
        End If
    End Sub
#End Region

#Region "ToString"
    Public Overloads Function ToString() As String
        Return Me.SourceExpression
    End Function
#End Region

#Region "GetTypeKind"
    ''' <summary>
    ''' Example: "IS NULL" maps to IsNull, "IN" to Array and "BETWEEN" to Binary. Any other
    ''' non-empty text, such as "&gt;=", maps to Unary.
    ''' </summary>
    Private Shared Function GetTypeKind(operation As String) As DbExpressionType
        If String.IsNullOrEmpty(operation) Then
            Return DbExpressionType.Unknown
        Else
            Select Case operation
                Case DbExpressionOperationNames.IsNull
                    Return DbExpressionType.IsNull
                Case DbExpressionOperationNames.IsNotNull
                    Return DbExpressionType.IsNotNull
                Case DbExpressionOperationNames.In
                    Return DbExpressionType.Array
                Case DbExpressionOperationNames.Between
                    Return DbExpressionType.Binary
                Case Else
                    Return DbExpressionType.Unary
            End Select
        End If
    End Function
#End Region

#Region "TryParse"
    Friend Shared Function TryParse(value As String, ByRef expression As DbExpression) As Boolean
        Return TryParse(value, expression, False)
    End Function
    Friend Shared Function TryParse(value As String, ByRef expression As DbExpression, sqlOnly As Boolean) As Boolean
        ' Shorter input is rejected before any branch reads value(1) or the last character.
        If String.IsNullOrEmpty(value) OrElse value.Length < 2 Then
            Return False
        End If
        ' The first pass recognises SQL-style syntax. A prefix that matches no pattern here falls
        ' through to the looser forms below unless sqlOnly is set.
        Select Case value(0)
            Case "<"c, ">"c
                ' Example: ">=10" gives operation ">=" and operand "10", while ">10" gives ">" and
                ' "10".
                If value(1) = "=" Then
                    expression = New DbExpression(value, value.Substring(0, 2), value.Substring(2).Trim())
                Else
                    expression = New DbExpression(value, value(0), value.Substring(1).Trim())
                End If
                Return True

            Case "B"c, "b"c
                If value.StartsWith("BETWEEN ", StringComparison.OrdinalIgnoreCase) Then
                    Dim i = value.IndexOf(" AND ", StringComparison.OrdinalIgnoreCase)
                    ' " AND " must sit at or after the end of the 8-character "BETWEEN " prefix.
                    ' Example: "BETWEEN 1 AND 5" finds it at 9, giving "1" and "5".
                    If i < 8 Then Return False
                    Dim p1 = value.Substring(8, i - 8).Trim(), p2 = value.Substring(i + 5).Trim()
                    expression = New DbExpression(value, "BETWEEN", p1, p2)
                    Return True
                End If

            Case "I"c, "i"c
                If value.Equals("IS NULL", StringComparison.OrdinalIgnoreCase) Then
                    expression = New DbExpression(value, "IS NULL")
                    Return True
                End If
                If value.Equals("IS NOT NULL", StringComparison.OrdinalIgnoreCase) Then
                    expression = New DbExpression(value, "IS NOT NULL")
                    Return True
                End If
                ' Only the outer shape is checked here, and the list items are not split.
                If value(value.Length - 1) = ")"c AndAlso (value.StartsWith("IN (", StringComparison.OrdinalIgnoreCase) OrElse value.StartsWith("IN(", StringComparison.OrdinalIgnoreCase)) Then
                    expression = New DbExpression(value, "IN")
                    Return True
                End If
        End Select

        If sqlOnly Then
            Return False
        End If

        Select Case value(0)
            Case "N"c
                ' These looser keywords match case-sensitively, unlike the SQL forms above.
                If value.Equals("Null", StringComparison.Ordinal) Then
                    expression = New DbExpression(value, "IS NULL")
                    Return True
                End If
                If value.Equals("Not Null", StringComparison.Ordinal) Then
                    expression = New DbExpression(value, "IS NOT NULL")
                    Return True
                End If
            Case "("c
                ' A comma after the first character is required, so a single-item "(5)" is not
                ' treated as a list.
                If value(value.Length - 1) = ")"c AndAlso value.IndexOf(","c) > 0 Then
                    expression = New DbExpression(value, "IN")
                    Return True
                End If
            Case "["c
                If value(value.Length - 1) = "]"c AndAlso value.IndexOf(","c) > 0 Then
                    expression = New DbExpression(value, "IN")
                    Return True
                End If
        End Select
        ' Range shorthand: "1..5" splits at index 1 into "1" and "5", and the parts are not
        ' trimmed. The k > 0 test rejects a leading "..", so "..5" fails.
        Dim k = value.IndexOf("..", StringComparison.Ordinal)
        If k > 0 Then
            expression = New DbExpression(value, "BETWEEN", value.Substring(0, k), value.Substring(k + 2))
            Return True
        End If

        Return False
    End Function
#End Region

#Region "equals"
    ''' <summary>
    ''' Identical non-null source text returns True before any field comparison.
    ''' </summary>
    Friend Overloads Shared Function Equals(x As DbExpression, y As DbExpression) As Boolean
        If x Is Nothing Then
            Return y Is Nothing
        ElseIf y Is Nothing Then
            Return False
        End If

        If x.SourceExpression = y.SourceExpression AndAlso Not x.SourceExpression Is Nothing Then
            Return True
        End If

        ' Array expressions match when one source text ends with the other; for example, "IN
        ' (1,2)" equals "(1,2)". Only x's IsArray is consulted, so swapping the arguments can
        ' change the result.
        If x.IsArray Then
            If x.SourceExpression Is Nothing OrElse y.SourceExpression Is Nothing Then
                Return False
            End If

            If x.SourceExpression.Length > y.SourceExpression.Length AndAlso x.SourceExpression.EndsWith(y.SourceExpression, StringComparison.Ordinal) Then
                Return True
            End If

            If x.SourceExpression.Length < y.SourceExpression.Length AndAlso y.SourceExpression.EndsWith(x.SourceExpression, StringComparison.Ordinal) Then
                Return True
            End If

            Return False
        End If

        ' VB string comparison treats Nothing as empty here. The Values objects are not compared.
        If x.Operation <> y.Operation Then
            Return False
        End If

        If x.SourceValue1 <> y.SourceValue1 Then
            Return False
        End If

        If x.SourceValue2 <> y.SourceValue2 Then
            Return False
        End If

        ' Object.Equals handles Nothing on either side and otherwise uses the values' own Equals,
        ' so boxed dates compare by value.
        If Not Object.Equals(x.Value1, y.Value1) OrElse Not Object.Equals(x.Value2, y.Value2) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Delegates to the shared overload so instance and shared equality agree.
    ''' </summary>
    Public Overloads Function Equals(other As DbExpression) As Boolean Implements IEquatable(Of DbExpression).Equals
        Return DbExpression.Equals(Me, other)
    End Function
#End Region
End Class
End Namespace
