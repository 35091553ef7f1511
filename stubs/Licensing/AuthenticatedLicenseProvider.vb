' Stand-in for the licensing library's AuthenticatedLicenseProvider, which the project does not
' hold; written from its callers (Application, ShellWindow, AboutWindow and the install form). It
' reads the licence parameters that the program holds, gives the installed licence only while its
' key verifies with them (see EncryptedLicenseProvider), and asks the authentication server about an
' installed licence in the background. Without an installed licence it contacts no server.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml

Namespace Infralution.Licensing.WPF

    Public Class AuthenticatedLicenseProvider : Inherits EncryptedLicenseProvider

        ''' <summary>
        ''' parameters is the program's AuthenticatedLicenseParameters XML; licenseFile names the file
        ''' of the installed key. Parameters that cannot be read leave a provider that accepts no key.
        ''' </summary>
        Public Sub New(parameters As String, licenseFile As String)
            MyBase.New(ReadParameters(parameters), licenseFile)
        End Sub

        ''' <summary>
        ''' The installed licence for this computer, or Nothing when none is installed or its key
        ''' does not verify.
        ''' </summary>
        Public Function GetLicense() As AuthenticatedLicense
            Dim encrypted As EncryptedLicense = GetInstalledLicense()
            If encrypted Is Nothing Then Return Nothing
            Dim license As New AuthenticatedLicense(Parameters.ProductName, encrypted.LicenseKey, Environment.MachineName, Nothing)
            license.SetEncryptedLicense(encrypted)
            license.Status = AuthenticatedLicenseStatus.Valid
            Return license
        End Function

        ''' <summary>
        ''' With a licence, asks the authentication server on a background thread whether this
        ''' computer is authenticated for it and sets its Status to Unauthenticated when the server
        ''' says no; an unreachable server changes nothing. With Nothing it does nothing.
        ''' </summary>
        Public Sub StartBackgroundAuthenticationCheck(license As AuthenticatedLicense)
            If license Is Nothing Then Return
            Dim parameters As AuthenticatedLicenseParameters = DirectCast(Me.Parameters, AuthenticatedLicenseParameters)
            Dim check As New Thread(
                Sub()
                    Try
                        Using service As New AuthenticationService()
                            If Not service.IsAuthenticated(parameters, license.LicenseKey, license.ComputerID) Then
                                license.Status = AuthenticatedLicenseStatus.Unauthenticated
                            End If
                        End Using
                    Catch ex As Exception
                    End Try
                End Sub)
            check.IsBackground = True
            check.Start()
        End Sub

        ''' <summary>
        ''' The parameters in the program's XML: the product's public key (RSAKeyValue), the
        ''' server's (ServerRSAKeyValue) and the settings beside them. The design and runtime
        ''' signatures are not read.
        ''' </summary>
        Private Shared Function ReadParameters(text As String) As AuthenticatedLicenseParameters
            Dim parameters As New AuthenticatedLicenseParameters()
            Try
                Dim root As XElement = XElement.Parse(text)
                Dim product As XElement = root.Element("EncryptedLicenseParameters")
                parameters.ProductName = product.Element("ProductName").Value
                parameters.KeyStrength = Integer.Parse(product.Element("KeyStrength").Value, CultureInfo.InvariantCulture)
                parameters.ChecksumProductInfo = Boolean.Parse(product.Element("ChecksumProductInfo").Value)
                parameters.TextEncoding = CType([Enum].Parse(GetType(TextEncoding), product.Element("TextEncoding").Value), TextEncoding)
                parameters.RsaService.FromXmlString(product.Element("RSAKeyValue").ToString())
                parameters.KeyData = parameters.RsaService.ExportCspBlob(False)
                parameters.BlockTerminalServices = Boolean.Parse(root.Element("BlockTerminalServices").Value)
                parameters.DisableExpiredLicenses = Boolean.Parse(root.Element("DisableExpiredLicenses").Value)
                parameters.AuthenticationServerURL = root.Element("AuthenticationServerURL").Value
                parameters.ServerRSAProvider.FromXmlString(New XElement("RSAKeyValue", root.Element("ServerRSAKeyValue").Elements()).ToString())
                Return parameters
            Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
                ' Not XML, or keys that are not Base64 RSA parameters: no product, so no key verifies.
                Return New AuthenticatedLicenseParameters()
            End Try
        End Function

    End Class

End Namespace
