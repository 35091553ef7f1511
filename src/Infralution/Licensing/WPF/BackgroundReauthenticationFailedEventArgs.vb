' Event data that carries the AuthenticatedLicenseException behind a failed background
' reauthentication. The exception is set once in the constructor and exposed read-only.
Namespace Infralution.Licensing.WPF
    Partial Public Class BackgroundReauthenticationFailedEventArgs : Inherits EventArgs
        Private m_ex As AuthenticatedLicenseException

        Public Sub New(exception As AuthenticatedLicenseException)
            m_ex = exception
        End Sub
        Public ReadOnly Property Exception As AuthenticatedLicenseException
            Get
                Return m_ex
            End Get
        End Property


    End Class
End Namespace
