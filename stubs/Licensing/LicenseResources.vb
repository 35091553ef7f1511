' Stand-in for the licensing library's LicenseResources, which the project does not hold: plain
' messages written for their callers (the exception classes, AuthenticatedLicenseParameters and the
' install forms). {0} is the key in InvalidKeyMsg and the element's name in UnknownElementError.
Namespace Infralution.Licensing.WPF

    Friend NotInheritable Class LicenseResources

        Private Sub New()
        End Sub

        Public Const AuthenticationsExceededMsg As String = "The number of authentications allowed for this license has been exceeded."
        Public Const ConfirmUninstallMsg As String = "Do you want to uninstall the license from this computer?"
        Public Const ConfirmUninstallTitle As String = "Uninstall License"
        Public Const InvalidKeyMsg As String = "The license key '{0}' is not valid."
        Public Const InvalidKeyTitle As String = "Invalid License Key"
        Public Const LicenseExpiredExceptionMsg As String = "The license has expired."
        Public Const LicenseRevokedMsg As String = "The license has been revoked."
        Public Const UnknownElementError As String = "Unknown element '{0}' in the license parameters."

    End Class

End Namespace
