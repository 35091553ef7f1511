' Compares each synonym in a SQL Server database, read through SMO, with its last recorded
' check-in time in the source control store. CountChangedSynonyms only counts the synonyms that
' are out of date, while ScriptChangedSynonyms scripts each one into a SqlScriptStructure list.
' Both methods first test the connection, then build an SMO Server that uses Windows or SQL login
' depending on the connection's flag. They then call the private check-in lookup once per synonym.
' Failures go to the message log through bLOG and come back as -1.
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures.SMO
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Text
Imports SQLServer.SourceControl.Structures

Friend Class SynonymTracker
    ''' <summary>
    ''' Source control server name that the connection tester, the check-in data access and the
    ''' message log repository all share.
    ''' </summary>
    Private SQL_SOURCE_CONTROL_DB_SERVER As String = ""

    Public Sub New(ByVal strSOURCE_CONTROL_SQL_SERVER As String)
        SQL_SOURCE_CONTROL_DB_SERVER = strSOURCE_CONTROL_SQL_SERVER
    End Sub

#Region "CountChangedSynonyms"
    ''' <summary>
    ''' Returns the out-of-date count, or -1 on any failure, and writes the count to the ByRef
    ''' argument only on success. For example, with three synonyms where one lookup returns -2 and
    ''' one was modified after its check-in, the result is 2.
    ''' </summary>
    Friend Function CountChangedSynonyms(ByVal psDatabaseConnection As DatabaseConnectionStructure, ByRef OUT_iSQLChangeOutdatedCount As Int32) As Int32
        ' This method counts the synonyms that are out of date. Used
        '  as a quick check.
        Dim iLastCheckinResult As Int32 = 0
        Dim iSQLChangeOutdatedCount As Int32 = 0
        Dim iCurrent_DATABASE_CONNECTION_KEY As Int32 = 0
        Dim sSQL_SERVER_INSTANCE As String = ""
        Dim dtLastDate As New Date()

        Dim cServerConnectionTester As New ServerConnectionTester(SQL_SOURCE_CONTROL_DB_SERVER)
        Dim scripter As New Scripter()

        Try
            ' A negative test result returns before any SMO connection is attempted.
            If cServerConnectionTester.TestConnection(psDatabaseConnection) < 0 Then
                Return -1
            End If

            ' The instance name is built as SERVER\INSTANCE, so "HOST" and "SQL1" become
            ' "HOST\SQL1".
            sSQL_SERVER_INSTANCE = psDatabaseConnection.SERVER & "\" & psDatabaseConnection.SQL_SERVER_INSTANCE

            iCurrent_DATABASE_CONNECTION_KEY = psDatabaseConnection.KEY
            Dim svr As New Server(sSQL_SERVER_INSTANCE)
            Dim sSecure As Char = psDatabaseConnection.WINDOWS_AUTHENTICATION
            ' Any flag other than 'Y' switches to SQL authentication with the stored user id and
            ' password.
            If Not sSecure.Equals(Convert.ToChar("Y")) Then
                svr.ConnectionContext.LoginSecure = False
                svr.ConnectionContext.Login = psDatabaseConnection.USER_ID
                svr.ConnectionContext.Password = psDatabaseConnection.PASSWORD
            Else
                svr.ConnectionContext.LoginSecure = True
            End If

            scripter = New Scripter(svr)

            With scripter
                .Options.ScriptDrops = False
                .Options.WithDependencies = True
                .Options.Indexes = True
                .Options.DriAllConstraints = True
            End With

            Dim col As SynonymCollection
            ' The synonyms are read through scripter.Server, which is the svr configured above, so
            ' they use its login settings.
            col = scripter.Server.Databases(psDatabaseConnection.DATABASE).Synonyms

            Dim obj As Synonym

            For Each obj In col
                ' A lookup result of -1 aborts the whole count.
                iLastCheckinResult = bSQL_SOURCE_CONTROL_CURRENT_OBJECT_GET_LAST_CHECKIN_DateTime(iCurrent_DATABASE_CONNECTION_KEY, obj.Name, dtLastDate)
                If iLastCheckinResult = -1 Then
                    Return -1
                End If

                ' A lookup result of -2 counts as out of date regardless of the date. Because Or
                ' does not short-circuit, DateLastModified is still read in that case.
                If iLastCheckinResult = -2 Or obj.DateLastModified > dtLastDate Then
                    iSQLChangeOutdatedCount += 1
                End If
            Next
            OUT_iSQLChangeOutdatedCount = iSQLChangeOutdatedCount
            Return iSQLChangeOutdatedCount

        Catch ex As Exception
            ' Any exception is logged with message type "E" and turned into -1.
            bLOG(psDatabaseConnection.KEY, "E", "Synonym_Verify_Last_Update", "db.vb", "getSQL", ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function
#End Region

#Region "ScriptChangedSynonyms"
    ''' <summary>
    ''' Returns 0 and sets the ByRef list on success. On -1 the caller's list is left unassigned.
    ''' </summary>
    Friend Function ScriptChangedSynonyms(ByVal psDatabaseConnection As DatabaseConnectionStructure, ByRef OUT_SQLScriptList As ArrayList) As Integer
        Dim iSQLChangeOutdatedCount As Int32 = 0
        Dim iCurrent_DATABASE_CONNECTION_KEY As Int32 = 0
        Dim sSQL_SERVER_INSTANCE As String = ""
        Dim dtLastDate As New Date()
        Dim asSQLScripts As ArrayList = New ArrayList

        Dim tSQLScripts As New StringBuilder
        Dim cServerConnectionTester As New ServerConnectionTester(SQL_SOURCE_CONTROL_DB_SERVER)
        Dim scripter As New Scripter()

        Try
            If cServerConnectionTester.TestConnection(psDatabaseConnection) < 0 Then
                Return -1
            End If

            sSQL_SERVER_INSTANCE = psDatabaseConnection.SERVER & "\" & psDatabaseConnection.SQL_SERVER_INSTANCE

            iCurrent_DATABASE_CONNECTION_KEY = psDatabaseConnection.KEY
            Dim svr As New Server(sSQL_SERVER_INSTANCE)
            Dim sSecure As Char = psDatabaseConnection.WINDOWS_AUTHENTICATION
            If Not sSecure.Equals(Convert.ToChar("Y")) Then
                svr.ConnectionContext.LoginSecure = False
                svr.ConnectionContext.Login = psDatabaseConnection.USER_ID
                svr.ConnectionContext.Password = psDatabaseConnection.PASSWORD
            Else
                svr.ConnectionContext.LoginSecure = True
            End If

            scripter = New Scripter(svr)

            With scripter
                .Options.ScriptDrops = False
                ' With dependencies, indexes and constraints off, each script covers only the
                ' synonym itself.
                .Options.WithDependencies = False
                .Options.Indexes = False
                .Options.DriAllConstraints = False
            End With

            Dim col As SynonymCollection
            col = scripter.Server.Databases(psDatabaseConnection.DATABASE).Synonyms
            Dim obj As Synonym

            For Each obj In col
                Dim sc As New System.Collections.Specialized.StringCollection
                ' Scripts exactly one object by passing an array that holds only this synonym's
                ' Urn.
                sc = scripter.Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {obj.Urn})

                ' Clearing the builder for each synonym stops the previous synonym's script from
                ' leaking into this one. Lines are joined with single spaces.
                tSQLScripts.Clear()

                Dim line As String
                For Each line In sc
                    tSQLScripts.Append(line & Space(1))
                Next

                ' Get the last check-in date of this object
                iSQLChangeOutdatedCount = bSQL_SOURCE_CONTROL_CURRENT_OBJECT_GET_LAST_CHECKIN_DateTime(iCurrent_DATABASE_CONNECTION_KEY, obj.Name, dtLastDate)
                ' A lookup failure returns -1 and discards every script collected so far.
                If iSQLChangeOutdatedCount = -1 Then
                    Return -1
                End If

                ' Every synonym is scripted, but only those that are out of date are added to the
                ' list.
                If iSQLChangeOutdatedCount = -2 Or obj.DateLastModified > dtLastDate Then

                    Dim SQLScript As New SqlScriptStructure
                    With SQLScript
                        .SQL_SCHEMA_NAME = obj.Schema.ToString.Trim
                        .SQL_MODULE_NAME = obj.Name.ToString.Trim
                        .SQL_MODULE_TYPE = "SYNONYM"
                        ' Trim removes the trailing space left by the join loop.
                        .SQL_SCRIPT = tSQLScripts.ToString.Trim
                    End With

                    asSQLScripts.Add(SQLScript)
                End If
            Next

            OUT_SQLScriptList = asSQLScripts
            Return 0
        Catch ex As Exception
            bLOG(psDatabaseConnection.KEY, "E", "Synonym_Get_SQL", "db.vb", "getSQL", ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function
#End Region

#Region "bSQL_SOURCE_CONTROL_CURRENT_OBJECT_GET_LAST_CHECKIN_DateTime"
    ''' <summary>
    ''' The lookup key is the synonym name without its schema, so synonyms with the same name in
    ''' different schemas share one check-in record. A new data access object is created for each
    ''' call.
    ''' </summary>
    Private Function bSQL_SOURCE_CONTROL_CURRENT_OBJECT_GET_LAST_CHECKIN_DateTime(ByVal piDATABASE_CONNECTION_KEY As Int32, ByVal path As String, ByRef OUT_dtLastDate As Date) As Int32
        Dim cSourceControlDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), SQL_SOURCE_CONTROL_DB_SERVER)
        Return cSourceControlDataAccess.GetCompletedTime(piDATABASE_CONNECTION_KEY, path, OUT_dtLastDate)
    End Function
#End Region

#Region "bLOG"
    ''' <summary>
    ''' Builds a MessageLogStruct from the arguments and inserts it. Returns 0 if the insert
    ''' succeeds and -1 otherwise, though both callers ignore this result.
    ''' </summary>
    Private Function bLOG _
    (
        ByVal piDATABASE_CONNECTION_KEY As Int32,
        ByVal psMESSAGE_TYPE_CODE As String,
        ByVal psGENERIC_MESSAGE As String,
        ByVal psMODULE_NAME As String,
        ByVal psMODULE_METHOD As String,
        ByVal psERROR_EXCEPTION_MESSAGE As String,
        ByVal psERROR_EXCEPTION_STACK_TRACE As String
    ) As Int32

        Dim cMessageLog As New MessageLogRepository2(SQL_SOURCE_CONTROL_DB_SERVER)
        Dim udtMessageLog As New MessageLogStruct
        With udtMessageLog
            .DATABASE_CONNECTION_KEY = piDATABASE_CONNECTION_KEY
            .MESSAGE_TYPE_CODE = psMESSAGE_TYPE_CODE
            .GENERIC_MESSAGE = psGENERIC_MESSAGE
            .MODULE_NAME = psMODULE_NAME
            .MODULE_METHOD = psMODULE_METHOD
            .ERROR_EXCEPTION_MESSAGE = psERROR_EXCEPTION_MESSAGE
            .ERROR_EXCEPTION_STACK_TRACE = psERROR_EXCEPTION_STACK_TRACE
        End With

        If cMessageLog.InsertMessage(udtMessageLog) Then
            Return 0
        Else
            Return -1
        End If
    End Function
#End Region

End Class
