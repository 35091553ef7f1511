' Counts or scripts the stored procedures of one database whose last-modified time is newer than
' the last sync time recorded for them. Both public functions first test the connection, then open
' an SMO Server with Windows or SQL login and walk the database's stored procedures. For each
' procedure, dg05_DBDataChange reads the recorded time into a Date passed ByRef. Exceptions are
' written to the message log through dg06_LogMessage. Failures are reported as -1, and both
' functions use the connection string given to the constructor for all repository calls.
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Microsoft.SqlServer.Management.Smo
Imports System.Collections.Specialized
Imports Microsoft.SqlServer.Management.Common
Imports System.Text
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures.SMO

Class ProcedureScriptExporter
    ''' <summary>
    ''' Connection string for the source-control repository, not the monitored server; the tester,
    ''' data access and message log objects all get it.
    ''' </summary>
    Private co As String = ""
    ''' <summary>
    ''' Separates server and instance, so server "db1" and instance "main" give the SMO name
    ''' "db1\main".
    ''' </summary>
    Private Const CQ_BACKSLASH As String = "\"
    ' The WINDOWS_AUTHENTICATION flag value of a connection that uses Windows authentication.
    Private Const AUTHENTICATION_TYPE_WINDOWS As String = "Y"
    ''' <summary>
    ''' Module type stamped on every script produced by GetModifiedProcedureScripts.
    ''' </summary>
    Private Const CC_STORED_PROCEDURE As String = "STORED PROCEDURE"
    Private Const CM_SMO_CHANGE_SINCE_SYNC As String = "Counting the stored procedures changed since the last sync failed."
    Private Const CM_SMO_STOREDPROCEDURES As String = "Scripting the changed stored procedures failed."
    ''' <summary>
    ''' Method name recorded in the log; only the scripting function passes it, and the counting
    ''' function logs an empty method name.
    ''' </summary>
    Private Const CM_SMO_OBJECTS As String = "GetModifiedProcedureScripts"
    Private Const CS_DA As String = "ProcedureScriptExporter"
    ' The error message type and the type tag of a repository's database, as the other loggers use.
    Private ReadOnly PROCESS_ERROR As String = StringResolver.GetString(17747)
    ''' <summary>
    ''' Passed as the first argument when creating SourceControlDataAccess for the last-sync lookup.
    ''' </summary>
    Private ReadOnly MESSAGE_LOG_TABLE As String = StringResolver.GetString(19666)
    Sub New(ByVal coConnectionString As String)
        co = coConnectionString
    End Sub
    'This function counts the StoredProcedure Objects that have changed
    'from the last time that they were compared. 
    Friend Function CountModifiedProcedures(ByVal p_diStructure As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef po_iChangeCount As Integer) As Integer
        ' Holds dg05_DBDataChange's result: -1 aborts, -2 counts the procedure as changed whatever
        ' its dates.
        Dim iChangeSinceLastSync As Integer = 0
        Dim siCount As Integer = 0
        Dim iStoredProcedureKEY As Integer = 0
        Dim lkConnectionString As String = ""
        Dim dtDBChangeSinceLastSyncDateTime As New Date
        Dim dcDAO As New ServerConnectionTester(co)
        Dim lkScripters As New Scripter
        Dim coServerOject As Server
        Dim lkType As Char
        Dim lcTempCol As StoredProcedureCollection
        Dim str As StoredProcedure

        Try
            ' A negative test result returns -1 at once, without logging here and without touching
            ' po_iChangeCount.
            Select Case dcDAO.TestConnection(p_diStructure)
                Case Is < 0
                    Return -1
            End Select

            lkConnectionString = p_diStructure.SERVER & CQ_BACKSLASH & p_diStructure.SQL_SERVER_INSTANCE
            iStoredProcedureKEY = p_diStructure.KEY
            coServerOject = New Server(lkConnectionString)
            lkType = p_diStructure.WINDOWS_AUTHENTICATION

            ' Only the exact character "Y" selects integrated security; any other value uses the
            ' stored user ID and password.
            If Not lkType.Equals(Convert.ToChar(AUTHENTICATION_TYPE_WINDOWS)) Then
                coServerOject.ConnectionContext.LoginSecure = False
                coServerOject.ConnectionContext.Login = p_diStructure.USER_ID
                coServerOject.ConnectionContext.Password = p_diStructure.PASSWORD
            Else
                coServerOject.ConnectionContext.LoginSecure = True
            End If
            lkScripters = New Scripter(coServerOject)


            With lkScripters
                ' Setting ScriptDrops to False makes the scripter produce definitions rather than
                ' DROP statements.
                .Options.ScriptDrops = False
                .Options.AllowSystemObjects = False
                Dim dvStoredProcedures = lkScripters.Server.Databases(p_diStructure.DATABASE).StoredProcedures

                lcTempCol = dvStoredProcedures

                For Each str In lcTempCol
                    ' System procedures are skipped, so they are never counted or looked up.
                    If Not str.IsSystemObject Then
                        ' The same Date variable serves every procedure, so its value for this one
                        ' comes only through the ByRef argument of this call.
                        iChangeSinceLastSync = dg05_DBDataChange(iStoredProcedureKEY, str.Name, dtDBChangeSinceLastSyncDateTime)
                        If iChangeSinceLastSync = -1 Then
                            Return -1
                        End If
                        ' The comparison is strict: a procedure modified at 10:05 with a recorded
                        ' time of 10:00 counts, one modified exactly at 10:00 does not.
                        If (iChangeSinceLastSync = -2) Or (str.DateLastModified > dtDBChangeSinceLastSyncDateTime) Then
                            siCount += 1
                        End If
                    End If
                Next
            End With
            ' On success the count is both written to the ByRef argument and returned, so 0 means
            ' nothing changed, not failure.
            po_iChangeCount = siCount
            Return siCount
        Catch ex As Exception
            ' Any exception is logged with the database key and stack trace, and the function
            ' returns -1.
            dg06_LogMessage(p_diStructure.KEY, PROCESS_ERROR, CM_SMO_CHANGE_SINCE_SYNC, CS_DA, "", ex.Message, ex.StackTrace)
            Return -1
        End Try
    End Function

    'This function retrieves the scripts of the SMO StoredProcedure Objects that have changed
    Friend Function GetModifiedProcedureScripts(ByVal p_diStructure As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef po_arSQLScripts As ArrayList) As Integer
        Dim lcTempCol As StoredProcedureCollection
        Dim lkType As Char 'Authentication type of the connection
        Dim str As StoredProcedure
        Dim coServerOject As Server
        Dim lkConnectionString As String = ""
        'Verify Objects have changed since the last time we compared them
        Dim iStoredProcedureKEY As Integer = 0
        Dim dtChangeSinceLastSyncDateTime As New Date
        Dim iFunctionCount As Integer = 0
        ' Collects SqlScriptStructure items; it reaches the caller only if the whole loop finishes
        ' without error.
        Dim loArraylist As New ArrayList
        Dim sb As New StringBuilder()
        Dim dcDAO As New ServerConnectionTester(co)
        Dim lkScripters As New Scripter

        Try
            ' A failed connection test returns -1 before po_arSQLScripts is assigned.
            Select Case dcDAO.TestConnection(p_diStructure)
                Case Is < 0
                    Return -1
            End Select
            lkConnectionString = p_diStructure.SERVER & CQ_BACKSLASH & p_diStructure.SQL_SERVER_INSTANCE
            iStoredProcedureKEY = p_diStructure.KEY
            coServerOject = New Server(lkConnectionString)
            lkType = p_diStructure.WINDOWS_AUTHENTICATION

            If Not lkType.Equals(Convert.ToChar(AUTHENTICATION_TYPE_WINDOWS)) Then
                coServerOject.ConnectionContext.LoginSecure = False
                coServerOject.ConnectionContext.Login = p_diStructure.USER_ID
                coServerOject.ConnectionContext.Password = p_diStructure.PASSWORD
            Else
                coServerOject.ConnectionContext.LoginSecure = True
            End If
            lkScripters = New Scripter(coServerOject)


            With lkScripters
                .Options.ScriptDrops = False
                .Options.AllowSystemObjects = False
                Dim dvStoredProcedures = lkScripters.Server.Databases(p_diStructure.DATABASE).StoredProcedures

                lcTempCol = dvStoredProcedures

                For Each str In lcTempCol
                    If Not str.IsSystemObject Then
                        Dim spScriptArray As New StringCollection
                        ' Every non-system procedure is scripted before its change check, so
                        ' scripting errors surface even for unchanged procedures.
                        spScriptArray = lkScripters.Script(New Urn() {str.Urn})
                        Dim sScript As String
                        ' The builder is reused per procedure and must be cleared, or earlier
                        ' procedures' text would be prepended.
                        sb.Clear()
                        For Each sScript In spScriptArray
                            ' Each piece the scripter returns is followed by one space, and the
                            ' trailing space is trimmed when stored.
                            sb.Append(sScript + Space(1))
                        Next

                        'verify scripts have changed since last sync. If there is a change add the script to the list
                        iFunctionCount = dg05_DBDataChange(iStoredProcedureKEY, str.Name, dtChangeSinceLastSyncDateTime)

                        If iFunctionCount <> -1 Then
                            ' Same rule as in CountModifiedProcedures: -2, or a modification time
                            ' strictly after the recorded time, selects the procedure.
                            If iFunctionCount = -2 Or (str.DateLastModified > dtChangeSinceLastSyncDateTime) Then
                                Dim loScriptStructure As New SqlScriptStructure()
                                With loScriptStructure
                                    .SQL_SCHEMA_NAME = str.Schema.ToString().Trim()
                                    .SQL_MODULE_NAME = str.Name.ToString().Trim()
                                    .SQL_MODULE_TYPE = CC_STORED_PROCEDURE
                                    ' Schema, name and script are all trimmed of surrounding
                                    ' whitespace.
                                    .SQL_SCRIPT = sb.ToString().Trim()
                                End With
                                loArraylist.Add(loScriptStructure)
                            End If
                        Else
                            ' A failed lookup returns -1 without logging and discards any scripts
                            ' gathered so far.
                            Return -1
                        End If
                    End If
                Next

            End With
            ' The caller's list is replaced only here, after every procedure has been checked.
            po_arSQLScripts = loArraylist
        Catch ex As Exception
            ' Unlike the counting function, the log entry also records the method name.
            dg06_LogMessage(p_diStructure.KEY, PROCESS_ERROR, CM_SMO_STOREDPROCEDURES, CS_DA, CM_SMO_OBJECTS, ex.Message, ex.StackTrace)
            Return -1
        End Try
        ' Success returns 0, not the number of scripts; the caller reads the list's count for
        ' that.
        Return 0

    End Function

    'This function checks to see if DB objects have changed since the last sync.
    Private Function dg05_DBDataChange(ByVal iKEY As Integer, ByVal sCodeObjectName As String, ByRef dtChangeSinceLastSyncDateTime As Date) As Integer
        ' A new data access object is created on each call, so one is built for every procedure
        ' checked.
        Dim daDA = New SourceControlDataAccess(MESSAGE_LOG_TABLE, co)

        Return daDA.GetLastCheckTime(iKEY, sCodeObjectName, dtChangeSinceLastSyncDateTime)
    End Function

    ''' <summary>
    ''' Builds one message-log record from its arguments and inserts it through
    ''' MessageLogRepository2.
    ''' </summary>
    Private Function dg06_LogMessage(ByVal diKEY As Integer, ByVal ckMsgTypeCode As String, ByVal msGenericMsg As String, ByVal skModule As String, ByVal meMethodName As String, ByVal skMessage As String, ByVal frStackTrace As String) As Integer
        Dim miMessageLogStruct As New MessageLogStruct
        Dim dbDAO As New MessageLogRepository2(co)

        With miMessageLogStruct
            .DATABASE_CONNECTION_KEY = diKEY
            .MESSAGE_TYPE_CODE = ckMsgTypeCode
            .GENERIC_MESSAGE = msGenericMsg
            .MODULE_NAME = skModule
            .MODULE_METHOD = meMethodName
            .ERROR_EXCEPTION_MESSAGE = skMessage
            .ERROR_EXCEPTION_STACK_TRACE = frStackTrace
        End With
        ' Returns -1 when the insert reports false and 0 otherwise; exceptions from the insert are
        ' not caught here.
        If Not dbDAO.InsertMessage(miMessageLogStruct) Then
            Return -1
        End If
        Return 0

    End Function

End Class
