Imports System.Runtime.Serialization

Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Exception raised when the maximum allowed number of authentications is exceeded 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable> _
    Public Class AuthenticationsExceededException : Inherits AuthenticatedLicenseException

        ''' <summary>
        ''' Raised when the authentication count passes MaxAuthentications.
        ''' </summary>
        Public Sub New()
            MyBase.New(LicenseResources.AuthenticationsExceededMsg)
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
