Imports System.Xml
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security
Imports Infralution.Licensing
Imports Infralution.Licensing.WPF

Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' This class contains all of the information needed to generate an encrypted license
    ''' </summary>
    Public Class EncryptedLicenseParameters

#Region "Fields"

        Private _productName As String
        Private _productPassword As String
        ''' <summary>
        ''' Default equals the lowest value the KeyStrength setter accepts.
        ''' </summary>
        Private _keyStrength As Integer = 7
        Private _checksumProductInfo As Boolean
        Private _textEncoding As TextEncoding
        Private _shortSerialNo As Boolean

        Private _rsaService As RSACryptoServiceProvider

        ' cached RSA keys
        Private _keyData As Byte()
        Private _signatureData As Byte()

#End Region

#Region "Initialisation"

        ''' <summary>
        ''' Default Constructor - creates default parameters
        ''' </summary>
        Public Sub New()
            _checksumProductInfo = False
            _textEncoding = TextEncoding.Hex
            _shortSerialNo = True
            ' Each instance gets its own RSA provider. A change of ProductPassword replaces it, so
            ' a reference taken earlier from RsaService goes stale.
            _rsaService = LicenseUtilities.CreateRSACryptoServiceProvider()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The product that this license is for
        ''' </summary>
        ''' <remarks>
        ''' This value may be encrypted in the license to prevent tampering, use 
        ''' <see cref="TextEncoding.Hex" /> or <see cref="TextEncoding.Base64"/> 
        ''' for <see cref="P:Infralution.Licensing.WPF.EncryptedLicenseParameters.TextEncoding"/>
        ''' </remarks>
        Public Property ProductName() As String
            Get
                Return _productName
            End Get
            Set(ByVal value As String)
                _productName = value
            End Set
        End Property

        ''' <summary>
        ''' The password used to encrypt the secure portion of the license
        ''' </summary>
        Public Property ProductPassword() As String
            Get
                Return _productPassword
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and "" as equal, so changing between them
                ' does not reset the RSA provider or the cached keys.
                If value <> _productPassword Then
                    _productPassword = value

                    ' re-initialise the RSA parameters if password changes
                    _rsaService = LicenseUtilities.CreateRSACryptoServiceProvider()
                    _keyData = Nothing
                    _signatureData = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' The strength of the RSA key
        ''' </summary>
        Public Property KeyStrength() As Integer
            Get
                Return _keyStrength
            End Get
            Set(ByVal value As Integer)
                ' Only 7 to 63 inclusive is accepted; anything else throws. Setting the current
                ' value again keeps the cached keys.
                If value >= 7 Then
                    If value <= 63 Then
                        If value <> _keyStrength Then

                            ' Clear the cached keys if the strength changes
                            _keyData = Nothing
                            ' Cleared before the new strength is stored, so the next read of
                            ' either key regenerates both at the new strength.
                            _signatureData = Nothing
                            _keyStrength = value
                        End If
                        Return
                    End If
                End If
                Throw New ArgumentOutOfRangeException("KeyStrength", "Key strength should be a value between 384 and 16384 bits in 1024 bit increments")
            End Set
        End Property

        ''' <summary>
        ''' Determines the text encoding used for the license
        ''' </summary>
        Public Property TextEncoding() As TextEncoding
            Get
                Return _textEncoding
            End Get
            Set(ByVal value As TextEncoding)
                _textEncoding = value
            End Set
        End Property

        ''' <summary>
        ''' Determines if the product and customer information should be checksummed in the license
        ''' (and therefore tamper-proof) even though it is not encrypted
        ''' </summary>
        ''' <remarks>
        ''' This setting will potentially increase the length of the license.
        ''' </remarks>
        Public Property ChecksumProductInfo() As Boolean
            Get
                Return _checksumProductInfo
            End Get
            Set(ByVal value As Boolean)
                _checksumProductInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Determines if serial numbers should be limited to 16 bit integers with
        ''' a maximum of 65535.
        ''' </summary>
        ''' <remarks>
        ''' True is the default for compatibility,  but generally for consistency with client applications
        ''' it is recommended to set to this to False - this makes the SerialNo a 32bit integer with a range of 1 to 2147483647.
        ''' </remarks>
        ''' <seealso cref="P:Infralution.Licensing.WPF.EncryptedLicenseParameters.MaxSerialNo"/>
        Public Property ShortSerialNo() As Boolean
            Get
                Return _shortSerialNo
            End Get
            Set(ByVal value As Boolean)
                _shortSerialNo = value
            End Set
        End Property

        ''' <summary>
        ''' Maximum serial number supported by the current settings
        ''' </summary>
        ''' <remarks>
        ''' See <see cref="P:Infralution.Licensing.WPF.EncryptedLicenseParameters.ShortSerialNo"/>
        ''' </remarks>
        Public ReadOnly Property MaxSerialNo() As Integer
            Get
                If _shortSerialNo Then
                    ' 65535 is the largest 16-bit unsigned value.
                    Return 65535
                End If
                ' 2147483647.
                Return Integer.MaxValue
            End Get
        End Property

        ''' <summary>
        ''' Returns the RSA provider used to generate the license
        ''' </summary>
        Friend ReadOnly Property RsaService() As RSACryptoServiceProvider
            Get
                Return _rsaService
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached key data, generating it if needed
        ''' </summary>
        Friend Property KeyData() As Byte()
            Get
                ' Keys are built lazily on first read. Write reads both properties, so writing an
                ' instance with empty caches triggers GenerateKeys.
                If _keyData Is Nothing Then
                    EncryptedLicenseProvider.GenerateKeys(Me)
                End If
                Return _keyData
            End Get
            Set(ByVal value As Byte())
                _keyData = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the cached signature data, generating it if needed
        ''' </summary>
        Friend Property SignatureData() As Byte()
            Get
                If _signatureData Is Nothing Then
                    EncryptedLicenseProvider.GenerateKeys(Me)
                End If
                Return _signatureData
            End Get
            Set(ByVal value As Byte())
                _signatureData = value
            End Set
        End Property

#End Region

#Region "Serialisation Methods"

        ''' <summary>
        ''' Read this instance from the string provided
        ''' </summary>
        ''' <param name="xmlParameters">A string Containing the parameters to read</param>
        ''' <remarks>
        ''' The string may be obtained by first calling WriteToString or simply setting the password and
        ''' product name in the resulting XML. You are then free to set whatever other parameters are
        ''' required
        ''' </remarks>
        Public Overridable Sub ReadFromString(ByVal xmlParameters As String)
            Dim reader As XmlReader

            ' use the xml reader to parse the string provided
            reader = New XmlTextReader(xmlParameters, XmlNodeType.Element, Nothing)
            Me.Read(reader)
            reader.Close()
        End Sub

        ''' <summary>
        ''' Write this instance to an XML string
        ''' </summary>
        ''' <returns>The XML string representing this instance</returns>
        ''' <param name="includeGenerationParameters">True if the generation parameters such as product name, password and key strength should be included</param>
        Public Overridable Function WriteToString(ByVal includeGenerationParameters As Boolean) As String
            Dim result As String

            ' use the xml writer to write this parameters instance to the string
            Using str As New StringWriter()
                Using writer As New XmlTextWriter(str)
                    Write(writer, includeGenerationParameters)
                End Using
                result = str.ToString()
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Read this instance from the XmlReader
        ''' </summary>
        ''' <param name="reader">The XML reader containing these parameters</param>
        Public Overridable Sub Read(ByVal reader As XmlReader)
            Dim elementName As String

            ' Children may come in any order. An element that is absent leaves the field's current
            ' value unchanged, so a new instance keeps the constructor defaults.
            reader.ReadStartElement()
            Do While reader.IsStartElement()
                elementName = reader.Name
                Select Case elementName
                    Case "ProductName"
                        ' Fields are assigned directly rather than through the properties. As a
                        ' result, the KeyStrength range check and the password-change key reset do
                        ' not run during a read.
                        _productName = reader.ReadElementString()

                    Case "ProductPassword"
                        _productPassword = reader.ReadElementString()

                    Case "RSAParameters"
                        LicenseUtilities.ReadRSAParameters(_rsaService, reader, "RSAParameters")

                    Case "PublicKey"
                        _keyData = LicenseUtilities.ReadElementBase64(reader, "PublicKey")

                    Case "PrivateKey"
                        _signatureData = LicenseUtilities.ReadElementBase64(reader, "PrivateKey")

                    Case "KeyStrength"
                        ' Parsed with the invariant culture to match how Write formats it.
                        _keyStrength = Int32.Parse(reader.ReadElementString(), CultureInfo.InvariantCulture)

                    Case "ChecksumProductInfo"
                        _checksumProductInfo = Boolean.Parse(reader.ReadElementString())

                    Case "TextEncoding"
                        ' Enum.Parse is case-sensitive here and throws on a name that is not a
                        ' TextEncoding member.
                        _textEncoding = CType([Enum].Parse(GetType(TextEncoding), reader.ReadElementString()), TextEncoding)

                    Case "ShortSerialNo"
                        _shortSerialNo = Boolean.Parse(reader.ReadElementString())

                    Case Else
                        ' Any unrecognised child element aborts the whole read.
                        Throw New XmlSyntaxException(String.Format("Unknown top level element '{0}' in EncryptedLicenseParameters", reader.Name))
                End Select
            Loop
            reader.ReadEndElement()
        End Sub

        ''' <summary>
        ''' Write this instance to the XmlWriter
        ''' </summary>
        ''' <param name="writer">The XML writer</param>
        ''' <param name="includeGenerationParameters">True if the generation parameters such as product name, password and key strength should be included</param>
        Public Overridable Sub Write(ByVal writer As XmlWriter, ByVal includeGenerationParameters As Boolean)

            writer.WriteStartElement("EncryptedLicenseParameters")
            ' Element order here need not match Read, since Read accepts children in any order.
            writer.WriteElementString("ProductName", ProductName)

            ' write the password needed to generate a license
            If includeGenerationParameters = True Then
                writer.WriteElementString("ProductPassword", ProductPassword)
            End If

            LicenseUtilities.WriteRSAParameters(RsaService, writer, "RSAParameters", includeGenerationParameters)

            ' These getters may generate keys first, so writing can be slow on a fresh instance.
            writer.WriteElementString("PublicKey", Convert.ToBase64String(KeyData))
            writer.WriteElementString("PrivateKey", Convert.ToBase64String(SignatureData))
            writer.WriteElementString("KeyStrength", KeyStrength.ToString(CultureInfo.InvariantCulture))

            ' Only non-default values are written below. Read leaves an omitted element at its
            ' default, so a fresh instance round-trips: checksum False, Hex encoding,
            ' ShortSerialNo True.
            If ChecksumProductInfo = True Then
                writer.WriteElementString("ChecksumProductInfo", ChecksumProductInfo.ToString(CultureInfo.InvariantCulture))
            End If

            ' Write text encoding if not the default
            If TextEncoding <> TextEncoding.Hex Then
                writer.WriteElementString("TextEncoding", TextEncoding.ToString())
            End If

            ' Boolean.ToString writes "False", which Boolean.Parse in Read accepts.
            If ShortSerialNo = False Then
                writer.WriteElementString("ShortSerialNo", ShortSerialNo.ToString(CultureInfo.InvariantCulture))
            End If

            writer.WriteEndElement()
        End Sub

#End Region

    End Class

End Namespace
