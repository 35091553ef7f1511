' Base exception for authenticated-license failures: one constructor takes the message text, the
' other rebuilds an instance from serialized data.
Imports System.Runtime.Serialization

Namespace Infralution.Licensing.WPF
    <Serializable> _
    Public Class AuthenticatedLicenseException : Inherits ApplicationException
        Public Sub New(ByVal msg As String)
            MyBase.New(msg)
        End Sub
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
