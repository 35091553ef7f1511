Namespace SQLServer.SourceControl.Enumerations

    ''' <summary>
    ''' The entries of the application state that SettingsStore reads and writes through
    ''' AppStateStore; each member is one key.
    ''' </summary>
    Friend Enum CONFIGURATION_SETTING
        Setting_Repository_Connection_String
        Setting_Integrated_Security
        Setting_Sql_Server_Instance
        Setting_Connection_Timeout
        Setting_Query_Timeout
        Setting_Proxy_Server
        Setting_Database
        Setting_User_ID
        Setting_Password
        Setting_Data_Set_SchemaInformation
        Setting_Table_Mappings
        Setting_Extra_Value
        Setting_Database_Connection
        Setting_Database_Connection_Transaction
        Setting_Project_Database_Connections
    End Enum

    ''' <summary>
    ''' Character codes of a connection's WINDOWS_AUTHENTICATION flag ("Y" or "N").
    ''' </summary>
    Friend Enum DatabaseConnectionWindowsOrSQLAuthentication
        WINDOWS_AUTHENTICATION = AscW("Y"c)
        SQL_AUTHENTICATION = AscW("N"c)
    End Enum

    ''' <summary>
    ''' The flag character code of a connection that uses Windows authentication.
    ''' </summary>
    Friend Enum enTrue
        one = AscW("Y"c)
    End Enum

End Namespace
