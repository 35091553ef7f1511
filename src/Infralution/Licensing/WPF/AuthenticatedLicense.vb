#If LICENSE_AUTHENTICATION Then
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports Infralution.Licensing
Imports System.Xml.Serialization

Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Class to keep track of licenses for authenticated (signed) licenses
    ''' </summary>
    <Serializable()>
    Public Class AuthenticatedLicense
        Inherits License
        Implements ISerializable

#Region " Member variables "

        ''' <summary>
        ''' New and deserialized-without-status instances start Unvalidated; only Sign sets Valid
        ''' here, and VerifySignature never updates this field.
        ''' </summary>
        Private _status As AuthenticatedLicenseStatus = AuthenticatedLicenseStatus.Unvalidated
        Private _productName As String
        Private _productInfo As String
        ''' <summary>
        ''' Zero until SetEncryptedLicense or deserialization supplies a serial number.
        ''' </summary>
        Private _serialNo As Integer = 0
        Private _encryptedLicenseKey As String
        Private _computerId As String
        Private _authenticationData As String
        Private _applicationData As String
        Private _firstAuthenticationDate As Nullable(Of Date)
        Private _lastAuthenticationDate As Nullable(Of Date)
        Private _expiryDate As Nullable(Of Date)
        Private _authenticationCount As Nullable(Of Integer)
        Private _blockTerminalServices As Nullable(Of Boolean)
        Private _numFloatingLicenses As Nullable(Of Integer)
        Private _signature As String

#End Region

#Region " Construction "

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Create a license instance from the specified information
        ''' </summary>
        ''' <param name="computerID">The computer ID for the license purchase</param>
        ''' <param name="applicationData">Any data stored with the license here</param>
        Public Sub New(productName As String, _
                       encryptedLicenseKey As String, _
                       computerID As String, _
                       applicationData As String)

            ' This constructor leaves the signature Nothing and the status Unvalidated, so the
            ' license must still be signed before Signed returns True.
            MyBase.New()
            _productName = productName
            _encryptedLicenseKey = encryptedLicenseKey
            _computerId = computerID
            _applicationData = applicationData
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' The product name
        ''' </summary>
        Public Property ProductName As String
            Get
                Return _productName
            End Get
            Set(value As String)
                _productName = value
            End Set
        End Property

        ''' <summary>
        ''' The license status (Valid, Invalid, Expired, etc)
        ''' </summary>
        Public Property Status As AuthenticatedLicenseStatus
            Get
                Return _status
            End Get
            Set(value As AuthenticatedLicenseStatus)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' The encrypted license key.
        ''' </summary>
        Public Property EncryptedLicenseKey As String
            Get
                Return _encryptedLicenseKey
            End Get
            Set(value As String)
                _encryptedLicenseKey = value
            End Set
        End Property

        ''' <summary>
        ''' The license key
        ''' </summary>
        Public Overrides ReadOnly Property LicenseKey As String
            Get
                ' The base license key is the encrypted key, so both properties always return the
                ' same value.
                Return _encryptedLicenseKey
            End Get
        End Property

        ''' <summary>
        ''' The serial number
        ''' </summary>
        Public ReadOnly Property SerialNo As Integer
            Get
                Return _serialNo
            End Get
        End Property

        ''' <summary>
        ''' Product info i.e. version, edition, type etc.
        ''' </summary>
        Public ReadOnly Property ProductInfo As String
            Get
                Return _productInfo
            End Get
        End Property

        ''' <summary>
        ''' Computer ID for which the license is valid
        ''' </summary>
        Public Property ComputerID As String
            Get
                Return _computerId
            End Get
            Set(value As String)
                _computerId = value
            End Set
        End Property

        ''' <summary>
        ''' Data associated with this license for authentication, for example the name of the license owner or key
        ''' used to unscramble the license key
        ''' </summary>
        Public Property AuthenticationData As String
            Get
                Return _authenticationData
            End Get
            Set(value As String)
                _authenticationData = value
            End Set
        End Property

        ''' <summary>
        ''' Storage for application specific data 
        ''' </summary>
        Public Property ApplicationData As String
            Get
                Return _applicationData
            End Get
            Set(value As String)
                _applicationData = value
            End Set
        End Property

        ''' <summary>
        ''' Date at which the license was first authenticated by the product
        ''' </summary>
        Public Property FirstAuthenticationDate As Nullable(Of Date)
            Get
                Return _firstAuthenticationDate
            End Get
            Set(value As Nullable(Of Date))
                _firstAuthenticationDate = value
            End Set
        End Property

        ''' <summary>
        ''' Date at which the license was last authenticated by the product
        ''' </summary>
        Public Property LastAuthenticationDate As Nullable(Of Date)
            Get
                Return _lastAuthenticationDate
            End Get
            Set(value As Nullable(Of Date))
                _lastAuthenticationDate = value
            End Set
        End Property

        ''' <summary>
        ''' The number of times the license has been validated.  This is an increasing value
        ''' so the license key can be reauthenticated if the validation status is unchanged
        ''' </summary>
        Public Property AuthenticationCount As Nullable(Of Integer)
            Get
                Return _authenticationCount
            End Get
            Set(value As Nullable(Of Integer))
                _authenticationCount = value
            End Set
        End Property

        ''' <summary>
        ''' The number of licenses we are concurrently allowed to use (for Floating licenses)
        ''' </summary>
        Public Property NumFloatingLicenses As Nullable(Of Integer)
            Get
                Return _numFloatingLicenses
            End Get
            Set(value As Nullable(Of Integer))
                _numFloatingLicenses = value
            End Set
        End Property

        ''' <summary>
        ''' Specifies whether the license is to be a floating license.  If this returns True
        ''' the number of licenses we are concurrently allowed to use is specified by 
        ''' Me.NumFloatingLicenses
        ''' </summary>
        Public ReadOnly Property IsFloatingLicense As Boolean
            Get
                ' HasValue alone decides this, so a count of zero still makes the license
                ' floating.
                Return Me.NumFloatingLicenses.HasValue
            End Get
        End Property

        ''' <summary>
        ''' Date at which the license expires (if specified)
        ''' </summary>
        Public Property ExpiryDate As Nullable(Of Date)
            Get
                Return _expiryDate
            End Get
            Set(value As Nullable(Of Date))
                _expiryDate = value
            End Set
        End Property

        ''' <summary>
        ''' Is the product allowed to run in a terminal services environment?
        ''' </summary>
        Public Property BlockTerminalServices As Nullable(Of Boolean)
            Get
                Return _blockTerminalServices
            End Get
            Set(value As Nullable(Of Boolean))
                _blockTerminalServices = value
            End Set
        End Property

        ''' <summary>
        ''' Signature data for verifying the license - the contents of this data is specific to the 
        ''' authentication scheme implemented.  This data is required for the VerifySignature() method 
        ''' to be implemented.
        ''' </summary>
        Public Property Signature As String
            Get
                Return _signature
            End Get
            Set(value As String)
                _signature = value
            End Set
        End Property
#End Region

#Region " Methods "

        ''' <summary>
        ''' Verifies this license instance using information given in the parameters 
        ''' and the signature 
        ''' </summary>
        Public Function VerifySignature(parameters As AuthenticatedLicenseParameters) As Boolean
            ' The status is not updated here; callers must set Status from the result. Any change
            ' to a signed field since Sign was called makes this return False.
            Return parameters.VerifyText(MyInfo, Me.Signature)
        End Function

        ''' <summary>
        ''' Is the license signed
        ''' </summary>
        Public ReadOnly Property Signed As Boolean
            Get
                ' This only checks that a signature is present, not that it matches the current
                ' fields; use VerifySignature for that.
                Return _signature IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Authenticate this license instance with the given parameters
        ''' </summary>
        Public Sub Sign(parameters As AuthenticatedLicenseParameters)
            ' All signed fields must be set before this call, because the signature covers their
            ' values at this moment. Status, ProductName, ProductInfo and SerialNo are not signed
            ' and may change afterwards.
            _signature = parameters.SignText(MyInfo)
            _status = AuthenticatedLicenseStatus.Valid
        End Sub

#End Region

#Region " IDisposable Support "

        ''' <summary>
        ''' Should only be called by users of the instance.  If derived classes create additional
        ''' managed objects these should be released in the Dispose method
        ''' </summary>
        Public NotOverridable Overrides Sub Dispose()

            ' Dispose(True) runs first so derived classes can release their resources before
            ' finalization is suppressed.
            Dispose(True)
            GC.SuppressFinalize(Me)

        End Sub

        ''' <summary>
        ''' Release any unmanaged resources held by the object - derived classes should also call
        ''' this method to ensure base class resources are released
        ''' </summary>
        ''' <param name="disposing">Set to True when the user calls the public dispose method. 
        ''' False if we are running from the Finalize method triggered by the GC</param>
        Protected Overloads Overridable Sub Dispose(disposing As Boolean)

        End Sub

#End Region

#Region " ISerializable / IXMLSerializable  "

        ''' <summary>
        ''' Set the license properties from the encrypted license
        ''' </summary>
        Public Sub SetEncryptedLicense(encryptedLicense As EncryptedLicense)

            ' Null is rejected before any field is touched, so a failed call leaves the license
            ' unchanged.
            If (encryptedLicense Is Nothing) Then
                Throw New ArgumentNullException("encryptedLicense")
            End If
            ' The key is part of the signed text, so replacing it invalidates any existing
            ' signature.
            _encryptedLicenseKey = encryptedLicense.LicenseKey
            _productInfo = encryptedLicense.ProductInfo
            _serialNo = encryptedLicense.SerialNo

        End Sub

        ''' <summary>
        ''' Constructor for ISerializable interface
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)

            ' Every key read here must match a key written in GetObjectData; renaming one breaks
            ' licenses that were saved earlier.
            _status = CType(info.GetValue("status", GetType(AuthenticatedLicenseStatus)), AuthenticatedLicenseStatus)
            _encryptedLicenseKey = info.GetString("encryptedLicenseKey")
            _productName = info.GetString("productName")
            _productInfo = info.GetString("productInfo")
            _computerId = info.GetString("computerId")
            _serialNo = info.GetInt32("serialNo")
            _authenticationData = info.GetString("authenticationData")
            _applicationData = info.GetString("applicationData")
            ' Nullable values are read with their nullable type so an absent date or count comes
            ' back as Nothing rather than a default value.
            _firstAuthenticationDate = CType(info.GetValue("firstAuthenticationDate", GetType(Nullable(Of Date))), Nullable(Of Date))
            _lastAuthenticationDate = CType(info.GetValue("lastAuthenticationDate", GetType(Nullable(Of Date))), Nullable(Of Date))
            _expiryDate = CType(info.GetValue("expiryDate", GetType(Nullable(Of Date))), Nullable(Of Date))
            _authenticationCount = CType(info.GetValue("authenticationCount", GetType(Nullable(Of Integer))), Nullable(Of Integer))
            _numFloatingLicenses = CType(info.GetValue("numFloatingLicenses", GetType(Nullable(Of Integer))), Nullable(Of Integer))
            _blockTerminalServices = CType(info.GetValue("blockTerminalServices", GetType(Nullable(Of Boolean))), Nullable(Of Boolean))
            _signature = info.GetString("signature")

        End Sub

        ''' <summary>
        ''' ISerializable: Called to serialize the license data
        ''' </summary>
        <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
        Protected Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData

            ' Keep these keys and types in step with the serialization constructor.
            info.AddValue("status", _status, GetType(AuthenticatedLicenseStatus))
            info.AddValue("encryptedLicenseKey", _encryptedLicenseKey)
            info.AddValue("productName", _productName)
            info.AddValue("productInfo", _productInfo)
            info.AddValue("computerId", _computerId)
            info.AddValue("serialNo", _serialNo)
            info.AddValue("authenticationData", _authenticationData)
            info.AddValue("applicationData", _applicationData)
            ' The explicit nullable type lets Nothing be stored and restored as an unset value.
            info.AddValue("firstAuthenticationDate", _firstAuthenticationDate, GetType(Nullable(Of Date)))
            info.AddValue("lastAuthenticationDate", _lastAuthenticationDate, GetType(Nullable(Of Date)))
            info.AddValue("expiryDate", _expiryDate, GetType(Nullable(Of Date)))
            info.AddValue("authenticationCount", _authenticationCount, GetType(Nullable(Of Integer)))
            info.AddValue("numFloatingLicenses", _numFloatingLicenses, GetType(Nullable(Of Integer)))
            info.AddValue("blockTerminalServices", _blockTerminalServices, GetType(Nullable(Of Boolean)))
            info.AddValue("signature", _signature)

        End Sub

#End Region

#Region " Private helper methods "

        ''' <summary>
        ''' The information signed when create or verifying a signature
        ''' </summary>
        Private ReadOnly Property MyInfo As String
            Get
                ' note:  changes here mean previously signed licenses will not validate
                Dim result As String = AuthenticationData & ApplicationData
                ' Only the authentication and application data are stripped of spaces, commas,
                ' slashes, backslashes, pipes, underscores and semicolons. For example, "a b"
                ' followed by "c/d" signs as "abcd", so punctuation differences in those fields do
                ' not affect verification.
                If Not String.IsNullOrEmpty(result) Then
                    Dim regEx As New Regex("[ ,\\/|_;]")
                    result = regEx.Replace(result, "")
                End If
                ' Only the day, month and year are signed, so a time-of-day change does not
                ' invalidate the signature. The month abbreviation comes from the current culture,
                ' so the same date can produce different text under different cultures.
                If FirstAuthenticationDate.HasValue Then
                    result += FirstAuthenticationDate.Value.ToString("dd MMM yyyy")
                End If
                If LastAuthenticationDate.HasValue Then
                    result += LastAuthenticationDate.Value.ToString("dd MMM yyyy")
                End If
                If ExpiryDate.HasValue Then
                    result += ExpiryDate.Value.ToString("dd MMM yyyy")
                End If
                ' Unset values add nothing, and values are appended with no separators in a fixed
                ' order. Reordering these blocks changes the signed text for existing licenses.
                ' For example, a count of 7 followed by BlockTerminalServices True appends
                ' "7True".
                If AuthenticationCount.HasValue Then
                    result += AuthenticationCount.Value.ToString()
                End If
                If NumFloatingLicenses.HasValue Then
                    result += NumFloatingLicenses.Value.ToString()
                End If
                If BlockTerminalServices.HasValue Then
                    result += BlockTerminalServices.Value.ToString()
                End If
                ' The key and computer ID come first and are not stripped; in VB, a Nothing value
                ' concatenates as an empty string.
                Return EncryptedLicenseKey & ComputerID & result
            End Get
        End Property
        
#End Region

    End Class

End Namespace
#End If
