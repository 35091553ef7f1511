Imports System.Collections
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Infralution.Licensing.WPF
''' <summary>
''' This is the web service client used to authenticate licenses via
''' a central server
'''
''' Note that we do not use the standard web reference dialog provided
''' with Visual Studio because we need to send encrypted binary data (byte array)
''' and the Microsoft web client provides no facility to receive the raw
''' Xml content - we can only access the decoded result.  
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="AuthenticationServiceSoap", [Namespace]:="http://infralution.com/webservices")> _
Public Class AuthenticationService
    Inherits SoapHttpClientProtocol

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
        ' This setting is process-wide. Every ServicePoint created after this line sends a request
        ' body at once instead of first waiting for a 100 Continue reply, not only the ones this
        ' client uses.
        System.Net.ServicePointManager.Expect100Continue = False
        ' Any failure while reading the system proxy or assigning credentials is swallowed.
        ' Construction then still succeeds and the proxy is left as it was.
        Try
            Me.Proxy = System.Net.WebRequest.GetSystemWebProxy()
            ' The default credentials of the current user are passed to the proxy, so an
            ' authenticating proxy can be crossed without prompting.
            Me.Proxy.Credentials = CredentialCache.DefaultCredentials
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Authenticate the specified computer and returns the encrypted authentication data
    ''' for the authentication
    ''' 
    ''' The data is encrypted using the triple des security 
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="computer">unique ID for the computer</param>
    ''' <param name="authenticationKey">key to authenticate</param>
    ''' <param name="applicationData">custom data to associate with authentication key</param>
    ''' <returns>encrypted authentication data</returns>
    Public Function Authenticate(ByVal parameters As AuthenticatedLicenseParameters, _
                                     ByVal computer As String, ByVal authenticationKey As String, _
                                     ByVal applicationData As String) As String

        ' The URL is set on every call from the parameters, so one instance can talk to different
        ' servers. It must be set before Invoke is reached. The result is Nothing for Succeeded,
        ' InvalidKey, AuthenticationRevoked and ClonedComputerDetected. MaxAuthenticationsExceeded
        ' and LicenseExpired raise exceptions.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        ' A new key and IV are made for every call. The same provider later decrypts the reply, so
        ' only this call can read what the server sends back.
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("computer") = computer
        args("authenticationKey") = authenticationKey
        ' When applicationData is Nothing the entry is left out of the table rather than sent with
        ' an empty value.
        If applicationData IsNot Nothing Then args("applicationData") = applicationData

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)
        ' This resolves to the three-argument SOAP overload below, because the session key is a
        ' String and the arguments a Byte().
        Dim EncryptedAuthenticationData As Byte() = Me.Authenticate(parameters.ProductName, key, encryptedData)

        '  decode the result and return
        Return DecodeAuthenticationResult(DES, EncryptedAuthenticationData)

    End Function

    ''' <summary>
    ''' Deauthenticate the specified computer
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="computer">unique ID for the computer</param>
    ''' <param name="licenseKey">the key of the license</param>
    ''' <remarks>If the number of deauthentications exceeds the maximum this method
    ''' fails and throws an error
    ''' </remarks>
    Public Sub Deauthenticate(ByVal parameters As AuthenticatedLicenseParameters, _
                              ByVal computer As String, ByVal licenseKey As String)

        ' The server answers with a plain Boolean here, so no reply has to be decrypted. The
        ' session key only protects the request.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("computer") = computer
        args("licenseKey") = licenseKey

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)
        ' False from the server means the deauthentication limit has been reached. It is turned
        ' into an exception so callers cannot ignore it.
        Dim result As Boolean = Me.Deauthenticate(parameters.ProductName, key, encryptedData)
        If Not result Then
            Throw New DeauthenticationsExceededException()
        End If

    End Sub

    ''' <summary>
    ''' Returns the product info for the specified product
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">key to authenticate</param>
    ''' <returns>decrypted product info</returns>
    Public Function GetProductInfo(ByVal parameters As AuthenticatedLicenseParameters, _
                                   ByVal authenticationKey As String) As String

        ' Unlike Authenticate, this does not go through DecodeAuthenticationResult. The decrypted
        ' text is returned whatever it contains.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        Dim enryptedProductInfo As Byte() = Me.GetProductInfo(parameters.ProductName, key, encryptedData)
        ' A null reply means the server had no product info to return, and the caller gets
        ' Nothing.
        If enryptedProductInfo Is Nothing Then Return Nothing

        '  decode the result and return
        Dim inStream As New MemoryStream(enryptedProductInfo)
        Dim inCrypto As New CryptoStream(inStream, DES.CreateDecryptor, CryptoStreamMode.Read)
        Dim productInfo As String = Nothing
        If enryptedProductInfo IsNot Nothing Then
            ' The reply can only be decrypted with the DES key and IV generated above for this
            ' request.
            productInfo = LicenseUtilities.DecryptText(DES, enryptedProductInfo)
        End If
        Return productInfo

    End Function

    ''' <summary>
    ''' Returns the authentication data for the specified authentication key.
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the key for the authentication</param>
    ''' <returns>decrypted authentication data</returns>
    Public Function GetAuthenticationData(ByVal parameters As AuthenticatedLicenseParameters, _
                                          ByVal authenticationKey As String) As String

        ' This follows the same pattern as GetProductInfo: a null reply gives Nothing, and any
        ' other reply is decrypted and returned unchanged.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        Dim enryptedAuthenticationData As Byte() = Me.GetAuthenticationData(parameters.ProductName, key, encryptedData)
        ' A null reply from the server is passed on to the caller as Nothing.
        If enryptedAuthenticationData Is Nothing Then Return Nothing

        '  decode the result and return
        Dim inStream As New MemoryStream(enryptedAuthenticationData)
        Dim inCrypto As New CryptoStream(inStream, DES.CreateDecryptor, CryptoStreamMode.Read)
        Dim authenticationData As String = Nothing
        If enryptedAuthenticationData IsNot Nothing Then
            ' The reply is decrypted with this call's session key.
            authenticationData = LicenseUtilities.DecryptText(DES, enryptedAuthenticationData)
        End If
        Return authenticationData

    End Function

    ''' <summary>
    ''' Authenticate the specified computer we expect to find an entry in the database
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="licenseKey">the key of the license</param>
    ''' <param name="computer">unique ID for the computer</param>
    ''' <returns>true if the authentication succeeds</returns>
    Public Function IsAuthenticated(ByVal parameters As AuthenticatedLicenseParameters, _
                                    ByVal licenseKey As String, ByVal computer As String) As Boolean

        ' The server's Boolean is returned unchanged. No reply is decrypted, so the session key
        ' only protects the request.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("licenseKey") = licenseKey
        args("computer") = computer

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)
        ' The product name travels in clear text beside the RSA-wrapped session key. Only the
        ' argument table is encrypted.
        Return Me.IsAuthenticated(parameters.ProductName, key, encryptedData)

    End Function

    ''' <summary>
    ''' Authenticate the new session key
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="computer">unique ID for the computer</param>
    ''' <param name="licenseKey">license key currently being authenticated</param>
    ''' <param name="applicationData">optional updated application data to associate with the authentication</param>
    ''' <param name="allowReactivation">true to permit a deauthentication for these credentials to be automatically reactivated</param>
    ''' <param name="expectedAuthenticationCount">optional expected authentication count - used to detect
    ''' cloning of authentication instead of license key - pass Nothing to disable this check</param>
    ''' <returns>decoded authentication result</returns>
    ''' <remarks>If the number of authentications exceeds the maximum this method
    ''' fails and throws an error
    ''' </remarks>
    Public Overloads Function Reauthenticate(ByVal parameters As AuthenticatedLicenseParameters, ByVal computer As String, _
           ByVal licenseKey As String, ByVal applicationData As String, _
           ByVal allowReactivation As Boolean, ByVal expectedAuthenticationCount As Integer?) As String

        ' This call never returns Nothing. Every outcome except a result carrying application data
        ' ends in an exception.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("computer") = computer
        args("licenseKey") = licenseKey
        If applicationData IsNot Nothing Then args("applicationData") = applicationData
        ' This is always sent as "True" or "False", whatever the current culture is.
        args("allowReactivation") = allowReactivation.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Only when a count is given is it sent, and it is stored as an Integer rather than a
        ' string. EncryptValues therefore receives a mixed table here.
        If Not expectedAuthenticationCount Is Nothing Then args("expectedAuthenticationCount") = expectedAuthenticationCount.Value

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)
        ' This resolves to the three-argument SOAP overload because of the argument types.
        Dim encryptedResult As Byte() = Me.Reauthenticate(parameters.ProductName, key, encryptedData)

        '  decode the result and return
        Dim result As String = DecodeAuthenticationResult(DES, encryptedResult)
        ' DecodeAuthenticationResult returns Nothing for a null reply and for Succeeded,
        ' InvalidKey, AuthenticationRevoked and ClonedComputerDetected. Each of those ends here as
        ' LicenseRevokedException, so only a result that starts with ApplicationData returns
        ' normally.
        If result Is Nothing Then
            Throw New LicenseRevokedException()
        End If
        Return result

    End Function

    ''' <summary>
    ''' Returns the number of remaining authentications for the specified license
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="licenseKey">the license key to check</param>
    ''' <returns>number of authentications remaining</returns>
    Public Function RemainingAuthentications(ByVal parameters As AuthenticatedLicenseParameters, _
                                             ByVal licenseKey As String) As Integer

        ' The count comes straight from the server as an Integer. This method neither checks nor
        ' clamps it.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider
        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("licenseKey") = licenseKey

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)
        ' The server's Integer is returned as is.
        Return Me.RemainingAuthentications(parameters.ProductName, key, encryptedData)

    End Function

    ''' <summary>
    ''' Sets the maximum number of authentications and/or deauthentications allowed 
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="maxAuthentications">maximum authentications</param>
    ''' <param name="maxDeauthentications">maximum deauthentications</param>
    ''' <param name="expiryDate">optional expiry date to set (use Nothing to leave unchanged)</param>
    ''' <param name="expiryDays">optional expiry days to set(use Nothing to leave unchanged)</param>
    ''' <param name="numFloatingLicenses">optional number of floating licenses (use Nothing to leave unchanged)</param>
    ''' <param name="blockTerminalServices">optional flag to block use over terminal services (use Nothing to leave unchanged)</param>
    ''' <param name="detectClonedComputers">Use Nothing to leave unchanged</param>
    Public Overloads Sub SetAuthenticationLimits(ByVal parameters As AuthenticatedLicenseParameters, _
                                                 ByVal authenticationKey As String, _
                                                 ByVal maxAuthentications As Integer?, ByVal maxDeauthentications As Integer?, _
                                                 ByVal expiryDate As Date?, ByVal expiryDays As Integer?, ByVal numFloatingLicenses As Integer?, _
                                                 ByVal blockTerminalServices As Boolean?, ByVal detectClonedComputers As Boolean?)

        ' This is an admin call. Besides being encrypted it is signed through parameters.SignData,
        ' so the parameters must be able to sign.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey
        ' Each limit is sent only when it has a value. Leaving an entry out is how the server is
        ' told to keep the current setting. All values are sent as strings.
        If Not maxAuthentications Is Nothing Then args("maxAuthentications") = maxAuthentications.Value.ToString()
        If Not maxDeauthentications Is Nothing Then args("maxDeauthentications") = maxDeauthentications.Value.ToString()
        ' Only the date part is sent, and any time of day in expiryDate is dropped.
        If Not expiryDate Is Nothing Then args("expiryDate") = expiryDate.Value.ToString("yyyy-MM-dd")
        If Not expiryDays Is Nothing Then args("expiryDays") = expiryDays.Value.ToString()
        If Not numFloatingLicenses Is Nothing Then args("numFloatingLicenses") = numFloatingLicenses.Value.ToString()
        ' Boolean.ToString gives "True" or "False".
        If Not blockTerminalServices Is Nothing Then args("blockTerminalServices") = blockTerminalServices.Value.ToString()
        If Not detectClonedComputers Is Nothing Then args("detectClonedComputers") = detectClonedComputers.Value.ToString()

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature covers the encrypted bytes exactly as sent, and nothing else. The product
        ' name and the wrapped session key are not part of it. Any change to encryptedData after
        ' this line makes the signature invalid.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        ' This resolves to the four-argument SOAP overload, which carries the signature.
        Me.SetAuthenticationLimits(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Sets the maximum number of authentications and/or deauthentications allowed 
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="maxAuthentications">maximum authentications</param>
    ''' <param name="maxDeauthentications">maximum deauthentications</param>
    ''' <param name="expiryDate">optional expiry date to set (use Nothing to leave unchanged)</param>
    ''' <param name="expiryDays">optional expiry days to set(use Nothing to leave unchanged)</param>
    Public Overloads Sub SetAuthenticationLimits(ByVal parameters As AuthenticatedLicenseParameters, _
                                                 ByVal authenticationKey As String, _
                                                 ByVal maxAuthentications As Integer?, ByVal maxDeauthentications As Integer?, _
                                                 ByVal expiryDate As Date?, ByVal expiryDays As Integer?)

        ' Passing Nothing for the floating-licence, terminal-services and cloned-computer settings
        ' leaves them out of the request, so the server keeps their current values.
        SetAuthenticationLimits(parameters, authenticationKey, maxAuthentications, maxDeauthentications, _
                                expiryDate, expiryDays, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sets the maximum number of authentications and/or deauthentications allowed 
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="maxAuthentications">maximum authentications</param>
    ''' <param name="maxDeauthentications">maximum deauthentications</param>
    Public Overloads Sub SetAuthenticationLimits(ByVal parameters As AuthenticatedLicenseParameters, _
                                                 ByVal authenticationKey As String, _
                                                 ByVal maxAuthentications As Integer?, ByVal maxDeauthentications As Integer?)

        ' With every optional setting Nothing, only the two limits that have values are sent.
        SetAuthenticationLimits(parameters, authenticationKey, maxAuthentications, maxDeauthentications, _
                                Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sets the expiry date for the authentication
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="expiryDate">optional expiry date to use (use Nothing to leave unchanged)</param>
    Public Overloads Sub SetExpiryDate(ByVal parameters As AuthenticatedLicenseParameters, _
                                       ByVal authenticationKey As String, ByVal expiryDate As Date?)

        ' This is a signed admin call, like SetAuthenticationLimits.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey
        ' With expiryDate Nothing, only the authentication key is sent. The request carries no
        ' expiry entry at all.
        If Not expiryDate Is Nothing Then args("expiryDate") = expiryDate.Value.ToString("yyyy-MM-dd")

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature is computed over the encrypted bytes, so it must be made after
        ' EncryptValues and before the call.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.SetExpiryDate(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Deactivates the specified authentication
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="computer">computer to deactivate</param>
    Public Sub DeactivateAuthentication(ByVal parameters As AuthenticatedLicenseParameters, ByVal authenticationKey As String, ByVal computer As String)

        ' This is a signed admin call.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey
        ' When computer is Nothing, ToString throws NullReferenceException here, before any
        ' request is sent.
        args("computer") = computer.ToString()

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature covers only the encrypted argument bytes.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.DeactivateAuthentication(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Marks the license key as inactive
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    Public Sub DeactivateLicenseKey(ByVal parameters As AuthenticatedLicenseParameters, ByVal authenticationKey As String)

        ' This is a signed admin call. Only the authentication key is sent.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature must be made over the final encrypted bytes.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.DeactivateLicenseKey(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Sets the authentication data for the authentication key
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="authenticationData">the authentication data to set</param>
    Public Sub SetAuthenticationData(ByVal parameters As AuthenticatedLicenseParameters, _
                                     ByVal authenticationKey As String, ByVal authenticationData As String)
        ' This is a signed admin call.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey
        ' The entry is added even when authenticationData is Nothing. It is never left out the way
        ' the optional values elsewhere are.
        args("authenticationData") = authenticationData

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature covers only the encrypted argument bytes.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.SetAuthenticationData(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Deletes the specified authentication (and the license key, if this is the last authentication on the key)
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    ''' <param name="computer">the computer for the authentication</param>
    Public Sub DeleteAuthentication(ByVal parameters As AuthenticatedLicenseParameters, ByVal authenticationKey As String, ByVal computer As String)

        ' This is a signed admin call. Whether the licence key is removed as well is decided by
        ' the server.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey
        args("computer") = computer

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature covers only the encrypted argument bytes.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.DeleteAuthentication(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' Deletes the specified license key (and all the authentications associated with it)
    ''' </summary>
    ''' <param name="parameters">parameters for the license provider</param>
    ''' <param name="authenticationKey">the authentication key</param>
    Public Sub DeleteLicenseKey(ByVal parameters As AuthenticatedLicenseParameters, ByVal authenticationKey As String)

        ' This is a signed admin call.
        Me.Url = parameters.AuthenticationServerURL

        '  create provider to sign/encrypt the data
        Dim DES As New TripleDESCryptoServiceProvider

        DES.GenerateKey()
        DES.GenerateIV()

        '  create the plain text
        Dim args As New Hashtable
        args("authenticationKey") = authenticationKey

        '  call the service
        Dim key As String = LicenseUtilities.EncryptKeys(parameters.ServerRSAProvider, DES)

        '  serialize and encrypt the arguments
        Dim encryptedData As Byte() = LicenseUtilities.EncryptValues(DES, args)

        ' The signature covers only the encrypted argument bytes.
        Dim signature As Byte() = parameters.SignData(encryptedData)

        Me.DeleteLicenseKey(parameters.ProductName, key, encryptedData, signature)

    End Sub

    ''' <summary>
    ''' The SOAP action, namespaces, literal use and wrapped style must match the server's contract.
    ''' The name passed to Invoke must equal the name of the method carrying this attribute, and the
    ''' object array must follow its parameter order.
    ''' </summary>
    <SoapDocumentMethod("http://infralution.com/webservices/Authenticate", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Authenticate(ByVal productName As String, ByVal sessionKey As String, _
                                 <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As <XmlElement(DataType:="base64Binary")> Byte()
        ' Index 0 of the results holds the return value. A SOAP fault from the server surfaces as
        ' an exception from Invoke.
        Dim results() As Object = Me.Invoke("Authenticate", New Object() {productName, sessionKey, encryptedArgs})
        Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/Deauthenticate", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Deauthenticate(ByVal productName As String, ByVal sessionKey As String, _
                                   <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As Boolean
        ' Index 0 holds the Boolean reply. CBool converts it without checking the type.
        Dim results() As Object = Me.Invoke("Deauthenticate", New Object() {productName, sessionKey, encryptedArgs})
        Return CBool(results(0))
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/GetProductInfo", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function GetProductInfo(ByVal productName As String, ByVal sessionKey As String, _
                                   <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As <XmlElement(DataType:="base64Binary")> Byte()
        ' Index 0 holds the encrypted bytes, which may be Nothing.
        Dim results() As Object = Me.Invoke("GetProductInfo", New Object() {productName, sessionKey, encryptedArgs})
        Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/GetAuthenticationData", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function GetAuthenticationData(ByVal productName As String, ByVal sessionKey As String, _
                                          <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As <XmlElement(DataType:="base64Binary")> Byte()
        ' Index 0 holds the encrypted bytes, which may be Nothing.
        Dim results() As Object = Me.Invoke("GetAuthenticationData", New Object() {productName, sessionKey, encryptedArgs})
        Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/Reauthenticate", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Overloads Function Reauthenticate(ByVal productName As String, ByVal sessionKey As String, _
                                             <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As <XmlElement(DataType:="base64Binary")> Byte()
        ' Index 0 holds the encrypted result. It is decoded by DecodeAuthenticationResult in the
        ' overload above.
        Dim results() As Object = Me.Invoke("Reauthenticate", New Object() {productName, sessionKey, encryptedArgs})
        Return CType(results(0), Byte())
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/IsAuthenticated", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function IsAuthenticated(ByVal productName As String, ByVal sessionKey As String, _
                                    <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As Boolean
        ' Index 0 holds the Boolean reply.
        Dim results() As Object = Me.Invoke("IsAuthenticated", New Object() {productName, sessionKey, encryptedArgs})
        Return CBool(results(0))
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/RemainingAuthentications", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function RemainingAuthentications(ByVal productName As String, ByVal sessionKey As String, _
                                             <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte()) As Integer
        ' Index 0 holds the Integer reply.
        Dim results() As Object = Me.Invoke("RemainingAuthentications", New Object() {productName, sessionKey, encryptedArgs})
        Return CInt(results(0))
    End Function

    <SoapDocumentMethod("http://infralution.com/webservices/SetAuthenticationLimits", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Overloads Sub SetAuthenticationLimits(ByVal productName As String, ByVal sessionKey As String, _
                                                 <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                                 <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so only a SOAP fault tells the caller that the call failed.
        Me.Invoke("SetAuthenticationLimits", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/SetExpiryDate", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Overloads Sub SetExpiryDate(ByVal productName As String, ByVal sessionKey As String, _
                                       <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                       <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("SetExpiryDate", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/DeactivateAuthentication", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Sub DeactivateAuthentication(ByVal productName As String, ByVal sessionKey As String, _
                                        <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                        <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("DeactivateAuthentication", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/DeactivateLicenseKey", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Sub DeactivateLicenseKey(ByVal productName As String, ByVal sessionKey As String, _
                                    <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                    <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("DeactivateLicenseKey", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/SetAuthenticationData", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Sub SetAuthenticationData(ByVal productName As String, ByVal sessionKey As String, _
                                     <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                     <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("SetAuthenticationData", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/DeleteAuthentication", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Sub DeleteAuthentication(ByVal productName As String, ByVal sessionKey As String, _
                                    <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                    <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("DeleteAuthentication", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    <SoapDocumentMethod("http://infralution.com/webservices/DeleteLicenseKey", RequestNamespace:="http://infralution.com/webservices", ResponseNamespace:="http://infralution.com/webservices", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Sub DeleteLicenseKey(ByVal productName As String, ByVal sessionKey As String, _
                                <XmlElement(DataType:="base64Binary")> ByVal encryptedArgs As Byte(), _
                                <XmlElement(DataType:="base64Binary")> ByVal signature As Byte())
        ' The reply is void, so failure shows up only as an exception from Invoke.
        Me.Invoke("DeleteLicenseKey", New Object() {productName, sessionKey, encryptedArgs, signature})
    End Sub

    ''' <summary>
    ''' Decode the authentication result from the server and translate this
    ''' to exceptions as appropriate - returns the application data for the key 
    ''' </summary>
    ''' <param name="des">provider used to encrypt the original request</param>
    ''' <param name="encryptedResult">encrypted result to decode</param>
    ''' <remarks>This method will read the returned response and raise
    ''' appropriate errors based on the result.  It may also return
    ''' optional application data from the web server
    ''' </remarks>
    Private Function DecodeAuthenticationResult(ByVal des As TripleDESCryptoServiceProvider, _
                                                ByVal encryptedResult As Byte()) As String

        ' Nothing is returned when the server sent no bytes at all.
        Dim result As String = Nothing

        ' A null reply skips decryption and leads straight to Nothing.
        If encryptedResult IsNot Nothing Then

            '  decrypt result and raise error as appropriate
            result = LicenseUtilities.DecryptText(des, encryptedResult)
            ' A result that starts with the ApplicationData name is returned whole, prefix
            ' included, without any parsing. Only the other results are treated as enum names.
            If Not result.StartsWith(AuthenticationResult.ApplicationData.ToString()) Then
                Dim authResult As AuthenticationResult
                Try
                    ' Enum.Parse is case-sensitive here. It also accepts numeric text, so a number
                    ' that names no AuthenticationResult still parses.
                    authResult = DirectCast([Enum].Parse(GetType(AuthenticationResult), result), AuthenticationResult)
                Catch
                    ' Any text that is not an AuthenticationResult name is reported with the raw
                    ' text included.
                    Throw New AuthenticatedLicenseException(Convert.ToString("Illegal authentication result: ") & result)
                End Try
                Select Case authResult
                    ' These four outcomes all give Nothing, so callers cannot tell them apart from
                    ' the return value.
                    Case AuthenticationResult.Succeeded, AuthenticationResult.InvalidKey, AuthenticationResult.AuthenticationRevoked, AuthenticationResult.ClonedComputerDetected
                        Return Nothing
                    Case AuthenticationResult.MaxAuthenticationsExceeded
                        Throw New AuthenticationsExceededException()
                    Case AuthenticationResult.LicenseExpired
                        Throw New LicenseExpiredException()
                End Select
            End If

        End If
        ' A value that parses but matches no case above falls through and is returned as the raw
        ' decrypted text.
        Return result

    End Function

End Class
End Namespace
