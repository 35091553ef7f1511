Imports System.Windows
Imports System.Windows.Controls
Imports Infralution.Licensing.WPF.Resources

Namespace Infralution.Licensing.WPF
   ''' <summary>
   ''' The EncryptedLicenseForm provides a form for the end user to input their license
   ''' key when using encrypted license keys 
   ''' </summary>
   Public Class EncryptedLicenseInstallForm
      '--------------------------------------------------------------------
      ' MEMBER VARIABLES
      '--------------------------------------------------------------------

      Private m_ProductName As String
      Private m_InstalledLicense As EncryptedLicense
      Private m_LicenseProvider As EncryptedLicenseProvider

      '--------------------------------------------------------------------
      ' CONSTRUCTION
      '--------------------------------------------------------------------
      Public Sub New()
         MyBase.New()

         ' This call is required by the designer.
         InitializeComponent()
      End Sub

      '--------------------------------------------------------------------
      ' PROPERTIES
      '--------------------------------------------------------------------

      ''' <summary>
      ''' Get the license provider
      ''' </summary>
      Public ReadOnly Property LicenseProvider() As EncryptedLicenseProvider
         Get
            ' Throws when the form is used before a ShowDialog overload has supplied a provider.
            If m_LicenseProvider Is Nothing Then
               Throw New InvalidOperationException(StringResolver.GetString(90160))
            End If
            Return m_LicenseProvider
         End Get
      End Property

      ''' <summary>
      ''' Get or set the product name to activate.  The default value is taken from the
      ''' license provider parameters if it has not been set explicitly.
      ''' </summary>
      Public Property ProductName() As String
         Get
            ' In VB, comparing with "" is also true for Nothing. The provider default is cached on
            ' first read, so a provider assigned later does not replace it.
            If m_ProductName = "" And m_LicenseProvider IsNot Nothing Then
               m_ProductName = m_LicenseProvider.Parameters.ProductName
            End If
            Return m_ProductName
         End Get
         Set(ByVal Value As String)
            m_ProductName = Value
         End Set
      End Property

      ''' <summary>
      ''' Get or set the currently installed license for modification
      ''' </summary>
      Public Property InstalledLicense() As EncryptedLicense
         Get
            Return m_InstalledLicense
         End Get
         Set(ByVal value As EncryptedLicense)
            m_InstalledLicense = value
         End Set
      End Property

      ''' <summary>
      ''' Get or set whether the Form will allow keys to be entered on multiple lines
      ''' </summary>
      Public Property AllowMultilineKeys() As Boolean
         Get
            Return Me.keyText.AcceptsReturn
         End Get
         Set(ByVal value As Boolean)
            Me.keyText.AcceptsReturn = value
         End Set
      End Property

      '--------------------------------------------------------------------
      ' METHODS
      '--------------------------------------------------------------------

      ''' <summary>
      ''' Display the form and return the installed license
      ''' </summary>
      Public Shadows Function ShowDialog(ByVal licenseProvider As EncryptedLicenseProvider, _
                                         ByVal installedLicense As EncryptedLicense) As EncryptedLicense
         If licenseProvider Is Nothing Then
            Throw New ArgumentNullException("licenseProvider")
         End If
         ' Must be set before the window is shown, because the Loaded handler only sets up the
         ' title, message and key when a provider is present.
         m_LicenseProvider = licenseProvider
         Me.InstalledLicense = installedLicense
         MyBase.ShowDialog()
         ' Returns the license passed in when the user cancels, the new license after OK, or
         ' Nothing after an uninstall.
         Return m_InstalledLicense
      End Function

      ''' <summary>
      ''' Display the form for the given product and return the installed license
      ''' </summary>
      Public Shadows Function ShowDialog(ByVal licenseProvider As EncryptedLicenseProvider, _
                                         ByVal installedLicense As EncryptedLicense, _
                                         ByVal productName As String) As EncryptedLicense
         ' Set before the other overload runs so the Loaded handler formats the title with this
         ' name rather than the provider default.
         Me.ProductName = productName
         Return Me.ShowDialog(licenseProvider, installedLicense)
      End Function

      ''' <summary>
      ''' Set up the Form 
      ''' </summary>
      Private Sub LicenseInstallForm_Loaded(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
         If m_LicenseProvider IsNot Nothing Then
            ' Initialize labels
            Me.Title = String.Format(Global.Infralution.Licensing.WPF.Resources.EncryptedLicenseInstallForm.Window_Title, Me.ProductName)
            ' The label text is a format string taking the product name as its first argument. It
            ' is replaced in place, so formatting it again would find no placeholder.
            Me.messageLabel.Text = String.Format(Me.messageLabel.Text, Me.ProductName)
            Me.uninstallButton.IsEnabled = (Not Me.m_InstalledLicense Is Nothing)
            If Me.m_InstalledLicense IsNot Nothing Then
               ' Prefilling raises TextChanged, which enables OK for a non-blank existing key.
               Me.keyText.Text = Me.m_InstalledLicense.LicenseKey
            End If
         End If

      End Sub

      ''' <summary>
      ''' Validate and install the key entered by the end user 
      ''' </summary>
      Protected Overridable Function InstallLicenseKey(ByVal key As String) As Boolean
         Dim license = Me.LicenseProvider.ValidateLicenseKey(key)

         ' Nothing means the key failed validation. The error is shown and the dialog stays open
         ' for another attempt.
         If license Is Nothing Then
            Dim msg As String = String.Format(LicenseResources.InvalidKeyMsg, key)
            LicenseUtilities.DisplayMessage(LicenseResources.InvalidKeyTitle, msg)
         Else
            ' Only a validated license is installed, and it is recorded as the result only after
            ' that call returns.
            Me.LicenseProvider.InstallLicense(license)
            Me.m_InstalledLicense = license
         End If
         Return license IsNot Nothing

      End Function

      ''' <summary>
      ''' Handle having the click okButton, install the license.
      ''' </summary>
      Private Sub okButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
         ' if the installation was successful - close
         If Me.InstallLicenseKey(Me.keyText.Text) Then
            Me.DialogResult = True
            Me.Close()
         End If
      End Sub

      ''' <summary>
      ''' Handle uninstallation of the license - confirm with the user first.
      ''' </summary>
      Private Sub uninstallButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
         If MessageBox.Show(LicenseResources.ConfirmUninstallMsg, _
                            LicenseResources.ConfirmUninstallTitle, _
                            MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Me.LicenseProvider.UninstallLicense()
            ' Cleared so that ShowDialog returns Nothing. DialogResult is left unset, so the base
            ' dialog result is not True.
            Me.m_InstalledLicense = Nothing
            Me.Close()
         End If
      End Sub

      ''' <summary>
      ''' Enable or Disable the OK button based on whether a key has been entered
      ''' </summary>
      Private Sub keyText_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
         Dim key As String = Me.keyText.Text
         ' Whitespace-only input keeps OK disabled, but the untrimmed text is what gets validated.
         Me.okButton.IsEnabled = (Not key Is Nothing) AndAlso key.Trim().Length > 0
      End Sub

   End Class
End Namespace
