' Exposes typed settings as properties, each of which reads or writes one CONFIGURATION_SETTING
' entry through AppStateStore. SettingsStore keeps no setting value of its own: every get and
' every set builds a new AppStateStore and calls GetProperty or SetProperty with that property's
' key, so whatever AppStateStore keeps is the only shared state. Getters convert the returned
' Object with CStr, CBool, CInt or CType, and the three Object properties pass it through
' unchanged. A property's name does not always match its key's name, so the key named in the code
' decides which setting is touched.
Imports System
Imports System.Collections
Imports System.Data.SqlServerCe
Imports System.io
Imports SQLServer.SourceControl

Friend Class SettingsStore

    Private oRepositoryConnection As SqlCeConnection
    Private oSqlTransaction As SqlCeTransaction

#Region "Constructors"
    Public Sub New()

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Backed by Setting_Repository_Connection_String; CStr returns Nothing when nothing is stored
    ''' and turns a stored non-string such as 42 into "42".
    ''' </summary>
    Public Property ServerName As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Repository_Connection_String))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Repository_Connection_String, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Integrated_Security; CBool turns Nothing into False and "True" into True,
    ''' but a stored string such as "Y" throws InvalidCastException.
    ''' </summary>
    Public Property UseWindowsAuthentication As Boolean
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CBool(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Integrated_Security))

        End Get
        Set(value As Boolean)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Integrated_Security, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Sql_Server_Instance, not by any database-name key.
    ''' </summary>
    Public Property DatabaseName As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Sql_Server_Instance))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Sql_Server_Instance, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Connection_Timeout; CInt gives 0 for Nothing, rounds a stored Double half
    ''' to even (2.5 becomes 2, 3.5 becomes 4) and throws InvalidCastException on non-numeric text.
    ''' </summary>
    Public Property RetryCount As Integer
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CInt(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Connection_Timeout))

        End Get
        Set(value As Integer)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Connection_Timeout, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Query_Timeout, with the same CInt rules as RetryCount, so a stored "30"
    ''' reads back as 30.
    ''' </summary>
    Public Property TimeoutSeconds As Integer
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CInt(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Query_Timeout))

        End Get
        Set(value As Integer)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Query_Timeout, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Proxy_Server, so writing UserId changes that entry.
    ''' </summary>
    Public Property UserId As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Proxy_Server))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Proxy_Server, value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Database, so reads and writes here touch that entry rather than a password
    ''' key.
    ''' </summary>
    Public Property Password As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_User_ID; CStr returns Nothing when nothing is stored.
    ''' </summary>
    Public Property InstanceName As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_User_ID))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_User_ID, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Password, so writing Comments replaces whatever is stored under that key.
    ''' </summary>
    Public Property Comments As String
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CStr(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Password))

        End Get
        Set(value As String)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Password, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Data_Set_SchemaInformation; the stored object comes back unconverted, so
    ''' the caller must cast it.
    ''' </summary>
    Public Property CustomValue As Object
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Data_Set_SchemaInformation)

        End Get
        Set(value As Object)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Data_Set_SchemaInformation, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Table_Mappings and returned unconverted, like CustomValue.
    ''' </summary>
    Public Property LastValue As Object
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Table_Mappings)

        End Get
        Set(value As Object)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Table_Mappings, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Extra_Value and returned unconverted, so any type stored comes back as it
    ''' was set.
    ''' </summary>
    Public Property ExtraValue As Object
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Extra_Value)

        End Get
        Set(value As Object)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Extra_Value, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Database_Connection; CType returns Nothing when nothing is stored and
    ''' throws InvalidCastException if the stored object is not a SqlCeConnection.
    ''' </summary>
    Public Property Connection As SqlCeConnection
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CType(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database_Connection), SqlCeConnection)

        End Get
        Set(value As SqlCeConnection)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database_Connection, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Database_Connection_Transaction, with the same CType rules as Connection;
    ''' this property does not tie the transaction to the stored connection.
    ''' </summary>
    Public Property Transaction As SqlCeTransaction
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CType(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database_Connection_Transaction), SqlCeTransaction)

        End Get
        Set(value As SqlCeTransaction)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Database_Connection_Transaction, value)

        End Set
    End Property
    ''' <summary>
    ''' Backed by Setting_Project_Database_Connections; the getter returns Nothing when nothing is
    ''' stored and throws InvalidCastException for any stored object that is not a Hashtable.
    ''' </summary>
    Public Property Options As Hashtable
        Get
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            Return CType(lobjSettingsClass.GetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Project_Database_Connections), Hashtable)

        End Get
        Set(value As Hashtable)
            Dim lobjSettingsClass As AppStateStore

            lobjSettingsClass = New AppStateStore()

            lobjSettingsClass.SetProperty(Enumerations.CONFIGURATION_SETTING.Setting_Project_Database_Connections, value)

        End Set
    End Property
#End Region

End Class
