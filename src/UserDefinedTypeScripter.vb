' Reads the user-defined data types of one SQL Server database through SMO and compares each one
' against the record kept in the source-control store, either to count how many differ or to build
' scripts for those that differ. Both entry points follow the same order: test the connection,
' build an SMO Server from the connection structure, choose Windows or SQL login, walk the
' database's UserDefinedDataTypes, and ask a CompareModuleInfo overload for the stored state of
' each type by name. The class's own connection string only reaches the helper objects for
' testing, lookup and logging, while the target server comes from the structure's fields. Any
' exception is written to the message log and becomes a -1 result.
Imports Microsoft.SqlServer.Management.Smo

Friend Class UserDefinedTypeScripter

    ''' <summary>
    ''' Connection string passed to every helper object (ServerConnectionTester,
    ''' SourceControlDataAccess, MessageLogRepository2); it is never used to open the SMO server
    ''' itself.
    ''' </summary>
    Private _connString As String = ""

#Region "Constructors"
    Public Sub New(ByVal ConnectionString As String)
        Me._connString = ConnectionString
    End Sub
#End Region

#Region "Internal Functions"

    ''' <summary>
    ''' Returns the number of types that are new or whose system type or length differs from the
    ''' stored record, also copied into UserDefinedDataTypeCount, or -1 on a failed connection test,
    ''' lookup error or exception. The ByRef count is only written on success.
    ''' </summary>
    Friend Function CountChangedDataTypes(ByVal DatabaseConnectionStructureData As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef UserDefinedDataTypeCount As Integer) As Integer

        Dim Server As Microsoft.SqlServer.Management.Smo.Server
        Dim Scripter As Microsoft.SqlServer.Management.Smo.Scripter
        Dim WindowsAuthentication As Char
        Dim UserDefinedDataTypeSystemTypeOld As String
        Dim UserDefinedDataTypeLengthOld As Integer
        Dim ModuleCount As Integer
        Dim I As Integer
        Dim CompareResult As Integer
        Dim BoolIsModuleDifferent As Boolean
        Dim ConnString As String
        Dim UserDefinedDataTypeCollection As UserDefinedDataTypeCollection
        Dim UserDefinedDataTypeData As UserDefinedDataType
        Dim DatabaseData As ServerConnectionTester

        'Initialize Variable Space
        UserDefinedDataTypeSystemTypeOld = ""
        UserDefinedDataTypeLengthOld = 0
        ModuleCount = 0
        I = 0
        CompareResult = 0
        BoolIsModuleDifferent = False
        ConnString = ""
        Server = Nothing
        DatabaseData = New ServerConnectionTester(Me._connString)
        Scripter = New Microsoft.SqlServer.Management.Smo.Scripter()

        Try

            ' Checked before any SMO object touches the server, so an unreachable target returns
            ' -1 without logging.
            If DatabaseData.TestConnection(DatabaseConnectionStructureData) < 0 Then
                Return -1
            End If

            ' The SMO Server name is the server and instance joined by the resource delimiter, so
            ' an empty instance still leaves the delimiter in the name.
            ConnString = DatabaseConnectionStructureData.SERVER + Global.My.Resources.CommonStructureValues.DELIMITER_SERVER_DATABASE_INSTANCE + DatabaseConnectionStructureData.SQL_SERVER_INSTANCE

            'Initialize Local Variable Space and Retrieve Database Connections
            Server = New Microsoft.SqlServer.Management.Smo.Server(ConnString)
            ' The database connection key is the lookup key passed to every CompareModuleInfo
            ' call.
            ModuleCount = DatabaseConnectionStructureData.KEY
            WindowsAuthentication = DatabaseConnectionStructureData.WINDOWS_AUTHENTICATION

            'Server Login Setup
            If WindowsAuthentication.Equals(Convert.ToChar(Global.My.Resources.CommonStructureValues.BOOLEAN_TRUE)) Then
                ' Taken only when the flag equals the single character of BOOLEAN_TRUE;
                ' Convert.ToChar throws if that resource is not exactly one character, which ends
                ' in the Catch.
                Server.ConnectionContext.LoginSecure = True
            Else

                Server.ConnectionContext.LoginSecure = False
                Server.ConnectionContext.Login = DatabaseConnectionStructureData.USER_ID
                Server.ConnectionContext.Password = DatabaseConnectionStructureData.PASSWORD

            End If

            ' The Scripter is rebuilt around the configured Server; its options are set, but this
            ' method never calls Script, so they do not affect the count.
            Scripter = New Microsoft.SqlServer.Management.Smo.Scripter(Server)

            With Scripter
                .Options.ScriptDrops = False
                .Options.Indexes = True
                .Options.DriAllConstraints = True
                .Options.WithDependencies = True
            End With

            ' Indexing Databases by name gives Nothing for an unknown database, and the following
            ' UserDefinedDataTypes access then throws into the Catch.
            UserDefinedDataTypeCollection = Scripter.Server.Databases(DatabaseConnectionStructureData.DATABASE).UserDefinedDataTypes

            ' The stored system type and length are passed ByRef and compared below as the
            ' recorded values for the current type.
            For Each UserDefinedDataTypeData In UserDefinedDataTypeCollection

                'Initialize
                BoolIsModuleDifferent = False

                'Compare
                CompareResult = CompareModuleInfo(ModuleCount, UserDefinedDataTypeData.Name, UserDefinedDataTypeLengthOld, UserDefinedDataTypeSystemTypeOld)

                'Base Case Error
                If CompareResult = -1 Then
                    ' A lookup error aborts the whole count, so types already counted are
                    ' discarded.
                    Return -1
                End If

                'Data Type is new
                If CompareResult = -2 Then
                    ' A type with no stored record counts once, and the flag skips the system type
                    ' and length checks.
                    BoolIsModuleDifferent = True
                    I = I + 1
                End If

                'System data type has changed
                If BoolIsModuleDifferent Then
                Else
                    If UserDefinedDataTypeData.SystemType.Equals(UserDefinedDataTypeSystemTypeOld) Then
                    Else
                        BoolIsModuleDifferent = True
                        I = I + 1
                    End If

                End If

                'Length has changed
                If BoolIsModuleDifferent Then
                Else
                    If UserDefinedDataTypeData.Length = UserDefinedDataTypeLengthOld Then
                    Else
                        BoolIsModuleDifferent = True
                        I = I + 1
                    End If
                End If

            Next

            UserDefinedDataTypeCount = I

            Return I

        Catch Ex As Exception
            ' The connection key, not a type code, goes first because the logger stores that
            ' argument as DATABASE_CONNECTION_KEY; the log result is ignored and the method still
            ' returns -1.
            Call SqlModuleMessageLogData(DatabaseConnectionStructureData.KEY, Global.My.Resources.CommonConstants.MESSAGE_TYPE_CODE_ERROR, Global.My.Resources.CommonConstants.APPLICATION_NAME, Global.My.Resources.CommonConstants.CLASS_NAME_MODULE, Global.My.Resources.CommonConstants.FUNCTION_NAME_MODULE_READ, Ex.Message, Ex.StackTrace)

            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Scripts each type and returns 0 with UserDefinedDataTypeList set to only the new or changed
    ''' types, or -1 with the list left untouched.
    ''' </summary>
    Friend Function ScriptDataTypes(ByVal DatabaseConnectionStructureData As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef UserDefinedDataTypeList As ArrayList) As Integer

        Dim Server As Microsoft.SqlServer.Management.Smo.Server
        Dim Scripter As Microsoft.SqlServer.Management.Smo.Scripter
        Dim WindowsAuthentication As Char
        Dim UserDefinedDataTypeScript As String
        Dim ModuleCount As Integer
        Dim CompareResult As Integer
        Dim ConnString As String
        Dim UserDefinedDataTypeCollection As UserDefinedDataTypeCollection
        Dim UserDefinedDataTypeData As UserDefinedDataType
        Dim DatabaseData As ServerConnectionTester
        Dim StringCollection As System.Collections.Specialized.StringCollection
        Dim StringLine As String
        Dim SqlScriptData As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure
        Dim UserDefinedDataTypeScriptBuilder As System.Text.StringBuilder
        Dim ScriptDataList As ArrayList

        'Initialize Variable Space
        UserDefinedDataTypeScript = ""
        ModuleCount = 0
        CompareResult = 0
        ConnString = ""
        Server = Nothing
        ScriptDataList = New ArrayList()
        UserDefinedDataTypeScriptBuilder = New Text.StringBuilder()
        DatabaseData = New ServerConnectionTester(Me._connString)
        Scripter = New Microsoft.SqlServer.Management.Smo.Scripter()

        Try

            If DatabaseData.TestConnection(DatabaseConnectionStructureData) < 0 Then
                Return -1
            End If

            ConnString = DatabaseConnectionStructureData.SERVER + Global.My.Resources.CommonStructureValues.DELIMITER_SERVER_DATABASE_INSTANCE + DatabaseConnectionStructureData.SQL_SERVER_INSTANCE

            'Initialize Local Variable Space and Retrieve Database Connections
            Server = New Microsoft.SqlServer.Management.Smo.Server(ConnString)
            ModuleCount = DatabaseConnectionStructureData.KEY
            WindowsAuthentication = DatabaseConnectionStructureData.WINDOWS_AUTHENTICATION

            'Server Login Setup
            If WindowsAuthentication.Equals(Convert.ToChar(Global.My.Resources.CommonStructureValues.BOOLEAN_TRUE)) Then
                Server.ConnectionContext.LoginSecure = True
            Else
                Server.ConnectionContext.LoginSecure = False
                Server.ConnectionContext.Login = DatabaseConnectionStructureData.USER_ID
                Server.ConnectionContext.Password = DatabaseConnectionStructureData.PASSWORD
            End If

            Scripter = New Microsoft.SqlServer.Management.Smo.Scripter(Server)

            ' With dependencies, constraints and indexes off, each generated script holds only the
            ' type's own definition, which keeps the text comparable with the stored script.
            With Scripter
                .Options.Indexes = False
                .Options.ScriptDrops = False
                .Options.DriAllConstraints = False
                .Options.WithDependencies = False
            End With

            UserDefinedDataTypeCollection = Scripter.Server.Databases(DatabaseConnectionStructureData.DATABASE).UserDefinedDataTypes

            For Each UserDefinedDataTypeData In UserDefinedDataTypeCollection

                StringCollection = New System.Collections.Specialized.StringCollection()

                ' Scripting one Urn at a time gives a separate batch of lines for each type.
                StringCollection = Scripter.Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {UserDefinedDataTypeData.Urn})

                ' The shared builder must be cleared here, or each script would carry the previous
                ' types' text.
                UserDefinedDataTypeScriptBuilder.Clear()

                For Each StringLine In StringCollection
                    ' Lines are joined with one space, so the lines "A" and "B" become "A B " and
                    ' then "A B" after the Trim used below.
                    UserDefinedDataTypeScriptBuilder.Append(StringLine + Space(1))
                Next

                'Compare
                CompareResult = CompareModuleInfo(ModuleCount, UserDefinedDataTypeData.Name, UserDefinedDataTypeScript)

                'Base Case: Error
                If CompareResult = -1 Then
                    Return -1
                End If

                ' Both sides are trimmed before comparing, so only leading or trailing whitespace
                ' differences count as unchanged. A new type (-2) is always included.
                If CompareResult = -2 Or Not UserDefinedDataTypeScriptBuilder.ToString().Trim().Equals(UserDefinedDataTypeScript.Trim()) Then

                    SqlScriptData = New SQLServer.SourceControl.Structures.SMO.SqlScriptStructure()

                    With SqlScriptData
                        ' The stored script and its length are both taken from the same trimmed
                        ' text, so SQL_SCRIPT_LENGTH matches SQL_SCRIPT.
                        .SQL_SCRIPT = UserDefinedDataTypeScriptBuilder.ToString().Trim()
                        .SQL_MODULE_NAME = UserDefinedDataTypeData.Name.ToString().Trim()
                        .SQL_SCHEMA_NAME = UserDefinedDataTypeData.Schema.ToString().Trim()
                        .SQL_SCRIPT_LENGTH = UserDefinedDataTypeScriptBuilder.ToString().Trim().Length
                        .SQL_DATA_TYPE = UserDefinedDataTypeData.SystemType
                        .SQL_DATA_TYPE_LENGTH = UserDefinedDataTypeData.Length
                        .SQL_MODULE_TYPE = Global.My.Resources.CommonConstants.MODULE_TYPE_USER_DEFINED_DATA_TYPE
                    End With

                    ScriptDataList.Add(SqlScriptData)

                End If

            Next

            ' Assigned only after the loop finishes, so an error partway through never hands back
            ' a partial list.
            UserDefinedDataTypeList = ScriptDataList

            Return 0

        Catch Ex As Exception
            Call SqlModuleMessageLogData(DatabaseConnectionStructureData.KEY, Global.My.Resources.CommonConstants.MESSAGE_TYPE_CODE_ERROR_SCRIPT, Global.My.Resources.CommonConstants.APPLICATION_NAME, Global.My.Resources.CommonConstants.CLASS_NAME_MODULE_SCRIPT, Global.My.Resources.CommonConstants.FUNCTION_NAME_MODULE_READ, Ex.Message, Ex.StackTrace)

            Return -1
        End Try

    End Function
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Each call builds a new data-access object, so the lookup runs once per type. Its result is
    ''' passed through unchanged; callers treat -1 as an error and -2 as a type with no record.
    ''' </summary>
    Private Function CompareModuleInfo(ByVal ModuleCount As Integer, ByVal UserDefinedDataTypeName As String, ByRef UserDefinedDataTypeLength As Integer, ByRef UserDefinedDataTypeSystemType As String) As Integer

        Dim UserDefinedDataTypeData As SourceControlDataAccess

        UserDefinedDataTypeData = New SourceControlDataAccess(Global.My.Resources.CommonConstants.CLASS_NAME_DATA, Me._connString)
        Return UserDefinedDataTypeData.GetStatusAndCode(ModuleCount, UserDefinedDataTypeName, UserDefinedDataTypeLength, UserDefinedDataTypeSystemType)

    End Function

    ''' <summary>
    ''' The script overload returns the lookup code as it is, and the stored script comes back
    ''' through the ByRef argument.
    ''' </summary>
    Private Function CompareModuleInfo(ByVal ModuleCount As Integer, ByVal UserDefinedDataTypeName As String, ByRef UserDefinedDataTypeScript As String) As Integer

        Dim UserDefinedDataTypeData As SourceControlDataAccess

        UserDefinedDataTypeData = New SourceControlDataAccess(Global.My.Resources.CommonConstants.CLASS_NAME_DATA, Me._connString)
        Return UserDefinedDataTypeData.GetStatusMessage(ModuleCount, UserDefinedDataTypeName, UserDefinedDataTypeScript)

    End Function

    ''' <summary>
    ''' Parameter names do not match their use: callers pass the connection key first, the message
    ''' type code second, the application name as GENERIC_MESSAGE and the class name as MODULE_NAME.
    ''' </summary>
    Private Function SqlModuleMessageLogData(ByVal TYPE_CODE As Integer,
                               ByVal MODULE_TYPE_CODE As String,
                               ByVal GENERIC_MESSAGE As String,
                               ByVal MODULE_NAME As String,
                               ByVal MODULE_METHOD As String,
                               ByVal ERROR_EXCEPTION_MESSAGE As String,
                               ByVal ERROR_EXCEPTION_STACK_TRACE As String) As Integer

        Dim MessageLogData As MessageLogRepository2
        Dim MessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

        MessageLogData = New MessageLogRepository2(Me._connString)
        MessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct()

        With MessageLogStruct

            ' Stores the first argument, the connection key from both callers, so log entries can
            ' be traced to the database that failed.
            .DATABASE_CONNECTION_KEY = TYPE_CODE
            .MODULE_NAME = MODULE_NAME
            .MODULE_METHOD = MODULE_METHOD
            .GENERIC_MESSAGE = GENERIC_MESSAGE
            .ERROR_EXCEPTION_STACK_TRACE = ERROR_EXCEPTION_STACK_TRACE
            .ERROR_EXCEPTION_MESSAGE = ERROR_EXCEPTION_MESSAGE
            .MESSAGE_TYPE_CODE = MODULE_TYPE_CODE

        End With

        ' Returns 0 when the insert succeeds and -1 otherwise; an exception raised while logging
        ' is not caught here and leaves the caller's Catch block.
        If Not MessageLogData.InsertMessage(MessageLogStruct) Then
            Return -1
        Else
            Return 0
        End If

    End Function

#End Region

End Class
