Imports System.Runtime.Serialization

Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Exception raised when a license has been revoked
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable> _
    Public Class LicenseRevokedException : Inherits AuthenticatedLicenseException

        ''' <summary>
        ''' The message text comes from LicenseResources.
        ''' </summary>
        Public Sub New()
            MyBase.New(LicenseResources.LicenseRevokedMsg)
        End Sub

        ''' <summary>
        ''' Lets the Serializable exception be rebuilt when it is deserialized.
        ''' </summary>
        Public Sub New(info As SerializationInfo, _
                       context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class
End Namespace
