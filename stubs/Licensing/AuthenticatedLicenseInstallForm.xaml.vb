' Stand-in for the licensing library's install form for authenticated licences, which the project
' does not hold; written from its callers (Application.InstallLicense and ShellWindow) in the form
' of EncryptedLicenseInstallForm. It installs a key only when the provider verifies it, or
' uninstalls the installed licence.
Imports System.Windows.Controls

Namespace Infralution.Licensing.WPF

    Public Class AuthenticatedLicenseInstallForm

        Private m_LicenseProvider As AuthenticatedLicenseProvider
        Private m_InstalledLicense As AuthenticatedLicense

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Display the form and return the installed license: the one passed in, the newly
        ''' installed one, or Nothing after an uninstall.
        ''' </summary>
        Public Shadows Function ShowDialog(ByVal licenseProvider As AuthenticatedLicenseProvider, _
                                           ByVal installedLicense As AuthenticatedLicense) As AuthenticatedLicense
            If licenseProvider Is Nothing Then
                Throw New ArgumentNullException("licenseProvider")
            End If
            m_LicenseProvider = licenseProvider
            m_InstalledLicense = installedLicense
            MyBase.ShowDialog()
            Return m_InstalledLicense
        End Function

        Private Sub LicenseInstallForm_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If m_LicenseProvider Is Nothing Then Return
            Me.productText.Text = m_LicenseProvider.Parameters.ProductName
            Me.ShowInstalledLicense()
        End Sub

        ''' <summary>
        ''' Show the installed license, if any, with the message that it is installed.
        ''' </summary>
        Private Sub ShowInstalledLicense()
            Dim installed As Boolean = m_InstalledLicense IsNot Nothing
            Me.messageLabel.Visibility = If(installed, Visibility.Visible, Visibility.Collapsed)
            Me.uninstallButton.IsEnabled = installed
            Me.keyText.Text = If(installed, m_InstalledLicense.LicenseKey, "")
            Me.serialText.Text = If(installed, m_InstalledLicense.SerialNo.ToString(), "")
        End Sub

        ''' <summary>
        ''' Install the key entered if the provider verifies it; otherwise say it is not valid.
        ''' </summary>
        Private Sub installButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim key As String = Me.keyText.Text
            Dim license As EncryptedLicense = m_LicenseProvider.ValidateLicenseKey(key)
            If license Is Nothing Then
                LicenseUtilities.DisplayMessage(LicenseResources.InvalidKeyTitle, String.Format(LicenseResources.InvalidKeyMsg, key))
                Return
            End If
            m_LicenseProvider.InstallLicense(license)
            m_InstalledLicense = m_LicenseProvider.GetLicense()
            Me.ShowInstalledLicense()
        End Sub

        Private Sub uninstallButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If MessageBox.Show(LicenseResources.ConfirmUninstallMsg, LicenseResources.ConfirmUninstallTitle, _
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                m_LicenseProvider.UninstallLicense()
                m_InstalledLicense = Nothing
                Me.ShowInstalledLicense()
            End If
        End Sub

        Private Sub keyText_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
            Me.installButton.IsEnabled = Me.keyText.Text.Trim().Length > 0
        End Sub

    End Class

End Namespace
