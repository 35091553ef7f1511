' Stand-in for the licensing library's LicenseUtilities, which the project does not hold. Written
' from its callers in src/Infralution/Licensing/WPF: RSA signing and verifying (SHA-1), the Triple
' DES session values sent to the authentication server, and RSA parameters as XML, all with the
' framework's cryptography classes.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace Infralution.Licensing.WPF

    Friend NotInheritable Class LicenseUtilities

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A provider with a key of its own, made when first used; reading parameters into it
        ''' replaces that key.
        ''' </summary>
        Public Shared Function CreateRSACryptoServiceProvider() As RSACryptoServiceProvider
            Return New RSACryptoServiceProvider()
        End Function

        ''' <summary>
        ''' Reads the element elementName, whose children are the RSA parameters (Modulus, Exponent
        ''' and, for a private key, P, Q, DP, DQ, InverseQ, D), into rsa.
        ''' </summary>
        Public Shared Sub ReadRSAParameters(rsa As RSACryptoServiceProvider, reader As XmlReader, elementName As String)
            Dim element As XElement = CType(XNode.ReadFrom(reader), XElement)
            If element.Name.LocalName <> elementName Then
                Throw New XmlSyntaxException(String.Format(LicenseResources.UnknownElementError, element.Name.LocalName))
            End If
            rsa.FromXmlString(New XElement("RSAKeyValue", element.Elements()).ToString())
        End Sub

        ''' <summary>
        ''' Writes the RSA parameters of rsa as the children of an element named elementName, the
        ''' private ones only when includePrivateParameters is True.
        ''' </summary>
        Public Shared Sub WriteRSAParameters(rsa As RSACryptoServiceProvider, writer As XmlWriter, elementName As String, includePrivateParameters As Boolean)
            writer.WriteStartElement(elementName)
            For Each element As XElement In XElement.Parse(rsa.ToXmlString(includePrivateParameters)).Elements()
                element.WriteTo(writer)
            Next
            writer.WriteEndElement()
        End Sub

        Public Shared Function ReadElementBase64(reader As XmlReader, elementName As String) As Byte()
            Return Convert.FromBase64String(reader.ReadElementString(elementName))
        End Function

        Public Shared Function SignData(rsa As RSACryptoServiceProvider, data As Byte()) As Byte()
            Return rsa.SignData(data, New SHA1CryptoServiceProvider())
        End Function

        ''' <summary>
        ''' True only when signature is the signature of data by the private half of rsa's key; a
        ''' malformed signature gives False.
        ''' </summary>
        Public Shared Function VerifyData(rsa As RSACryptoServiceProvider, data As Byte(), signature As Byte()) As Boolean
            Try
                Return rsa.VerifyData(data, New SHA1CryptoServiceProvider(), signature)
            Catch ex As CryptographicException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The session key and IV, encrypted with the server's public key (PKCS#1 v1.5), as Base64:
        ''' only the server can read the values encrypted with them.
        ''' </summary>
        Public Shared Function EncryptKeys(rsa As RSACryptoServiceProvider, des As SymmetricAlgorithm) As String
            Return Convert.ToBase64String(rsa.Encrypt(des.Key.Concat(des.IV).ToArray(), False))
        End Function

        ''' <summary>
        ''' The values, serialized with the binary formatter and encrypted with the session key.
        ''' </summary>
        Public Shared Function EncryptValues(des As SymmetricAlgorithm, values As Hashtable) As Byte()
            Using stream As New MemoryStream()
                Using crypto As New CryptoStream(stream, des.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim formatter As New BinaryFormatter()
                    formatter.Serialize(crypto, values)
                End Using
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' The UTF-8 text that data holds, encrypted with the session key.
        ''' </summary>
        Public Shared Function DecryptText(des As SymmetricAlgorithm, data As Byte()) As String
            Using decryptor As ICryptoTransform = des.CreateDecryptor()
                Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        Public Shared Sub DisplayMessage(title As String, message As String)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Sub

    End Class

End Namespace
