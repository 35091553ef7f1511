Imports Infralution.Licensing

Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Event raised when authentication has failed and 
    ''' ShutDownApplicationOnFailure is set to false
    ''' </summary>
    Public Delegate Sub BackgroundReauthenticationFailedHandler( _
    ByVal sender As Object, ByVal e As BackgroundReauthenticationFailedEventArgs)


    ''' <summary>
    ''' Represents the event arguments for the <see cref="BackgroundReauthenticationFailedHandler"/> events
    ''' </summary>
    Partial Public Class BackgroundReauthenticationFailedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Assigned only in the constructor, so every handler sees the status the event was raised
        ''' with and none can change it.
        ''' </summary>
        Private mStatus As AuthenticatedLicenseStatus

        ''' <summary>
        ''' Return status of the license
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Status() As AuthenticatedLicenseStatus
            Get
                Return mStatus
            End Get
        End Property

        ''' <summary>
        ''' Create event arguments with specified authentication
        ''' state and error message
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal status As AuthenticatedLicenseStatus)
            ' Any enum value is stored as given; nothing rejects Valid or an undefined number.
            mStatus = status
        End Sub

    End Class
End Namespace
