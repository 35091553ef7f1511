' Holds the settings for authenticated licenses (password, server URL, authentication limits,
' behaviour flags and a server RSA key) and round-trips them through XML. Write nests the base
' EncryptedLicenseParameters block first, then the authentication-only fields if requested, then
' the fields written every time, and ends with the RSA key. Read accepts the elements in any
' order, but first resets some fields to the meaning a file has when those elements are absent,
' and raises CompatibleVersion when a flag only newer formats use is True. SignText and SignData
' sign with the server RSA key, and VerifyData accepts either that key or RsaService.
Imports Microsoft.Win32
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Security

Namespace Infralution.Licensing.WPF
    Public Class AuthenticatedLicenseParameters : Inherits EncryptedLicenseParameters

        '----------------------------------------------------------------------------------------------------
        ' Private variables
        '----------------------------------------------------------------------------------------------------
        Private m_authenticationPassword As String                  ' password to authenticate an offline license
        Private m_authenticationServerURL As String                 ' url of the server to authenticate online    
        ''' <summary>
        ''' Each instance starts with its own key. Setting a different AuthenticationPassword
        ''' replaces it, and Read loads a ServerRSA element into it.
        ''' </summary>
        Private m_serverRSA As RSACryptoServiceProvider = LicenseUtilities.CreateRSACryptoServiceProvider()       ' Server RSA parameters
        Private m_maxAuths As Integer                               ' Max number of authentications (-1 for unlimited)
        Private m_maxDeauths As Integer                             ' Max number of de-authentications (0 for unlimited)
        Private m_maxDeauthDays As Integer                          ' Max number of days after which de-authentications are forgiven
        Private m_includeApplicationData As Boolean                 ' Include application data (e.g. type of application)?
        Private m_disableExpired As Boolean                         ' True to disable expired licenses
        ''' <summary>
        ''' Backing field for DetectClonedComputers. It defaults to True for new instances, but Read
        ''' resets it to False, so files without the element read back as False.
        ''' </summary>
        Private m_detectCloned As Boolean
        ''' <summary>
        ''' Backing field for BlockTerminalServices. Write always writes it, even when
        ''' authentication parameters are left out.
        ''' </summary>
        Private m_blockTS As Boolean


        '----------------------------------------------------------------------------------------------------
        ' The compatibilty version of the authenticated license
        '----------------------------------------------------------------------------------------------------
        Public Enum Version
            ''' <summary>
            ''' Read compares members with &lt;, so they must stay in ascending order; a member
            ''' inserted out of order would change which files get upgraded.
            ''' </summary>
            V4_0
            V5_0    ' Offline authentications supported
            V5_3    ' server signing included
            V5_7    ' support for using original license file when reauthenticating a reformatted license file
            V5_8
            V5_10
            V6_0
        End Enum

        ''' <summary>
        ''' New instances target V6_0. A file read without a CompatibleVersion element is treated as
        ''' V5_0 unless a flag raises it.
        ''' </summary>
        Dim m_version As Version            ' Compatibility with versions

        '----------------------------------------------------------------------------------------------------
        ' Initialize 
        '----------------------------------------------------------------------------------------------------
        Public Sub New()
            ' These defaults apply only to new instances. Read uses different fallbacks for
            ' elements missing from a file (0 days, clone detection off).
            Me.MaxAuthentications = 1
            Me.MaxDeauthentications = 0
            Me.MaxDeauthenticationsDays = 365
            Me.IncludeApplicationData = False
            Me.m_disableExpired = True
            Me.m_detectCloned = True
            Me.m_blockTS = False
            m_version = Version.V6_0
        End Sub

        '-------------------------------------------------------------------------------------------
        ' Version control 
        '
        ' We need this because we are changing the format of the license files and we want to be
        ' sure that WinForms clients will be able to read the new file formats.
        '-------------------------------------------------------------------------------------------
        Public Property CompatibleVersion() As Version
            Get
                Return m_version
            End Get
            Set(ByVal value As Version)
                m_version = value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets the password used to generate the authentications
        '----------------------------------------------------------------------------------------------------
        Public Property AuthenticationPassword() As String
            Get
                Return m_authenticationPassword
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing and "" as equal, so changing between them
                ' keeps the current key. Any real change replaces the key, and signatures made
                ' with the old key no longer verify against ServerRSAProvider.
                If (Value <> m_authenticationPassword) Then
                    m_authenticationPassword = Value
                    ' we must have different password parameters for every password
                    m_serverRSA = LicenseUtilities.CreateRSACryptoServiceProvider()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets the URL of the authentication server
        '----------------------------------------------------------------------------------------------------
        Public Property AuthenticationServerURL() As String
            Get
                Return Me.m_authenticationServerURL
            End Get
            Set(ByVal Value As String)
                m_authenticationServerURL = Value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets whether to disable expired licenses 
        '----------------------------------------------------------------------------------------------------
        Public Property DisableExpiredLicenses() As Boolean
            Get
                Return m_disableExpired
            End Get
            Set(ByVal Value As Boolean)
                m_disableExpired = Value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets maximum allowed number of authentications (-1 = unlimited)
        '----------------------------------------------------------------------------------------------------
        Public Property MaxAuthentications() As Integer
            Get
                Return m_maxAuths
            End Get
            Set(ByVal Value As Integer)
                m_maxAuths = Value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets maximum allowed number of unauthorisations (-1 = unlimited)
        '----------------------------------------------------------------------------------------------------
        Public Property MaxDeauthentications() As Integer
            Get
                Return m_maxDeauths
            End Get
            Set(ByVal Value As Integer)
                m_maxDeauths = Value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Gets or sets number of days after which de-authentications are forgiven
        '----------------------------------------------------------------------------------------------------
        Public Property MaxDeauthenticationsDays() As Integer
            Get
                Return m_maxDeauthDays
            End Get
            Set(ByVal Value As Integer)
                m_maxDeauthDays = Value
            End Set
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Are application specific data included in the authentication?
        '----------------------------------------------------------------------------------------------------
        Public Property IncludeApplicationData() As Boolean
            Get
                Return m_includeApplicationData
            End Get
            Set(ByVal Value As Boolean)
                m_includeApplicationData = Value
            End Set
        End Property

        ''' <summary>
        ''' Backing value for clone detection. Write includes it only with the authentication
        ''' parameters.
        ''' </summary>
        Public Property DetectClonedComputers As Boolean
            Get
                Return m_detectCloned
            End Get
            Set(ByVal value As Boolean)
                m_detectCloned = value
            End Set
        End Property

        Public Property BlockTerminalServices As Boolean
            Get
                Return m_blockTS
            End Get
            Set(ByVal value As Boolean)
                m_blockTS = value
            End Set
        End Property

        ''' <summary>
        ''' The single flag is passed for both switches, so authentication parameters are written
        ''' exactly when generation parameters are.
        ''' </summary>
        Public Overloads Overrides Sub Write(writer As XmlWriter, includeGenerationParameters As Boolean)
            Write(writer, includeGenerationParameters, includeGenerationParameters)
        End Sub

        '----------------------------------------------------------------------------------------------------
        ' Read the contents from the passed reader
        '----------------------------------------------------------------------------------------------------
        Public Overrides Sub Read(ByVal reader As XmlReader)
            ' The reader must be on an AuthenticatedLicenseParameters element, otherwise
            ' ReadStartElement throws XmlException.
            reader.ReadStartElement("AuthenticatedLicenseParameters")
            ' Fallbacks for files that lack these elements. DisableExpired, BlockTerminalServices,
            ' the limits and the password are not reset, so they keep the values they had before
            ' Read was called.
            m_maxDeauthDays = 0
            m_detectCloned = False
            m_version = Version.V5_0
            ' Each case must consume its whole element, or the loop would see the same start
            ' element again and never advance.
            While (reader.IsStartElement())
                Dim name As String = reader.Name
                Select Case name
                    Case "CompatibleVersion"
                        ' Enum.Parse throws for a name not in Version. Write puts this element
                        ' before the flags, so any upgrade below is applied after it. If it came
                        ' later in a file, it would overwrite a raised version.
                        m_version = [Enum].Parse(GetType(Version), reader.ReadElementString())

                    Case "AuthenticationPassword"
                        m_authenticationPassword = reader.ReadElementString()

                    Case "AuthenticationServerURL"
                        Me.m_authenticationServerURL = reader.ReadElementString()

                    Case "MaxAuthentications"
                        ' ReadElementContentAsInt throws if the content is not an integer.
                        Me.m_maxAuths = reader.ReadElementContentAsInt()

                    Case "MaxDeauthentications"
                        Me.m_maxDeauths = reader.ReadElementContentAsInt()

                    Case "MaxDeauthenticationsDays"
                        Me.m_maxDeauthDays = reader.ReadElementContentAsInt()

                    Case "ServerSigned"
                        ' Write never emits ServerSigned, so this element only comes from files
                        ' made elsewhere. Boolean.Parse accepts the "True"/"False" text produced
                        ' by ToString, ignoring case.
                        Dim serverSigned As Boolean = Boolean.Parse(reader.ReadElementString())
                        If (serverSigned) Then
                            ' defaults to false for v4.0 so only set flag if true
                            If (CompatibleVersion < Version.V5_3) Then m_version = Version.V5_3
                        End If

                    Case "IncludeApplicationData"
                        Me.m_includeApplicationData = Boolean.Parse(reader.ReadElementString())
                        ' Example: a V5_3 file with this flag True is raised to V5_7. A False
                        ' value leaves the version unchanged.
                        If (IncludeApplicationData) Then
                            ' defaults to false for v5.0 so only set flag if true
                            If (CompatibleVersion < Version.V5_7) Then m_version = Version.V5_7
                        End If

                    Case "DisableExpiredLicenses"
                        m_disableExpired = Boolean.Parse(reader.ReadElementString())
                        If (m_disableExpired) Then
                            ' Write always emits this element and the default is True. A file
                            ' saved with CompatibleVersion V5_0 and this flag True therefore reads
                            ' back as V5_10.
                            If (CompatibleVersion < Version.V5_10) Then m_version = Version.V5_10
                        End If

                    Case "DetectClonedComputers"
                        m_detectCloned = Boolean.Parse(reader.ReadElementString())

                    Case "BlockTerminalServices"
                        m_blockTS = Boolean.Parse(reader.ReadElementString())

                    Case "ServerRSA"
                        ' Loads the key from the ServerRSA element into the existing provider
                        ' rather than creating a new one.
                        LicenseUtilities.ReadRSAParameters(m_serverRSA, reader, "ServerRSA")

                    Case "EncryptedLicenseParameters"
                        ' The nested base block is handed to the base class, which consumes that
                        ' element.
                        MyBase.Read(reader)

                    Case Else
                        ' Any unrecognised element stops the read. Fields already parsed keep
                        ' their new values, and the message names the element.
                        Throw New XmlSyntaxException(String.Format(LicenseResources.UnknownElementError, reader.Name))
                End Select
            End While
            ' Consumes the closing AuthenticatedLicenseParameters tag, so the reader ends up after
            ' this block.
            reader.ReadEndElement()
        End Sub

        '-------------------------------------------------------------------------------------------
        ' Computer the signiture for the data using the generation private key
        '-------------------------------------------------------------------------------------------
        Public Function SignText(text As String) As String
            ' The text is UTF-8 encoded before signing and the signature is returned as Base64, so
            ' VerifyText must use the same encoding.
            Dim signature As Byte() = LicenseUtilities.SignData(ServerRSAProvider, Encoding.UTF8.GetBytes(text))
            Return Convert.ToBase64String(signature)
        End Function
        '-------------------------------------------------------------------------------------------
        ' Verify the signature for the given text
        '-------------------------------------------------------------------------------------------
        Public Function VerifyText(text As String, signature As String) As Boolean
            ' Convert.FromBase64String throws FormatException if the signature is not valid
            ' Base64, rather than returning False.
            Return VerifyData(Encoding.UTF8.GetBytes(text), Convert.FromBase64String(signature))
        End Function
        '-------------------------------------------------------------------------------------------
        ' Computer the signiture for the data using the generation private key
        '-------------------------------------------------------------------------------------------
        Public Function SignData(data As Byte()) As Byte()
            Return LicenseUtilities.SignData(ServerRSAProvider, data)
        End Function
        '-------------------------------------------------------------------------------------------
        ' Verify the signature for the given data
        '-------------------------------------------------------------------------------------------
        Public Function VerifyData(data As Byte(), signature As Byte()) As Boolean
            ' Checks the server key first and RsaService second, so a signature from either key
            ' counts as verified.
            Dim verified As Boolean = LicenseUtilities.VerifyData(ServerRSAProvider, data, signature)
            If Not verified Then verified = LicenseUtilities.VerifyData(RsaService, data, signature)
            Return verified
        End Function

        '----------------------------------------------------------------------------------------------------
        ' Access the server RSA Provider
        '----------------------------------------------------------------------------------------------------
        Public ReadOnly Property ServerRSAProvider() As RSACryptoServiceProvider
            Get
                ' Returns the live provider. Changing AuthenticationPassword replaces the field,
                ' so a reference a caller held earlier becomes stale.
                Return m_serverRSA
            End Get
        End Property

        '----------------------------------------------------------------------------------------------------
        ' Override to include the authentication parameters in the rest when opening a file
        '----------------------------------------------------------------------------------------------------
        Public Overridable Overloads Sub Write(writer As XmlWriter, includeAuthenticationParameters As Boolean, includeGenerationParameters As Boolean)
            ' The base block is written first. Read accepts any order, but CompatibleVersion must
            ' come before the flags for version upgrades to stick.
            writer.WriteStartElement("AuthenticatedLicenseParameters")
            MyBase.Write(writer, includeGenerationParameters)
            ' When this is False, the version, password, limits and the application-data and clone
            ' flags are omitted. A reader then falls back to V5_0, 0 days and clone detection off,
            ' and its other fields keep their prior values.
            If (includeAuthenticationParameters) Then
                writer.WriteElementString("CompatibleVersion", CompatibleVersion.ToString())
                writer.WriteElementString("AuthenticationPassword", AuthenticationPassword)
                writer.WriteElementString("MaxAuthentications", MaxAuthentications.ToString())
                writer.WriteElementString("MaxDeauthentications", MaxDeauthentications.ToString())
                writer.WriteElementString("MaxDeauthenticationsDays", MaxDeauthenticationsDays.ToString())
                writer.WriteElementString("IncludeApplicationData", IncludeApplicationData.ToString())
                writer.WriteElementString("DetectClonedComputers", DetectClonedComputers.ToString())
            End If
            ' These fields and the server URL are written even without authentication parameters,
            ' so every copy carries them.
            writer.WriteElementString("BlockTerminalServices", BlockTerminalServices.ToString())
            writer.WriteElementString("DisableExpiredLicenses", DisableExpiredLicenses.ToString())
            writer.WriteElementString("AuthenticationServerURL", AuthenticationServerURL)
            ' The last argument decides whether the private part of the key is written, the same
            ' switch that controls the authentication-only fields.
            LicenseUtilities.WriteRSAParameters(ServerRSAProvider, writer, "ServerRSA", includeAuthenticationParameters)
            writer.WriteEndElement()
        End Sub

        '----------------------------------------------------------------------------------------------------
        ' Helper method to save in a string
        '----------------------------------------------------------------------------------------------------
        Public Overridable Function WriteToString(includeAuthenticationPrivateParameters As Boolean, includeEncryptedLicensePrivateParameters As Boolean) As String
            ' Builds the same XML as Write into memory, with no XML declaration because
            ' WriteStartDocument is never called.
            Using sw As New StringWriter()
                Using tw As New XmlTextWriter(sw)
                    Write(tw, includeAuthenticationPrivateParameters, includeEncryptedLicensePrivateParameters)
                End Using
                ' This is read after the inner Using has disposed the XmlTextWriter, which flushes
                ' all output. The StringWriter's text stays readable even after it is closed.
                Return sw.ToString()
            End Using
        End Function

    End Class
End Namespace
