Namespace My.Resources

    ''' <summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class FieldsResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        '''  Initializes a new instance of the <see cref="FieldsResources"/> class.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        '''  Returns the cached ResourceManager instance used by this class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PandorasWallet.Security.FieldsResources", GetType(FieldsResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property ABI() As String
            Get
                Return ResourceManager.GetString("ABI", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AccountNumber() As String
            Get
                Return ResourceManager.GetString("AccountNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Agency() As String
            Get
                Return ResourceManager.GetString("Agency", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AgencyAddress() As String
            Get
                Return ResourceManager.GetString("AgencyAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AgencyPhoneNumber() As String
            Get
                Return ResourceManager.GetString("AgencyPhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Alliance() As String
            Get
                Return ResourceManager.GetString("Alliance", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bank() As String
            Get
                Return ResourceManager.GetString("Bank", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BBAN() As String
            Get
                Return ResourceManager.GetString("BBAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CAB() As String
            Get
                Return ResourceManager.GetString("CAB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CIN() As String
            Get
                Return ResourceManager.GetString("CIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Company() As String
            Get
                Return ResourceManager.GetString("Company", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expiration() As String
            Get
                Return ResourceManager.GetString("Expiration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpirationDate() As String
            Get
                Return ResourceManager.GetString("ExpirationDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IBAN() As String
            Get
                Return ResourceManager.GetString("IBAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Id() As String
            Get
                Return ResourceManager.GetString("Id", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Level() As String
            Get
                Return ResourceManager.GetString("Level", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LicenseNumber() As String
            Get
                Return ResourceManager.GetString("LicenseNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MobilePhone() As String
            Get
                Return ResourceManager.GetString("MobilePhone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NetworkKey() As String
            Get
                Return ResourceManager.GetString("NetworkKey", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Number() As String
            Get
                Return ResourceManager.GetString("Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Phone() As String
            Get
                Return ResourceManager.GetString("Phone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PhoneNumber() As String
            Get
                Return ResourceManager.GetString("PhoneNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PIN() As String
            Get
                Return ResourceManager.GetString("PIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Product() As String
            Get
                Return ResourceManager.GetString("Product", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Proxy() As String
            Get
                Return ResourceManager.GetString("Proxy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUK() As String
            Get
                Return ResourceManager.GetString("PUK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RouterAddress() As String
            Get
                Return ResourceManager.GetString("RouterAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RouterPassword() As String
            Get
                Return ResourceManager.GetString("RouterPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RouterUsername() As String
            Get
                Return ResourceManager.GetString("RouterUsername", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SecurityCode() As String
            Get
                Return ResourceManager.GetString("SecurityCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerAddress() As String
            Get
                Return ResourceManager.GetString("ServerAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerPOP3() As String
            Get
                Return ResourceManager.GetString("ServerPOP3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerSMTP() As String
            Get
                Return ResourceManager.GetString("ServerSMTP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SoftwareHouse() As String
            Get
                Return ResourceManager.GetString("SoftwareHouse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SSID() As String
            Get
                Return ResourceManager.GetString("SSID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SWIFT() As String
            Get
                Return ResourceManager.GetString("SWIFT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Url() As String
            Get
                Return ResourceManager.GetString("Url", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Website() As String
            Get
                Return ResourceManager.GetString("Website", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Workgroup() As String
            Get
                Return ResourceManager.GetString("Workgroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WorkPhone() As String
            Get
                Return ResourceManager.GetString("WorkPhone", resourceCulture)
            End Get
        End Property
    End Class

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class StoreResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PandorasWallet.Security.StoreResources", GetType(StoreResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Bank() As String
            Get
                Return ResourceManager.GetString("Bank", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComplexPassword() As String
            Get
                Return ResourceManager.GetString("ComplexPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Example() As String
            Get
                Return ResourceManager.GetString("Example", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Mail() As String
            Get
                Return ResourceManager.GetString("Mail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MyBank() As String
            Get
                Return ResourceManager.GetString("MyBank", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MyPassword() As String
            Get
                Return ResourceManager.GetString("MyPassword", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SocialNetworks() As String
            Get
                Return ResourceManager.GetString("SocialNetworks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Username() As String
            Get
                Return ResourceManager.GetString("Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web() As String
            Get
                Return ResourceManager.GetString("Web", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Website() As String
            Get
                Return ResourceManager.GetString("Website", resourceCulture)
            End Get
        End Property
    End Class

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class TemplatesResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PandorasWallet.Security.TemplatesResources", GetType(TemplatesResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property BankAccount() As String
            Get
                Return ResourceManager.GetString("BankAccount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contact() As String
            Get
                Return ResourceManager.GetString("Contact", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreditCard() As String
            Get
                Return ResourceManager.GetString("CreditCard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FrequentFlyer() As String
            Get
                Return ResourceManager.GetString("FrequentFlyer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewTemplate() As String
            Get
                Return ResourceManager.GetString("NewTemplate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Note() As String
            Get
                Return ResourceManager.GetString("Note", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OnlineService() As String
            Get
                Return ResourceManager.GetString("OnlineService", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PC() As String
            Get
                Return ResourceManager.GetString("PC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Picture() As String
            Get
                Return ResourceManager.GetString("Picture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SIM() As String
            Get
                Return ResourceManager.GetString("SIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SoftwareLicense() As String
            Get
                Return ResourceManager.GetString("SoftwareLicense", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Website() As String
            Get
                Return ResourceManager.GetString("Website", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WifiNetwork() As String
            Get
                Return ResourceManager.GetString("WifiNetwork", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
