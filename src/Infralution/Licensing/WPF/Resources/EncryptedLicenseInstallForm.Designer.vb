Namespace Infralution.Licensing.WPF.Resources

    ''' <summary>
    ''' A strongly-typed resource class for looking up the install form's localized strings.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCode(), _
     Global.System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Public Class EncryptedLicenseInstallForm

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the cached ResourceManager instance used by this class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringResolver.GetString(92737), GetType(EncryptedLicenseInstallForm).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' Overrides the current thread's CurrentUICulture property for all
        ''' resource lookups using this strongly typed resource class.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property cancelButton_Content() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(92683), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Label_Content1() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(90345), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Label_Content2() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(90264), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property messageLabel_Text() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(90234), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property okButton_Content() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(92732), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property uninstallButton_Content() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(90143), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Window_Title() As String
            Get
                Return ResourceManager.GetString(StringResolver.GetString(90119), resourceCulture)
            End Get
        End Property

    End Class
End Namespace
