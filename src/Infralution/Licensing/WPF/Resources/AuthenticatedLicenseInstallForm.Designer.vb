Namespace Infralution.Licensing.WPF.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class AuthenticatedLicenseInstallForm
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Infralution.Licensing.WPF.Resources.AuthenticatedLicenseInstallForm", GetType(AuthenticatedLicenseInstallForm).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Close.
        '''</summary>
        Public Shared ReadOnly Property closeButton_Content() As String
            Get
                Return ResourceManager.GetString("closeButton.Content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Install.
        '''</summary>
        Public Shared ReadOnly Property installButton_Content() As String
            Get
                Return ResourceManager.GetString("installButton.Content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Product :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content1() As String
            Get
                Return ResourceManager.GetString("Label.Content1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to License Key :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content2() As String
            Get
                Return ResourceManager.GetString("Label.Content2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Owner :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content3() As String
            Get
                Return ResourceManager.GetString("Label.Content3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Computer ID :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content4() As String
            Get
                Return ResourceManager.GetString("Label.Content4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Serial No :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content5() As String
            Get
                Return ResourceManager.GetString("Label.Content5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Floating Licenses :.
        '''</summary>
        Public Shared ReadOnly Property Label_Content6() As String
            Get
                Return ResourceManager.GetString("Label.Content6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Un-install.
        '''</summary>
        Public Shared ReadOnly Property loadButton_Content() As String
            Get
                Return ResourceManager.GetString("loadButton.Content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The license has been successfully installed.
        '''</summary>
        Public Shared ReadOnly Property messageLabel_Text() As String
            Get
                Return ResourceManager.GetString("messageLabel.Text", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Save.
        '''</summary>
        Public Shared ReadOnly Property saveButton_Content() As String
            Get
                Return ResourceManager.GetString("saveButton.Content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Un-install.
        '''</summary>
        Public Shared ReadOnly Property uninstallButton_Content() As String
            Get
                Return ResourceManager.GetString("uninstallButton.Content", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Install License.
        '''</summary>
        Public Shared ReadOnly Property Window_Title() As String
            Get
                Return ResourceManager.GetString("Window.Title", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
