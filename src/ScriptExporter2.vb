' Scripts the XML schema collections of one SQL Server database through SMO and keeps only those
' changed since their last recorded refresh. Both public methods follow the same sequence: test
' the connection, build an SMO server with either SQL or integrated login, configure a scripter,
' then walk the database's XML schema collections and ask the metadata store for each one's last
' finished time. ExportScriptsCount only counts the collections that qualify, while ExportScripts
' also returns their scripts as SqlScriptStructure items. The constructor's connection string is
' shared by the connection tester, the metadata lookup and the error log, and failures are logged
' and reported as -1.
Imports SQLServer.SourceControl.Structures

Friend Class ScriptExporter2

#Region "Global Variables"
    ''' <summary>
    ''' Connection string handed to the connection tester, the metadata lookup and the message log;
    ''' the SMO server itself is reached through the fields of the connection structure instead.
    ''' </summary>
    Private pv_connection_string_ As String = ""

#End Region

#Region "Constructors"

    Public Sub New(connection_string As String)
        pv_connection_string_ = connection_string
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns how many XML schema collections would be exported and copies the same number into
    ''' p_number_of_scripts_; on any failure it returns -1 and leaves p_number_of_scripts_
    ''' unchanged. For example, three collections where one has no metadata entry, one was modified
    ''' after its finished time and one was not gives 2.
    ''' </summary>
    Friend Function ExportScriptsCount(ByVal p_connection_ As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef p_number_of_scripts_ As Integer) As Integer
        Dim wal_SQLServerConnectionSettings As ServerConnectionTester
        Dim wal_SMOServerObject As Microsoft.SqlServer.Management.Smo.Server
        Dim wal_SMOScripterObject As Microsoft.SqlServer.Management.Smo.Scripter

        Dim wal_SMOXMLSchemaCollectionObjectCollection As Microsoft.SqlServer.Management.Smo.XmlSchemaCollectionCollection

        Dim wal_op_result As Integer = 0
        Dim wal_counter_newer_Than_last_refresh_ As Integer = 0
        Dim wal_database_key As Integer = 0
        Dim wal_windows_auth As Char
        Dim wal_SchemaObjectName As String = ""
        Dim wal_date_last_refresh_datetime_ As Date = New Date

        wal_SQLServerConnectionSettings = New ServerConnectionTester(pv_connection_string_)
        wal_SMOScripterObject = New Microsoft.SqlServer.Management.Smo.Scripter

        Try
            ' A negative result from the tester stops the work before any SMO object is connected.
            If wal_SQLServerConnectionSettings.TestConnection(p_connection_) < 0 Then
                Return -1
            Else

                ' The SMO server name is the server and the instance joined by a separator taken
                ' from the resources.
                wal_SchemaObjectName = p_connection_.SERVER & My.Resources.MESSAGE_STRING_000006 & p_connection_.SQL_SERVER_INSTANCE

                wal_database_key = p_connection_.KEY

                wal_SMOServerObject = New Microsoft.SqlServer.Management.Smo.Server(wal_SchemaObjectName)

                wal_windows_auth = p_connection_.WINDOWS_AUTHENTICATION

                ' When the flag matches the resource character, SQL Server login with the stored
                ' user and password is used; any other value falls back to integrated Windows
                ' security.
                If wal_windows_auth.Equals(Convert.ToChar(My.Resources.Literal_String_0000017)) Then
                    wal_SMOServerObject.ConnectionContext.LoginSecure = False
                    wal_SMOServerObject.ConnectionContext.Login = p_connection_.USER_ID
                    wal_SMOServerObject.ConnectionContext.Password = p_connection_.PASSWORD
                Else
                    wal_SMOServerObject.ConnectionContext.LoginSecure = True
                End If

                wal_SMOScripterObject = New Microsoft.SqlServer.Management.Smo.Scripter(wal_SMOServerObject)
                With wal_SMOScripterObject

                    .Options.ScriptDrops = False
                    .Options.WithDependencies = False
                    .Options.Indexes = False
                    .Options.DriAllConstraints = False

                    ' Only the database named in the connection structure is inspected; any
                    ' exception raised while reaching or enumerating it ends in the catch block,
                    ' which logs it and returns -1.
                    wal_SMOXMLSchemaCollectionObjectCollection = wal_SMOScripterObject.Server.Databases(p_connection_.DATABASE).XmlSchemaCollections

                    For Each wal_SMOXMLSchemaObject As Microsoft.SqlServer.Management.Smo.XmlSchemaCollection In wal_SMOXMLSchemaCollectionObjectCollection
                        ' The lookup fills wal_date_last_refresh_datetime_ by reference; a -1
                        ' aborts the whole count rather than skipping this one object.
                        wal_op_result = LoadSQLObjectDateLastModified(wal_database_key, wal_SMOXMLSchemaObject.Name, wal_date_last_refresh_datetime_)
                        If wal_op_result = -1 Then
                            Return -1
                        End If

                        ' A missing metadata entry (-2) or a modification strictly later than the
                        ' stored time is counted; equal timestamps are not.
                        If wal_op_result = -2 Or wal_SMOXMLSchemaObject.DateLastModified > wal_date_last_refresh_datetime_ Then
                            wal_counter_newer_Than_last_refresh_ += 1
                        End If
                    Next

                End With

                p_number_of_scripts_ = wal_counter_newer_Than_last_refresh_

                Return wal_counter_newer_Than_last_refresh_
            End If

        Catch wal_ex_ As Exception
            ' Logs with the database key and this method's resource identifiers before signalling
            ' failure to the caller.
            InsertError(p_connection_.KEY, My.Resources.MESSAGE_STRING_000001, My.Resources.MESSAGE_LOG_GENERIC_000012, My.Resources.CLASS_NAME_000003, My.Resources.MESSAGE_LOG_METHOD_000012, wal_ex_.Message, wal_ex_.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds SqlScriptStructure entries for changed XML schema collections, hands them back
    ''' through p_SMOScriptableObjectCollection_ and returns 0. The caller's list is replaced only
    ''' on success, and it becomes an empty ArrayList when nothing changed; connection, lookup or
    ''' unexpected failures return -1.
    ''' </summary>
    Friend Function ExportScripts(ByVal p_connection_ As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef p_SMOScriptableObjectCollection_ As ArrayList) As Integer

        Dim wal_SQLServerConnectionSettings As ServerConnectionTester
        Dim wal_SMOServerObject As Microsoft.SqlServer.Management.Smo.Server

        Dim wal_SMOScripterObject As Microsoft.SqlServer.Management.Smo.Scripter

        Dim wal_date_last_refresh_datetime_ As Date = Nothing
        ' A fresh list for each call, so results never pile up across calls.
        Dim wal_SMOSqlScriptObjectCollection As New ArrayList
        Dim wal_SMOSqlScriptObject As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure

        Dim wal_SMOSqlScriptInitialCollection As System.Collections.Specialized.StringCollection
        ' Reused for every collection and cleared before each script is assembled.
        Dim wal_script As New System.Text.StringBuilder

        Dim wal_SMOXMLSchemaCollectionObjectCollection As Microsoft.SqlServer.Management.Smo.XmlSchemaCollectionCollection

        Dim wal_database_key As Integer
        Dim wal_op_result As Integer

        Dim wal_windows_auth As Char
        Dim wal_SchemaObjectName As String = ""

        wal_SQLServerConnectionSettings = New ServerConnectionTester(pv_connection_string_)
        wal_SMOScripterObject = New Microsoft.SqlServer.Management.Smo.Scripter

        Try

            If wal_SQLServerConnectionSettings.TestConnection(p_connection_) < 0 Then
                Return -1
            Else

                wal_SchemaObjectName = p_connection_.SERVER & My.Resources.MESSAGE_STRING_000006 & p_connection_.SQL_SERVER_INSTANCE

                wal_database_key = p_connection_.KEY

                wal_SMOServerObject = New Microsoft.SqlServer.Management.Smo.Server(wal_SchemaObjectName)

                wal_windows_auth = p_connection_.WINDOWS_AUTHENTICATION

                ' Same login selection as in ExportScriptsCount.
                If wal_windows_auth.Equals(Convert.ToChar(My.Resources.Literal_String_0000017)) Then
                    wal_SMOServerObject.ConnectionContext.LoginSecure = False
                    wal_SMOServerObject.ConnectionContext.Login = p_connection_.USER_ID
                    wal_SMOServerObject.ConnectionContext.Password = p_connection_.PASSWORD
                Else
                    wal_SMOServerObject.ConnectionContext.LoginSecure = True
                End If

                wal_SMOScripterObject = New Microsoft.SqlServer.Management.Smo.Scripter(wal_SMOServerObject)
                With wal_SMOScripterObject

                    ' Drops, dependencies, indexes and constraints are switched off, so each
                    ' script holds only the collection's own definition.
                    .Options.ScriptDrops = False
                    .Options.WithDependencies = False
                    .Options.Indexes = False
                    .Options.DriAllConstraints = False

                    wal_SMOXMLSchemaCollectionObjectCollection = wal_SMOScripterObject.Server.Databases(p_connection_.DATABASE).XmlSchemaCollections
                    For Each wal_SMOXMLSchemaObject As Microsoft.SqlServer.Management.Smo.XmlSchemaCollection In wal_SMOXMLSchemaCollectionObjectCollection

                        'XML Schema Collection Object script
                        wal_SMOSqlScriptInitialCollection = New System.Collections.Specialized.StringCollection
                        ' Scripts a single object by its Urn; the returned StringCollection can
                        ' hold one or more script strings.
                        wal_SMOSqlScriptInitialCollection = .Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {wal_SMOXMLSchemaObject.Urn})
                        wal_script.Clear()
                        For Each wal_script_line As String In wal_SMOSqlScriptInitialCollection
                            ' Strings are joined with one space and the trailing space is trimmed
                            ' later, so two strings "A" and "B" become "A B".
                            wal_script.Append(wal_script_line & Space(1))
                        Next

                        'Obtains SQL objects that have been modified after 'wal_date_last_refresh_datetime_'
                        wal_op_result = LoadSQLObjectDateLastModified(wal_database_key, wal_SMOXMLSchemaObject.Name, wal_date_last_refresh_datetime_)
                        ' A -1 discards everything gathered so far, because the list is only
                        ' assigned on success; the script above is built before this check, so
                        ' every collection is scripted even when it is then skipped.
                        If wal_op_result = -1 Then
                            Return -1
                        End If

                        'SQL Objects with no entries in _METADATA are considered new and are, therefore, treated as if they were modified after last refresh date time
                        If wal_op_result = -2 Or wal_SMOXMLSchemaObject.DateLastModified > wal_date_last_refresh_datetime_ Then
                            wal_SMOSqlScriptObject = New SQLServer.SourceControl.Structures.SMO.SqlScriptStructure

                            wal_SMOSqlScriptObject.SQL_SCHEMA_NAME = wal_SMOXMLSchemaObject.Schema.ToString.Trim
                            wal_SMOSqlScriptObject.SQL_MODULE_NAME = wal_SMOXMLSchemaObject.Name.ToString.Trim
                            ' The module type comes from a fixed resource value, the same for
                            ' every entry this method produces.
                            wal_SMOSqlScriptObject.SQL_MODULE_TYPE = My.Resources.MESSAGE_STRING_000064
                            ' ToString yields a separate string, so clearing the builder on the
                            ' next pass leaves this entry intact.
                            wal_SMOSqlScriptObject.SQL_SCRIPT = wal_script.ToString.Trim
                            wal_SMOSqlScriptObjectCollection.Add(wal_SMOSqlScriptObject)
                        End If

                    Next

                End With

                ' Assigning the ByRef parameter here is what publishes the results; earlier
                ' returns leave the caller's reference as it was.
                p_SMOScriptableObjectCollection_ = wal_SMOSqlScriptObjectCollection

                Return 0

            End If

        Catch wal_ex_ As Exception
            InsertError(p_connection_.KEY, My.Resources.MESSAGE_STRING_000001, My.Resources.MESSAGE_LOG_GENERIC_000013, My.Resources.CLASS_NAME_000003, My.Resources.MESSAGE_LOG_METHOD_000013, wal_ex_.Message, wal_ex_.StackTrace)
            Return -1
        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Creates a data-access object for each call and returns its GetFinishedTime code unchanged,
    ''' with the date coming back through p_date_last_refresh_datetime_. Callers treat -1 as failure
    ''' and -2 as a missing metadata entry.
    ''' </summary>
    Private Function LoadSQLObjectDateLastModified(ByVal p_database_key_ As Integer, _
                                           ByVal p_sql_module_name_ As String, _
                                           ByRef p_date_last_refresh_datetime_ As Date) As Integer
        Dim wal_metadata As New SourceControlDataAccess(My.Resources.CLASS_NAME_000004, pv_connection_string_)
        Return wal_metadata.GetFinishedTime(p_database_key_, p_sql_module_name_, p_date_last_refresh_datetime_)

    End Function

    ''' <summary>
    ''' Writes one message-log row built from the arguments through a new repository; it returns 0
    ''' when InsertMessage reports success and -1 otherwise. Both callers return -1 whatever this
    ''' returns.
    ''' </summary>
    Private Function InsertError(ByVal p_database_connection_key_ As Integer, _
                             ByVal p_message_type_code_ As String, _
                             ByVal p_generic_message_ As String, _
                             ByVal p_module_name_ As String, _
                             ByVal p_method_name_ As String, _
                             ByVal p_exception_message_ As String, _
                             ByVal p_exception_stacktrace_ As String) As Integer

        Dim wal_message_log As New MessageLogRepository2(pv_connection_string_)
        Dim wal_error As New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        With wal_error
            .DATABASE_CONNECTION_KEY = p_database_connection_key_
            .MESSAGE_TYPE_CODE = p_message_type_code_
            .GENERIC_MESSAGE = p_generic_message_
            .MODULE_NAME = p_module_name_
            .MODULE_METHOD = p_method_name_
            .ERROR_EXCEPTION_MESSAGE = p_exception_message_
            .ERROR_EXCEPTION_STACK_TRACE = p_exception_stacktrace_
            If wal_message_log.InsertMessage(wal_error) Then
                Return 0
            End If

        End With

        Return -1

    End Function

#End Region

End Class
