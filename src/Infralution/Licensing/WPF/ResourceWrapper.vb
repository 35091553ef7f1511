' Gives read-only instance properties for three shared resource objects, each built once when the
' class is first initialised, so every ResourceWrapper instance returns the same objects.
#If LICENSE_AUTHENTICATION Then

Namespace Infralution.Licensing.WPF

    Public Class ResourceWrapper

        ''' <summary>
        ''' Being Shared, each field holds one object for the whole application domain, so a change
        ''' made through any wrapper is seen by all.
        ''' </summary>
        Private Shared ReadOnly _authenticatedLicenseInstallForm As New Resources.AuthenticatedLicenseInstallForm()

        Private Shared ReadOnly _encryptedLicenseInstallForm As New Resources.EncryptedLicenseInstallForm()

        Private Shared ReadOnly _evaluationDialog As New Resources.EvaluationDialog()

        Public ReadOnly Property AuthenticatedLicenseInstallForm As Resources.AuthenticatedLicenseInstallForm
            Get
                Return _authenticatedLicenseInstallForm
            End Get
        End Property

        Public ReadOnly Property EncryptedLicenseInstallForm As Resources.EncryptedLicenseInstallForm
            Get
                Return _encryptedLicenseInstallForm
            End Get
        End Property

        Public ReadOnly Property EvaluationDialog As Resources.EvaluationDialog
            Get
                Return _evaluationDialog
            End Get
        End Property
    End Class

End Namespace
#End If
