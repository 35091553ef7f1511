Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Infralution.Licensing.WPF
   ''' <summary>
   ''' Represents an encrypted license key
   ''' </summary>
   <Serializable()> _
   Public Class EncryptedLicense
      Inherits License
      Implements ISerializable
      '-----------------------------------------------------------------------
      ' MEMBER VARIABLES
      '-----------------------------------------------------------------------
      Private m_Key As String
      Private m_SerialNo As Integer
      Private m_ProductInfo As String

      '-----------------------------------------------------------------------
      ' CONSTRUCTION
      '-----------------------------------------------------------------------
      Public Sub New(ByVal key As String, ByVal serialNo As Integer, ByVal productInfo As String)
         MyBase.New()
         m_Key = key
         m_SerialNo = serialNo
         m_ProductInfo = productInfo
      End Sub

      '-----------------------------------------------------------------------
      ' PROPERTIES
      '-----------------------------------------------------------------------
      ''' <summary>
      ''' Get the license key
      ''' </summary>
      Public Overrides ReadOnly Property LicenseKey() As String
         Get
            Return m_Key
         End Get
      End Property

      ''' <summary>
      ''' Get the product informaton 
      ''' </summary>
      Public ReadOnly Property ProductInfo() As String
         Get
            Return m_ProductInfo
         End Get
      End Property

      ''' <summary>
      ''' Get the product serial number
      ''' </summary>
      Public ReadOnly Property SerialNo() As Integer
         Get
            Return m_SerialNo
         End Get
      End Property

      '-----------------------------------------------------------------------
      ' METHODS
      '-----------------------------------------------------------------------

      ''' <summary>
      ''' Dispose of the license
      ''' </summary>
      Public NotOverridable Overrides Sub Dispose()
         ' Sealed so that subclasses extend cleanup through Dispose(Boolean) instead. The
         ' finalizer is suppressed because disposal has already run.
         Dispose(True)
         GC.SuppressFinalize(Me)
      End Sub

      ''' <summary>
      ''' Serialization constructor
      ''' </summary>
      Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
         ' Entry names must match those written in GetObjectData. Reading them in a different
         ' order is fine, but a renamed or missing entry makes deserialization throw.
         m_Key = info.GetString("Key")
         m_ProductInfo = info.GetString("ProductInfo")
         m_SerialNo = info.GetInt32("SerialNo")
      End Sub

      ''' <summary>
      ''' Get the data for serialization
      ''' </summary>
      <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
      Protected Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
         ' These names are the contract with the serialization constructor. Rename both together,
         ' or previously serialized licenses will no longer load.
         info.AddValue("Key", m_Key)
         info.AddValue("SerialNo", m_SerialNo)
         info.AddValue("ProductInfo", m_ProductInfo)
      End Sub

      ''' <summary>
      ''' Dispose of this object if it is not currently in use
      ''' </summary>
      Protected Overloads Overridable Sub Dispose(ByVal disposing As Boolean)
      End Sub

    End Class
End Namespace
