' Holds one product's name, edition codes and trial code, and turns the registration file state
' into edition and version labels. RegisteredProduct caches the verified edition: 0 means not yet
' computed, 1 means unregistered or unknown, and any other value is one of the configured non-zero
' edition codes. IsCodeOk clears that cache so each call re-verifies through RegRegistry. The
' label methods call IsCodeOk before reading the product code. Version text always comes from the
' executing assembly.
Imports System.Globalization
Imports System.Reflection
Imports Galtario.RegisterProduct

Namespace RegisterProduct
  Friend Class RegConfiguration

    ''' <summary>
    ''' Starts with no values, so every check reports unregistered until fields are loaded or set on
    ''' it.
    ''' </summary>
    Friend ReadOnly RegRegistry As RegFile

    Friend Sub New(ByVal productName As String, ByVal companyKey As String, ByVal registryRoot As String,
                   ByVal website As String, ByVal freeCode As Byte, ByVal expressCode As Byte,
                   ByVal personalCode As Byte, ByVal standardCode As Byte, ByVal enterpriseCode As Byte,
                   ByVal trialVersionCode As String)
      Me.New(productName, companyKey, registryRoot, website, freeCode, expressCode, personalCode, standardCode, enterpriseCode, trialVersionCode, True)
    End Sub

    Friend Sub New(ByVal productName As String, ByVal companyKey As String, ByVal registryRoot As String, ByVal website As String, ByVal freeCode As Byte, ByVal expressCode As Byte, ByVal personalCode As Byte, ByVal standardCode As Byte, ByVal enterpriseCode As Byte, ByVal trialVersionCode As String, ByVal selectRegistry As Boolean)
      _ProductName = productName
      _Website = website
      _FreeCode = freeCode
      _ExpressCode = expressCode
      _PersonalCode = personalCode
      _StandardCode = standardCode
      _EnterpriseCode = enterpriseCode
      _TrialVersionCode = trialVersionCode
      ' An edition code of 0 means the edition does not exist and is left out of ProductCodes.
      ' Express is such an edition in every configuration RegFunctions builds.
      For Each c In New Byte() {freeCode, expressCode, personalCode, standardCode, enterpriseCode}
        If c <> 0 Then ProductCodes.Add(c)
      Next
      RegRegistry = New RegFile
    End Sub

    Friend ReadOnly Property ProductName As String

    Friend ReadOnly Property Website As String

    Friend ReadOnly Property FreeCode As Byte

    Friend ReadOnly Property ExpressCode As Byte

    Friend ReadOnly Property PersonalCode As Byte

    Friend ReadOnly Property StandardCode As Byte

    Friend ReadOnly Property EnterpriseCode As Byte

    Friend ReadOnly Property TrialVersionCode As String

    ''' <summary>
    ''' Only product numbers in this set count as registered editions.
    ''' </summary>
    Private ReadOnly ProductCodes As New HashSet(Of Byte)

    Private _RegisteredProduct As Byte
    Friend ReadOnly Property RegisteredProduct As Byte
      Get
        ' The value 1 stands for unregistered, so a failed check is cached and not recomputed
        ' until IsCodeOk resets the cache.
        If _RegisteredProduct = 0 Then
          If Not RegRegistry.IsCodeOK() Then
            _RegisteredProduct = 1
          Else
            _RegisteredProduct = (New PCode(RegRegistry.ProductCode)).Product
            ' A product number that verifies but is not a configured edition is still treated as
            ' unregistered.
            If _RegisteredProduct = 0 OrElse Not ProductCodes.Contains(_RegisteredProduct) Then _RegisteredProduct = 1
          End If
        End If
        Return _RegisteredProduct
      End Get
    End Property

    Friend Function IsCodeOk() As Boolean
      ' Clearing the cache forces RegisteredProduct to re-run the full code verification against
      ' the current values.
      _RegisteredProduct = 0
      Return RegisteredProduct > 1
    End Function

    Friend Function IsPaidEdition() As Boolean
      Dim product As Byte = RegisteredProduct
      ' The Free and Express editions never count as paid, even when registered.
      Return product > 1 AndAlso (product = EnterpriseCode OrElse product = StandardCode OrElse product = PersonalCode)
    End Function

    Friend Function SubscriptionExpirationDate() As Date
      ' Without a product name there is no subscription, so the date is treated as never expiring.
      If String.IsNullOrEmpty(Me.ProductName) Then Return Date.MaxValue
      Return RegRegistry.SubscriptionExpirationDate()
    End Function

    Friend Function IsTrialCode() As Boolean
      Return String.Equals(RegRegistry.ProductCode, TrialVersionCode, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function IsTrialAvaliable() As Boolean
      ' A trial is offered only when a trial code is configured and no activation code has been
      ' stored yet.
      If String.IsNullOrEmpty(Me.TrialVersionCode) OrElse Not String.IsNullOrEmpty(RegRegistry.ActivationCode) Then Return False
      Return True
    End Function

    Friend Sub GetAboutProductLabels(ByRef productName As String,
                ByRef productLabel As String, ByRef licenseeName As String,
                ByRef licenseeCompany As String, ByRef expirationDate As Date, ByRef isTrial As Boolean)

      productName = Me.ProductName
      productLabel = productName
      If IsCodeOk() Then
        expirationDate = RegRegistry.SubscriptionExpirationDate()
        isTrial = String.Equals(RegRegistry.ProductCode, TrialVersionCode, StringComparison.OrdinalIgnoreCase)
        ' Only a code other than the trial code gets an edition suffix. A product number matching
        ' no edition leaves the plain product name.
        If Not isTrial Then
          Dim pc = (New PCode(RegRegistry.ProductCode)).Product
          If pc = Me.FreeCode Then
            productLabel = productName & " Free"
          ElseIf pc = Me.ExpressCode Then
            productLabel = productName & " Express"
          ElseIf pc = Me.PersonalCode Then
            productLabel = productName & " Personal"
          ElseIf pc = Me.StandardCode Then
            productLabel = productName & " Standard"
          ElseIf pc = Me.EnterpriseCode Then
            productLabel = productName & " Enterprise"
          End If
        End If
        ' Licensee name and company are filled only for non-expiring licenses; otherwise those
        ' ByRef arguments keep their incoming values.
        If DateTime.Compare(expirationDate, Date.MaxValue) = 0 Then
          licenseeName = RegRegistry.FullName
          licenseeCompany = RegRegistry.Company
        End If
      Else
        productLabel = productName & " Unregistered"
      End If

      Dim v = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
      productLabel = productLabel & " " & v.ToString(If(v.Build = 0, 2, 3))
    End Sub

    Friend Function GetProductLabel() As String
      Return ProductName & " " & GetVersionEditionLabel()
    End Function

    Friend Function GetVersionEditionLabel() As String
      Return GetVersionLabel() & " " & GetEditionLabel()
    End Function

    Friend Shared Function GetVersionLabel() As String
      Dim v = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
      Return v.ToString(If(v.Build = 0, 2, 3))
    End Function

    Friend Function GetEditionLabel() As String
      Dim result As String
      If IsCodeOk() Then
        Dim expirationDate As Date = RegRegistry.SubscriptionExpirationDate()
        Dim isTrial As Boolean = String.Equals(RegRegistry.ProductCode, TrialVersionCode, StringComparison.OrdinalIgnoreCase)

        If isTrial Then
          ' CInt rounds to the nearest whole day, so 2.6 days left shows as 3.
          Dim days As Integer = CInt(expirationDate.Subtract(DateTime.Now).TotalDays)
          result = "Trial (" & days.ToString("G", CultureInfo.InvariantCulture) & " days left)"
        Else
          Dim pc = (New PCode(RegRegistry.ProductCode)).Product
          If pc = Me.FreeCode Then
            result = "Free"
          ElseIf pc = Me.ExpressCode Then
            result = "Express"
          ElseIf pc = Me.PersonalCode Then
            result = "Personal"
          ElseIf pc = Me.StandardCode Then
            result = "Standard"
          ElseIf pc = Me.EnterpriseCode Then
            result = "Enterprise"
          Else
            ' An unknown edition with an expiring subscription yields text that starts with a
            ' space.
            result = ""
          End If
          ' The subscription suffix appears only when the activation code carries a parseable
          ' date.
          If DateTime.Compare(expirationDate, Date.MaxValue) < 0 Then
            result &= " Subscription (expires at " & expirationDate.ToShortDateString & ")"
          End If
        End If
      Else
        result = "Unregistered"
      End If
      Return result
    End Function

    Friend Shared Function GetExecutable() As String
      ' Converts the assembly's CodeBase URI into a file-system path.
      Dim exePath As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase()).LocalPath
      Return exePath
    End Function

    Friend Shared Function GetAssemblyVersion() As String
      Return GetAssemblyVersion(GetExecutable())
    End Function

    Friend Shared Function GetAssemblyVersion(ByVal asmName As String, ByVal defaultVersion As String) As String
      Dim ver As String = GetAssemblyVersion(asmName)
      If String.IsNullOrEmpty(ver) Then
        Return defaultVersion
      End If
      Return ver
    End Function

    ''' <summary>
    ''' Returns only Major.Minor, or Nothing when the file cannot be found or read.
    ''' </summary>
    Friend Shared Function GetAssemblyVersion(ByVal asmName As String) As String
      Try
        If String.IsNullOrEmpty(asmName) OrElse Not IO.File.Exists(asmName) Then
          ' When the path does not exist, the same file name is looked up next to the executable.
          asmName = IO.Path.Combine(IO.Path.GetDirectoryName(GetExecutable()), IO.Path.GetFileName(asmName))
          If Not IO.File.Exists(asmName) Then
            Return Nothing
          End If
        End If
        Dim ver As Version = System.Reflection.AssemblyName.GetAssemblyName(asmName).Version
        Return ver.ToString(2)
      Catch exc As Exception
      End Try
      Return Nothing
    End Function

  End Class

End Namespace
