' Stand-in for the licensing library's EncryptedLicenseProvider, which the project does not hold;
' written from its callers (EncryptedLicenseParameters, EncryptedLicenseInstallForm and
' AuthenticatedLicenseProvider). A licence key is, in the parameters' TextEncoding, a serial number
' (4 bytes, little-endian) and the product information (UTF-8), followed by an RSA signature (SHA-1)
' of the product name and those bytes. A key is valid only when that signature verifies with the
' public key that the parameters hold (KeyData). The installed key is kept in a file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Infralution.Licensing.WPF

    Public Class EncryptedLicenseProvider

        Private ReadOnly _parameters As EncryptedLicenseParameters
        Private ReadOnly _licenseFile As String

        ''' <summary>
        ''' licenseFile is the path of the file that keeps the installed key; a name alone puts the
        ''' file in the user's local application data folder.
        ''' </summary>
        Public Sub New(parameters As EncryptedLicenseParameters, licenseFile As String)
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
            _parameters = parameters
            _licenseFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), licenseFile)
        End Sub

        Public ReadOnly Property Parameters As EncryptedLicenseParameters
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Makes a new RSA key pair of the parameters' KeyStrength (64 bits a step) and keeps its
        ''' public half as KeyData and its private half as SignatureData.
        ''' </summary>
        Public Shared Sub GenerateKeys(parameters As EncryptedLicenseParameters)
            Using rsa As New RSACryptoServiceProvider(parameters.KeyStrength * 64)
                parameters.KeyData = rsa.ExportCspBlob(False)
                parameters.SignatureData = rsa.ExportCspBlob(True)
            End Using
        End Sub

        ''' <summary>
        ''' The licence that key stands for, or Nothing when key does not verify with the parameters.
        ''' </summary>
        Public Function ValidateLicenseKey(key As String) As EncryptedLicense
            If String.IsNullOrEmpty(key) OrElse Parameters.ProductName Is Nothing Then Return Nothing
            Dim data As Byte() = Decode(key)
            If data Is Nothing Then Return Nothing
            Using rsa As New RSACryptoServiceProvider()
                rsa.ImportCspBlob(Parameters.KeyData)
                Dim infoLength As Integer = data.Length - rsa.KeySize \ 8 - 4
                If infoLength < 0 Then Return Nothing
                Dim body As Byte() = data.Take(4 + infoLength).ToArray()
                Dim signed As Byte() = Encoding.UTF8.GetBytes(Parameters.ProductName).Concat(body).ToArray()
                If Not LicenseUtilities.VerifyData(rsa, signed, data.Skip(body.Length).ToArray()) Then Return Nothing
                Dim serialNo As Integer = BitConverter.ToInt32(body, 0)
                If serialNo < 1 OrElse serialNo > Parameters.MaxSerialNo Then Return Nothing
                Return New EncryptedLicense(key, serialNo, Encoding.UTF8.GetString(body, 4, infoLength))
            End Using
        End Function

        ''' <summary>
        ''' Keeps the key of license in the licence file; a key that does not verify is refused.
        ''' </summary>
        Public Sub InstallLicense(license As EncryptedLicense)
            If license Is Nothing OrElse ValidateLicenseKey(license.LicenseKey) Is Nothing Then
                Throw New ArgumentException(LicenseResources.InvalidKeyTitle, "license")
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(_licenseFile))
            File.WriteAllText(_licenseFile, license.LicenseKey)
        End Sub

        Public Sub UninstallLicense()
            If File.Exists(_licenseFile) Then File.Delete(_licenseFile)
        End Sub

        ''' <summary>
        ''' The installed licence, or Nothing when none is installed or its key does not verify.
        ''' </summary>
        Protected Function GetInstalledLicense() As EncryptedLicense
            If Not File.Exists(_licenseFile) Then Return Nothing
            Return ValidateLicenseKey(File.ReadAllText(_licenseFile))
        End Function

        ''' <summary>
        ''' The bytes that key spells in the parameters' TextEncoding (hexadecimal, or Base32 with
        ''' the letters A-Z and digits 2-7), spaces and dashes ignored; Nothing for any other letter.
        ''' </summary>
        Private Function Decode(key As String) As Byte()
            Dim hex As Boolean = Parameters.TextEncoding = TextEncoding.Hex
            Dim digits As String = If(hex, "0123456789ABCDEF", "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567")
            Dim bitsPerDigit As Integer = If(hex, 4, 5)
            Dim bytes As New List(Of Byte)
            Dim buffer, bits As Integer
            For Each c As Char In key.ToUpperInvariant()
                If Char.IsWhiteSpace(c) OrElse c = "-"c Then Continue For
                Dim value As Integer = digits.IndexOf(c)
                If value < 0 Then Return Nothing
                buffer = ((buffer << bitsPerDigit) Or value) And &HFFF
                bits += bitsPerDigit
                If bits >= 8 Then
                    bits -= 8
                    bytes.Add(CByte((buffer >> bits) And &HFF))
                End If
            Next
            Return bytes.ToArray()
        End Function

    End Class

End Namespace
