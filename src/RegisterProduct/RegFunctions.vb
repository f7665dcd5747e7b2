' Provides process-wide registration settings chosen by the executing assembly's major version.
' Version is read once and cached. Configuration builds one of three edition-code sets on first
' access and returns the same instance afterwards, so later reads see the RegFile state that
' earlier callers loaded into it.
Imports Galtario.RegisterProduct

Namespace RegisterProduct
  Friend NotInheritable Class RegFunctions

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property Version As Version
      Get
        If _Version Is Nothing Then
          _Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End If
        Return _Version
      End Get
    End Property
    Private Shared _Version As Version

    Friend Shared ReadOnly Property Configuration As RegConfiguration
      Get
        If _Configuration Is Nothing Then
          ' Major versions below 5 use the first set, 5 the second, and 6 or any later version the
          ' third. An edition code of 0 marks an edition that is absent: Express in every set and
          ' Standard before version 5.
          If Version.Major < 5 Then 'v4
            _Configuration = New RegConfiguration("gsqlcmd", "Galtario\", registryRoot:="gsqlcmd\4.0", website:="https://www.product.example/",
                                                     freeCode:=151, expressCode:=0, personalCode:=153, standardCode:=0, enterpriseCode:=152,
                                                     trialVersionCode:="9C6GG-GFHHD-3XC4T-V2Y")
          ElseIf Version.Major < 6 Then 'v5
            _Configuration = New RegConfiguration("gsqlcmd", "Galtario\", registryRoot:="gsqlcmd\5.0", website:="https://www.product.example/",
                                                     freeCode:=151, expressCode:=0, personalCode:=153, standardCode:=150, enterpriseCode:=152,
                                                     trialVersionCode:="9C7X8-Q232F-6MDQJ-G7F")
          Else 'v6
            _Configuration =
                New RegConfiguration("gsqlcmd", "Galtario\", registryRoot:="gsqlcmd\6.0", website:="https://www.product.example/",
                                     freeCode:=151, expressCode:=0, personalCode:=153, standardCode:=159, enterpriseCode:=152,
                                     trialVersionCode:="9CTFC-46QFG-YDJY4-27Q")

          End If
        End If
        Return _Configuration
      End Get
    End Property
    Private Shared _Configuration As RegConfiguration
  End Class
End Namespace
