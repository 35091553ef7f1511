' Works out which user-defined table types in one SQL Server database changed since their last
' recorded check, and returns either their count or their creation scripts. Both public methods
' test the connection first, then open an SMO server with integrated or SQL login. They walk the
' database's table types and ask get_object_last_check_date for each type's stored date. A type
' qualifies when the lookup returns -2 or when its DateLastModified is strictly later than the
' stored date. Any exception is written to the message log through log_database_connection_error,
' and the method returns -1.
Imports SQLServer.SourceControl

Class TableTypeScriptExporter

    ''' <summary>
    ''' Application path handed to the connection tester, the source-control data access and the
    ''' message log repository. The constructor sets it.
    ''' </summary>
    Private ap_path As String = ""

    Public Sub New(ap_path As String)
        Me.ap_path = ap_path
    End Sub

#Region "Get SQL Server Objects"

    ''' <summary>
    ''' Counts qualifying table types without scripting them. It returns the count and also writes
    ''' it to success_count. For example, with three types where one lookup gives -2, one type was
    ''' modified after its stored date and one was not, both the return value and success_count are
    ''' 2. On any failure it returns -1 and leaves success_count unchanged.
    ''' </summary>
    Friend Function ScriptModifiedTableTypes(ByVal cnc As Structures.DatabaseConnectionStructure, ByRef success_count As Integer) As Integer

        Dim success As Integer = 0
        Dim svr As Microsoft.SqlServer.Management.Smo.Server
        Dim scripter As New Microsoft.SqlServer.Management.Smo.Scripter()
        Dim dbtables_last_modified_date As DateTime
        Dim dbtables_scripted_count As Integer = 0
        Dim sql_server_instance_name As String = ""
        Dim authentication_type_selected As Char

        Dim local_sql_script_archive_path As String = ""

        Dim cm = New ServerConnectionTester(Me.ap_path)
        Try

            ' A negative test result ends the call before any SMO server object is created.
            If cm.TestConnection(cnc) < 0 Then

                Return -1

            Else

                ' Instance name is the server, a resolved separator string and the instance name
                ' joined together.
                sql_server_instance_name = cnc.SERVER & StringResolver.GetString(12097) + cnc.SQL_SERVER_INSTANCE

                authentication_type_selected = cnc.WINDOWS_AUTHENTICATION

                Dim database_connection_key As Integer = cnc.KEY


                ' When the connection's authentication flag differs from the resolved character,
                ' Windows integrated login is used. When it matches, SQL login uses the stored
                ' user ID and password.
                If Not authentication_type_selected.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                    svr = New Microsoft.SqlServer.Management.Smo.Server(sql_server_instance_name)
                    svr.ConnectionContext.LoginSecure = True
                Else
                    svr = New Microsoft.SqlServer.Management.Smo.Server(sql_server_instance_name)
                    svr.ConnectionContext.LoginSecure = False
                    svr.ConnectionContext.Login = cnc.USER_ID
                    svr.ConnectionContext.Password = cnc.PASSWORD
                End If


                scripter = New Microsoft.SqlServer.Management.Smo.Scripter(svr)

                With scripter.Options
                    .Indexes = True
                    .WithDependencies = True
                    .DriAllConstraints = True
                    .ScriptDrops = False
                End With


                Dim dbtables As Microsoft.SqlServer.Management.Smo.UserDefinedTableTypeCollection
                dbtables = scripter.Server.Databases(cnc.DATABASE).UserDefinedTableTypes

                Dim dbtable As Microsoft.SqlServer.Management.Smo.UserDefinedTableType


                For Each dbtable In dbtables


                    ' A -1 from the lookup aborts the whole enumeration, so one failed lookup
                    ' discards the count gathered so far.
                    success = Me.get_object_last_check_date(database_connection_key, dbtable.Name, dbtables_last_modified_date)

                    If success = -1 Then

                        Return -1

                    Else

                        ' The comparison is strict, so a type whose modification date equals the
                        ' stored date is skipped.
                        If (success = -2) Or (DateTime.Compare(dbtable.DateLastModified, dbtables_last_modified_date) > 0) Then

                            dbtables_scripted_count += 1


                        End If
                    End If


                Next


                success_count = dbtables_scripted_count

                Return dbtables_scripted_count


            End If


        Catch ex As Exception

            ' Catches failures from connecting, enumerating the database and looking up dates.
            ' This method returns -1 whatever the logging call returns.
            Me.log_database_connection_error(cnc.KEY, StringResolver.GetString(17747), StringResolver.GetString(89821), StringResolver.GetString(89754), StringResolver.GetString(89776), ex.Message, ex.StackTrace)

            Return -1

        End Try


    End Function

    ''' <summary>
    ''' Builds one script record per qualifying table type into a new list. The list is assigned to
    ''' dbtable_definitions only after every type has been processed, so on -1 the caller's list is
    ''' left as it was. Returns 0 on success.
    ''' </summary>
    Friend Function GetTableTypeScripts(ByVal cnc As Structures.DatabaseConnectionStructure, ByRef dbtable_definitions As ArrayList) As Integer
        Dim success As Integer = 0
        Dim svr As Microsoft.SqlServer.Management.Smo.Server
        Dim scripter As New Microsoft.SqlServer.Management.Smo.Scripter()
        Dim dbtables_last_modified_date As DateTime
        Dim dbtables_scripted_count As Integer = 0
        Dim sql_server_instance_name As String = ""
        Dim authentication_type_selected As Char
        Dim dbtable_definitions_arraylist As New ArrayList()
        Dim tmp_dbtable_script As String = ""

        Dim local_sql_script_archive_path As String = ""
        Dim sysdate As New Text.StringBuilder

        Dim cm = New ServerConnectionTester(Me.ap_path)
        Try

            If cm.TestConnection(cnc) < 0 Then

                Return -1

            Else

                sql_server_instance_name = cnc.SERVER & StringResolver.GetString(12097) + cnc.SQL_SERVER_INSTANCE

                Dim database_connection_key As Integer = cnc.KEY


                authentication_type_selected = cnc.WINDOWS_AUTHENTICATION


                If Not authentication_type_selected.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                    svr = New Microsoft.SqlServer.Management.Smo.Server(sql_server_instance_name)
                    svr.ConnectionContext.LoginSecure = True
                Else
                    svr = New Microsoft.SqlServer.Management.Smo.Server(sql_server_instance_name)
                    svr.ConnectionContext.LoginSecure = False
                    svr.ConnectionContext.Login = cnc.USER_ID
                    svr.ConnectionContext.Password = cnc.PASSWORD
                End If


                scripter = New Microsoft.SqlServer.Management.Smo.Scripter(svr)

                ' With dependencies, indexes and constraints switched off, each script holds only
                ' the type's own definition.
                With scripter.Options
                    .Indexes = False
                    .WithDependencies = False
                    .DriAllConstraints = False
                    .ScriptDrops = False
                End With


                Dim dbtables As Microsoft.SqlServer.Management.Smo.UserDefinedTableTypeCollection
                dbtables = scripter.Server.Databases(cnc.DATABASE).UserDefinedTableTypes

                Dim dbtable As Microsoft.SqlServer.Management.Smo.UserDefinedTableType


                For Each dbtable In dbtables

                    Dim dbtable_definition As New System.Collections.Specialized.StringCollection
                    ' Every type is scripted before its date is checked, including types that are
                    ' later skipped.
                    dbtable_definition = scripter.Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {dbtable.Urn})

                    ' The builder is shared across loop iterations. Without clearing it, each
                    ' script would also carry the text of earlier types.
                    sysdate.Clear()

                    For Each dbtp As String In dbtable_definition
                        ' Script lines are joined with single spaces. For example, lines "A" and
                        ' "B" become "A B ", and the trailing space is trimmed when the record is
                        ' built.
                        sysdate.Append(dbtp + Space(1))

                    Next


                    success = Me.get_object_last_check_date(database_connection_key, dbtable.Name, dbtables_last_modified_date)

                    If success = -1 Then


                        Return -1

                    Else

                        ' Same rule as in ScriptModifiedTableTypes: -2 or a strictly later
                        ' modification date qualifies the type.
                        If (success = -2) Or (DateTime.Compare(dbtable.DateLastModified, dbtables_last_modified_date) > 0) Then

                            Dim sql_script_definition As New Structures.SMO.SqlScriptStructure

                            With sql_script_definition

                                .SQL_SCHEMA_NAME = dbtable.Schema.ToString().Trim()
                                .SQL_MODULE_NAME = dbtable.Name.ToString().Trim()
                                ' The module type is a resolved string, the same for every table
                                ' type record.
                                .SQL_MODULE_TYPE = StringResolver.GetString(89676)
                                .SQL_SCRIPT = sysdate.ToString.Trim()

                            End With

                            dbtable_definitions_arraylist.Add(sql_script_definition)

                        End If
                    End If


                Next
                dbtable_definitions = dbtable_definitions_arraylist

                Return 0


            End If


        Catch ex As Exception

            Me.log_database_connection_error(cnc.KEY, StringResolver.GetString(17747), StringResolver.GetString(89664), StringResolver.GetString(89754), StringResolver.GetString(89620), ex.Message, ex.StackTrace)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Reads the stored date for an object by connection key and name through
    ''' SourceControlDataAccess. The date comes back in object_last_updated_date, and the status
    ''' code is passed through as returned: -1 aborts the callers, and -2 makes them treat the
    ''' object as changed.
    ''' </summary>
    Private Function get_object_last_check_date(ByVal sql_server_instance_connection_key As Integer, ByVal object_name As String, ByRef object_last_updated_date As DateTime) As Integer

        Dim data_access As New SourceControlDataAccess(StringResolver.GetString(19666), Me.ap_path)

        Return data_access.GetCreatedTime(sql_server_instance_connection_key, object_name, object_last_updated_date)
    End Function


#End Region

#Region "Log Exception"


    ''' <summary>
    ''' Packs the error details into a message log record and inserts it. Returns 0 when the insert
    ''' reports success and -1 otherwise.
    ''' </summary>
    Private Function log_database_connection_error(ByVal DATABASE_CONNECTION_KEY As Integer, ByVal MESSAGE_TYPE_CODE As String, ByVal GENERIC_MESSAGE As String, ByVal MODULE_NAME As String, ByVal MODULE_METHOD As String, ByVal ERROR_EXCEPTION_MESSAGE As String, ByVal ERROR_EXCEPTION_STACK_TRACE As String) As Integer

        Dim ml As New MessageLogRepository2(Me.ap_path)
        Dim s As New Structures.MessageLog.MessageLogStruct

        With s
            .DATABASE_CONNECTION_KEY = DATABASE_CONNECTION_KEY
            .MODULE_NAME = MODULE_NAME
            .MODULE_METHOD = MODULE_METHOD
            .MESSAGE_TYPE_CODE = MESSAGE_TYPE_CODE
            .GENERIC_MESSAGE = GENERIC_MESSAGE
            .ERROR_EXCEPTION_MESSAGE = ERROR_EXCEPTION_MESSAGE
            .ERROR_EXCEPTION_STACK_TRACE = ERROR_EXCEPTION_STACK_TRACE
        End With

        If ml.InsertMessage(s) Then
            Return 0
        Else
            Return -1
        End If

    End Function


#End Region
End Class
