' Describes one output column: its source name, the alias used for headers and element names, its
' index in the data source, and its format. Three constructors cover a column read by index, a
' column that may be a quoted literal, and a column holding a fixed value with DataIndex -2.
Namespace Data.Converters.Output
  Friend Class OutputColumn

    Public Sub New(ByVal name As String, ByVal dataIndex As Integer)
      SourceColumnName = name : AliasColumnName = name : Me.DataIndex = dataIndex : Format = "{0}"
    End Sub

    ''' <summary>
    ''' A name wrapped in single quotes, such as 'It''s', is a literal. Value becomes It's with type
    ''' String, and the source name takes the alias, which is the quoted name when no alias is
    ''' given.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal columnAlias As String, ByVal dataIndex As Integer)
      AliasColumnName = If(String.IsNullOrEmpty(columnAlias), name, columnAlias) : Me.DataIndex = dataIndex
      If name IsNot Nothing AndAlso name.Length > 1 AndAlso name(0) = "'"c AndAlso name(name.Length - 1) = "'"c Then
        Value = name.Substring(1, name.Length - 2).Replace("''", "'")
        FormatType = OutputFormatType.String
        SourceColumnName = AliasColumnName
      Else
        SourceColumnName = name
      End If
      Format = "{0}"
    End Sub

    Public Sub New(ByVal name As String, ByVal value As Object)
      SourceColumnName = name : AliasColumnName = name : DataIndex = -2 : Format = "{0}" : Me.Value = value
    End Sub

    Public Property SourceColumnName As String
    Public Property AliasColumnName As String
    Public Property DataIndex As Integer
    Public Property Format As String
    Public Property FormatType As OutputFormatType
    Public Property FormatDetected As Boolean
    Public Property AlignRight As Boolean

    Public Property Value As Object
    Public Property FormattedValue As String

    Public Overrides Function ToString() As String
      Return SourceColumnName
    End Function

  End Class

End Namespace
