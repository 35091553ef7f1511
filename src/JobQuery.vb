' Works out which user tables in a SQL Server database have changed since their last recorded
' capture, either counting them or returning their generated CREATE scripts. Both public functions
' follow the same path: test the connection, open an SMO Server with SQL or integrated login, then
' walk the database's non-system tables. Each table's DateLastModified is compared with the
' capture time that GetLastCapture reads from the source-control store. Any failure is written
' through ProcessMessageLog and reported to the caller as -1. The connection string given to the
' constructor is shared by the connection tester, the capture lookup and the message log
' repository.
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Sdk.Sfc

Friend Class JobQuery
    ''' <summary>
    ''' Held for the object's lifetime and used to build every tester, data access and log
    ''' repository in this class.
    ''' </summary>
    Private connectionString As String = ""

    Public Sub New(ByVal dbConn As String)
        connectionString = dbConn
    End Sub

    ''' <summary>
    ''' Counts the user tables modified since their last recorded capture.
    ''' </summary>
    ''' <param name="dbConnection">Database Connection Structure</param>
    ''' <param name="QTY">Number of modified tables</param>
    Friend Function CountModifiedTables(dbConnection As DatabaseConnectionStructure, ByRef QTY As Integer) As Integer
        Dim captureResult As Integer = 0
        Dim modifiedCtr As Integer = 0
        Dim dbConnKey As Integer = 0
        Dim genType As Char
        Dim db_source As String = ""
        Dim message_string As String = ""
        Dim dtLastModified As Date = Nothing
        Dim smo_server As Server
        ' TestConnection must return zero or more before any SMO work starts; a negative result
        ' returns -1 without writing a log entry.
        Dim connection_XML As New ServerConnectionTester(connectionString)
        Dim script_write As New Scripter 'Microsoft's SMO Scripting Engine
        Try
            If connection_XML.TestConnection(dbConnection) >= 0 Then
                'Server and database
                db_source = dbConnection.SERVER & StringResolver.GetString(12097) & dbConnection.SQL_SERVER_INSTANCE

                ' The connection key links this connection to the capture history that
                ' GetLastCapture reads.
                dbConnKey = dbConnection.KEY

                ' db_source joins the server name, a resolved separator and the instance name into
                ' the SMO server name.
                smo_server = New Server(db_source)

                genType = dbConnection.WINDOWS_AUTHENTICATION

                ' When the connection's flag character matches the first character of the resolved
                ' string, SQL authentication is used with the stored user and password; any other
                ' value falls back to integrated security.
                If genType.Equals(Convert.ToChar(StringResolver.GetString(22996))) = True Then
                    smo_server.ConnectionContext.LoginSecure = False
                    smo_server.ConnectionContext.Login = dbConnection.USER_ID
                    smo_server.ConnectionContext.Password = dbConnection.PASSWORD
                Else
                    smo_server.ConnectionContext.LoginSecure = True
                End If

                ' Replaces the Scripter created at declaration so that it is bound to this server;
                ' its options are set here but no script is generated during the count.
                script_write = New Scripter(smo_server)

                script_write.Options.ScriptDrops = False
                script_write.Options.WithDependencies = True
                script_write.Options.Indexes = True
                script_write.Options.DriAllConstraints = True

                Dim NextItems As TableCollection = script_write.Server.Databases(dbConnection.DATABASE).Tables
                Dim itemTable As Table

                For Each itemTable In NextItems

                    'Process Metdata to SQL File only, not mapping the Microsoft System tables.  
                    If itemTable.IsSystemObject = False Then
                        ' GetLastCapture fills dtLastModified through ByRef; its return code picks
                        ' the branch below.
                        captureResult = GetLastCapture(dbConnKey, itemTable.Name, dtLastModified)

                        ' A lookup failure on any table ends the whole count, so QTY is not set
                        ' and no partial count comes back.
                        If captureResult = -1 Then
                            Return -1
                        End If

                        ' A -2 result counts the table whatever the stored date says; otherwise
                        ' only a strictly later change counts, so a change at 10:05 after a 10:00
                        ' capture counts, while equal times do not.
                        If captureResult = -2 Or itemTable.DateLastModified > dtLastModified Then
                            modifiedCtr += 1
                        End If
                    End If
                Next

                'Set the return variable.
                QTY = modifiedCtr
                ' QTY and the return value are the same number, and both are zero when no user
                ' table has changed.
                Return modifiedCtr
            Else
                Return -1
            End If

        Catch ex As Exception
            ' The exception is logged under this connection's key, and the -1 that follows leaves
            ' QTY as the caller passed it.
            ProcessMessageLog(dbConnection.KEY,
                              StringResolver.GetString(17747),
                              StringResolver.GetString(88581),
                              StringResolver.GetString(89045),
                              StringResolver.GetString(89075),
                              ex.Message,
                              ex.StackTrace)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns an end collection of scripts and meta data regarding each modified item.
    ''' </summary>
    ''' <param name="dbConnection">Database Connection Structure</param>
    ''' <param name="DDLItems">ArryalList of Table End Structures, with all needed scripts and table data associated with the source system object</param>
    Friend Function GetModifiedTableScripts(ByVal dbConnection As DatabaseConnectionStructure, ByRef DDLItems As ArrayList) As Integer
        Dim dbConnKey As Integer = 0
        Dim captureResult As Integer = 0
        Dim genType As Char
        Dim dtLastModified As Date = Nothing
        Dim arrStruItems As New ArrayList
        Dim SQLScriptStructureItem As SqlScriptStructure
        Dim strCreateScriptBuilder As New Text.StringBuilder
        Dim strNext As String
        Dim strCreate As System.Collections.Specialized.StringCollection
        Dim db_source As String = ""
        Dim message_string As String = ""
        Dim smo_server As Server
        Dim connection_XML As New ServerConnectionTester(connectionString)
        Dim script_write As New Scripter 'Microsoft's SMO Scripting Engine
        Try
            If connection_XML.TestConnection(dbConnection) >= 0 Then
                'Server checker.
                db_source = dbConnection.SERVER & StringResolver.GetString(12097) & dbConnection.SQL_SERVER_INSTANCE

                dbConnKey = dbConnection.KEY

                smo_server = New Server(db_source)

                genType = dbConnection.WINDOWS_AUTHENTICATION

                If genType.Equals(Convert.ToChar(StringResolver.GetString(22996))) = True Then
                    smo_server.ConnectionContext.LoginSecure = False
                    smo_server.ConnectionContext.Login = dbConnection.USER_ID
                    smo_server.ConnectionContext.Password = dbConnection.PASSWORD
                Else
                    smo_server.ConnectionContext.LoginSecure = True
                End If
                script_write = New Scripter(smo_server)

                'Set attributes for SMO Scripter object.
                script_write.Options.ScriptDrops = False
                script_write.Options.WithDependencies = True
                script_write.Options.Indexes = True
                script_write.Options.DriAllConstraints = True

                Dim NextItems As TableCollection = script_write.Server.Databases(dbConnection.DATABASE).Tables
                Dim itemTable As Table

                For Each itemTable In NextItems

                    'Let's process Metdata to SQL File only, not mapping the Microsoft System tables.  
                    If itemTable.IsSystemObject = False Then

                        ' This empty collection is replaced on the next step by the collection
                        ' that Script returns.
                        strCreate = New System.Collections.Specialized.StringCollection

                        'Create the script collection for this table.
                        strCreate = script_write.Script(New Urn() {itemTable.Urn})

                        ' The builder is shared across loop passes, so it is cleared here to stop
                        ' one table's script carrying into the next.
                        strCreateScriptBuilder.Clear()

                        ' Statements are joined with one trailing space each, so two statements A
                        ' and B give "A B ", which the Trim further down turns into "A B".
                        For Each strNext In strCreate
                            'Build script collection string.
                            strCreateScriptBuilder.Append(strNext & Space(1))
                        Next

                        ' The capture check comes after scripting, so a script is generated for
                        ' every user table even when it is then left out as unchanged.
                        captureResult = GetLastCapture(dbConnKey, itemTable.Name, dtLastModified)

                        If captureResult = -1 Then
                            Return -1
                        End If

                        ' Same change rule as CountModifiedTables, so the number of items added
                        ' here matches the count it would return.
                        If captureResult = -2 Or itemTable.DateLastModified > dtLastModified Then
                            'Let's populate a new Structure SMO SqlScript struc item.
                            SQLScriptStructureItem = Nothing

                            SQLScriptStructureItem.SQL_SCHEMA_NAME = itemTable.Schema.ToString.Trim
                            SQLScriptStructureItem.SQL_MODULE_NAME = itemTable.Name.ToString.Trim
                            SQLScriptStructureItem.SQL_MODULE_TYPE = StringResolver.GetString(88982)
                            SQLScriptStructureItem.SQL_SCRIPT = strCreateScriptBuilder.ToString.Trim

                            'Add Structure item to Array List
                            arrStruItems.Add(SQLScriptStructureItem)
                        End If
                    End If
                Next

                'Set the return variable.
                DDLItems = arrStruItems
            Else
                Return -1
            End If
        Catch ex As Exception
            ProcessMessageLog(dbConnection.KEY,
                              StringResolver.GetString(17747),
                              StringResolver.GetString(88968),
                              StringResolver.GetString(89045),
                              StringResolver.GetString(88999),
                              ex.Message,
                              ex.StackTrace)
            Return -1
        End Try
        ' Success returns 0 whatever the number of items, so callers read the count from DDLItems.
        Return 0
    End Function

    ''' <summary>
    ''' A new data access object is created on every call, which means once per user table;
    ''' dtCapture is passed straight through ByRef to GetLastRunTime.
    ''' </summary>
    Private Function GetLastCapture(ByVal dbConnKey As Integer, ByVal tableObjectName As String, ByRef dtCapture As Date) As Integer
        Dim cdsManager As New SourceControlDataAccess(StringResolver.GetString(19666), connectionString)

        Return cdsManager.GetLastRunTime(dbConnKey, tableObjectName, dtCapture)
    End Function

    ''' <summary>
    ''' Process Error
    ''' </summary>
    Private Function ProcessMessageLog(ByVal dbConnKey As Integer,
                                       ByVal messageTypeCode As String,
                                       ByVal custom_Message As String,
                                       ByVal moduleName As String,
                                       ByVal method_Name As String,
                                       ByVal ErrMessage As String,
                                       ByVal ErrStackTrace As String) As Integer
        ' Returns 0 when InsertMessage succeeds and -1 otherwise; the functions above ignore this
        ' result and return -1 themselves.
        Dim logStructure As MessageLogStruct
        Dim adoManager As New MessageLogRepository2(connectionString)

        ' Clears every field of the structure before filling it, so no leftover value is written
        ' to the log.
        logStructure = Nothing
        logStructure.DATABASE_CONNECTION_KEY = dbConnKey
        logStructure.MESSAGE_TYPE_CODE = messageTypeCode
        logStructure.GENERIC_MESSAGE = custom_Message
        logStructure.MODULE_NAME = moduleName
        logStructure.MODULE_METHOD = method_Name
        logStructure.ERROR_EXCEPTION_MESSAGE = ErrMessage
        logStructure.ERROR_EXCEPTION_STACK_TRACE = ErrStackTrace

        If adoManager.InsertMessage(logStructure) Then
            Return 0
        Else
            Return -1
        End If
    End Function
End Class
