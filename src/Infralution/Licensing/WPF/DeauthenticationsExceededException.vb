Imports System.Runtime.Serialization

Namespace Infralution.Licensing.WPF
    ''' <summary>
    ''' Exception raised when the de-authentications on license has exceeded the limit
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable> _
    Public Class DeauthenticationsExceededException : Inherits AuthenticatedLicenseException
        ''' <summary>
        ''' Shares the authentications-exceeded message text, so callers must tell the two apart by
        ''' type.
        ''' </summary>
        Public Sub New()
            MyBase.New(LicenseResources.AuthenticationsExceededMsg)
        End Sub
        ''' <summary>
        ''' Lets the Serializable exception be rebuilt when it is deserialized.
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
