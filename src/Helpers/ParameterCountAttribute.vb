Namespace Helpers
    ''' <summary>
    ''' The positional token counts a mode allows, tokens 0 (program) and 1 (mode word) included.
    ''' A MaxCount of 0 means no maximum.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Friend NotInheritable Class ParameterCountAttribute
        Inherits Attribute
        Friend ReadOnly Property MinCount As Integer
        Friend ReadOnly Property MaxCount As Integer
        Public Sub New(minCount As Integer, maxCount As Integer)
            Me.MinCount = minCount
            Me.MaxCount = maxCount
        End Sub
    End Class
End Namespace
