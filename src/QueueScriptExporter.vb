' Finds the Service Broker queues in one SQL Server database that changed since a stored date, and
' either counts them or scripts them out. Both public functions first test the connection, then
' open an SMO Server on SERVER\INSTANCE with SQL or integrated login. They then walk the
' database's queues and ask GetTableModifiedDate for each queue's stored date. A queue counts as
' modified when that lookup returns -2 or when its DateLastModified is later than the stored date,
' while -1 from the lookup stops the walk; exceptions are written through LogMessage and reported
' as -1.
Imports System.Collections.Specialized
Imports System.Text
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Smo.Broker
Imports SQLServer.SourceControl

#Region "Service Broker > Queues"

''' <summary>
''' SQL Service Broker > Queues
''' </summary>
Friend Class QueueScriptExporter

    ''' <summary>
    ''' This connection key is passed to the connection tester, the date lookup and the message log
    ''' repository. It is separate from the integer KEY in the connection structure, which is what
    ''' the lookups and log rows receive.
    ''' </summary>
    Private _DATABASE_CONNECTION_KEY As String = ""

    Public Sub New(ByVal DATABASE_CONNECTION_KEY As String)
        Me._DATABASE_CONNECTION_KEY = DATABASE_CONNECTION_KEY
    End Sub

#Region "Retrieve"

    ''' <summary>
    ''' Gets the total number of modified Service Broker Queues
    ''' </summary>
    Friend Function CountModifiedQueues(ByVal p_structDatabaseConnection As Structures.DatabaseConnectionStructure, ByRef p_totalNumberOfQueues As Integer) As Integer
        Dim isNewUpdate As Integer = 0
        Dim totalQueues As Integer = 0

        Dim transactID As Integer = 0
        Dim objSQLConnection As ServerConnectionTester = New ServerConnectionTester(Me._DATABASE_CONNECTION_KEY)

        Dim objDateTime As DateTime = Nothing

        Dim objScripter As New Scripter

        Try
            ' Returns -1 before any SMO work when the connection test fails, which callers cannot
            ' tell apart from a lookup failure or an exception.
            If (objSQLConnection.TestConnection(p_structDatabaseConnection) < 0) Then
                Return -1
            End If

            ' Create the Connection String
            Dim ConnectionStringTotal As String = ""
            ConnectionStringTotal = p_structDatabaseConnection.SERVER & "\" & p_structDatabaseConnection.SQL_SERVER_INSTANCE

            transactID = p_structDatabaseConnection.KEY

            Dim objConnectionSMO As Server = New Server(ConnectionStringTotal)
            ' Only the uppercase character F selects SQL Server login with the stored user and
            ' password; any other value, including lowercase f, uses integrated Windows security.
            If p_structDatabaseConnection.WINDOWS_AUTHENTICATION.Equals(Convert.ToChar("F")) Then
                objConnectionSMO.ConnectionContext.LoginSecure = False
                objConnectionSMO.ConnectionContext.Login = p_structDatabaseConnection.USER_ID
                objConnectionSMO.ConnectionContext.Password = p_structDatabaseConnection.PASSWORD
            Else
                objConnectionSMO.ConnectionContext.LoginSecure = True
            End If

            '-- Auto Script Options --
            objScripter = New Scripter(objConnectionSMO)
            With objScripter.Options
                .ScriptDrops = False
                .WithDependencies = True
                .Indexes = False
                .DriAllConstraints = True
            End With

            For Each Item As ServiceQueue In objScripter.Server.Databases(p_structDatabaseConnection.DATABASE).ServiceBroker.Queues

                isNewUpdate = GetTableModifiedDate(transactID, Item.Name, objDateTime)

                ' Select Case True runs the first case whose condition is True. With a stored date
                ' of 10:00, a queue changed at 10:05 matches the second case and raises the count,
                ' while a queue changed at 09:55 matches neither and is skipped.
                Select Case True
                    Case isNewUpdate = -1                      '-- Exception Error
                        Return -1
                    ' Or evaluates both sides, so the date comparison still runs when the lookup
                    ' returned -2.
                    Case (isNewUpdate = -2 Or Item.DateLastModified > objDateTime)
                        totalQueues += 1
                        Exit Select
                End Select
            Next

            ' The count goes back both through the ByRef argument and as the result; on a -1
            ' return the ByRef argument keeps the caller's value.
            p_totalNumberOfQueues = totalQueues

            Return totalQueues
        Catch ex As Exception
            LogMessage(p_structDatabaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(88001),
                       StringResolver.GetString(87967), StringResolver.GetString(87994),
                       ex.Message, ex.StackTrace)
            Return -1 'FAILED
        End Try
    End Function

    ''' <summary>
    ''' Gets the scripts of the modified Service Broker Queues
    ''' </summary>
    Friend Function ExportQueueScripts(ByVal p_structDatabaseConnection As Structures.DatabaseConnectionStructure, ByRef p_DataHolder As ArrayList) As Integer
        Dim ExecutionCode As Integer = 0
        Dim transactID As Integer = 0

        Dim objSQLConnection As ServerConnectionTester = New ServerConnectionTester(Me._DATABASE_CONNECTION_KEY)
        Dim ObjectArray As New ArrayList

        Dim objDateTime As DateTime = Nothing
        Dim objScriptString As New StringBuilder

        '-- Build the Scripting Serve
        Dim objScripter As New Scripter

        Try
            If (objSQLConnection.TestConnection(p_structDatabaseConnection) < 0) Then
                Return -1
            End If

            ' Create the Connection String
            Dim ConnectionStringTotal As String = ""
            ConnectionStringTotal = p_structDatabaseConnection.SERVER & "\" & p_structDatabaseConnection.SQL_SERVER_INSTANCE

            transactID = p_structDatabaseConnection.KEY

            Dim objConnectionSMO As Server = New Server(ConnectionStringTotal)
            If p_structDatabaseConnection.WINDOWS_AUTHENTICATION.Equals(Convert.ToChar("F")) Then
                objConnectionSMO.ConnectionContext.LoginSecure = False
                objConnectionSMO.ConnectionContext.Login = p_structDatabaseConnection.USER_ID
                objConnectionSMO.ConnectionContext.Password = p_structDatabaseConnection.PASSWORD
            Else
                objConnectionSMO.ConnectionContext.LoginSecure = True
            End If

            '-- Auto Script Options --
            objScripter = New Scripter(objConnectionSMO)
            With objScripter.Options
                .ScriptDrops = False
                ' Dependencies and constraints are turned off here, so each script covers only the
                ' queue itself.
                .WithDependencies = False
                .Indexes = False
                .DriAllConstraints = False
            End With
            '-- End Auto Script Options --

            Dim objTableArray() As Urn
            Dim TableScriptCollection As StringCollection

            For Each Item As ServiceQueue In objScripter.Server.Databases(p_structDatabaseConnection.DATABASE).ServiceBroker.Queues

                TableScriptCollection = New StringCollection
                ' Scripter.Script takes an array of Urns, and wrapping a single Urn scripts one
                ' queue per call.
                objTableArray = New Urn() {Item.Urn}

                ' Every queue is scripted before its date is checked, so unmodified queues still
                ' cost one scripting call.
                TableScriptCollection = objScripter.Script(objTableArray)

                ' The builder is shared across iterations, and clearing it keeps one queue's
                ' script from carrying into the next. Each piece gets one trailing space and the
                ' whole is trimmed later, so pieces A and B become "A B".
                objScriptString.Clear()

                For Each script As String In TableScriptCollection
                    objScriptString.Append(script & Space(1))
                Next

                ExecutionCode = GetTableModifiedDate(transactID, Item.Name, objDateTime)

                If ExecutionCode = -1 Then
                    Return -1
                End If

                ' Applies the same modified test as CountModifiedQueues. Only queues that pass it
                ' get a structure, holding the trimmed schema, name and script plus a fixed type
                ' tag.
                If (ExecutionCode = -2 Or Item.DateLastModified > objDateTime) Then

                    Dim structService As New Structures.SMO.SqlScriptStructure
                    With structService
                        .SQL_SCHEMA_NAME = Item.Schema.ToString().Trim()
                        .SQL_MODULE_NAME = Item.Name.ToString().Trim()
                        .SQL_MODULE_TYPE = "SERVICE BROKER QUEUE"
                        .SQL_SCRIPT = objScriptString.ToString().Trim()
                    End With

                    ObjectArray.Add(structService)

                End If
            Next
            ' p_DataHolder is replaced only after every queue has been processed; on a -1 return
            ' it keeps whatever the caller passed in.
            p_DataHolder = ObjectArray

            ' Success is 0 here rather than a count; the number of exported queues is the length
            ' of the list.
            Return 0
        Catch ex As Exception
            LogMessage(p_structDatabaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(87975),
                       StringResolver.GetString(87967), StringResolver.GetString(87928),
                       ex.Message, ex.StackTrace)
            Return -1 'FAILED
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the date of the last modified database object
    ''' </summary>
    Private Function GetTableModifiedDate(ByVal p_databaseConnectionID As Integer, ByVal p_objectName As String, ByRef p_LastModifiedDate As DateTime) As Integer
        Dim ExecutionCode As Integer = 0

        Dim objDate As New SourceControlDataAccess(StringResolver.GetString(19666), Me._DATABASE_CONNECTION_KEY)

        ' Delegates to GetScheduledTime and passes the date argument through by reference. Callers
        ' treat -1 as a failure and -2 as a queue to include regardless of dates.
        ExecutionCode = objDate.GetScheduledTime(p_databaseConnectionID, p_objectName, p_LastModifiedDate)

        Return ExecutionCode
    End Function

    ''' <summary>
    ''' Writes a message to the message log
    ''' </summary>
    Private Function LogMessage(ByVal p_databaseConnectionKey As Integer, ByVal p_messageTypeCode As String, ByVal p_genericMessage As String,
                                ByVal p_moduleName As String, ByVal p_moduleMethod As String,
                                ByVal p_errorMessage As String, ByVal p_stackTrace As String) As Integer
        Dim structMessage As Structures.MessageLog.MessageLogStruct
        Dim objMessageLog As New MessageLogRepository2(Me._DATABASE_CONNECTION_KEY)

        structMessage = New Structures.MessageLog.MessageLogStruct
        With structMessage
            .DATABASE_CONNECTION_KEY = p_databaseConnectionKey
            .MESSAGE_TYPE_CODE = p_messageTypeCode
            .GENERIC_MESSAGE = p_genericMessage
            .MODULE_NAME = p_moduleName
            .MODULE_METHOD = p_moduleMethod
            .ERROR_EXCEPTION_MESSAGE = p_errorMessage
            .ERROR_EXCEPTION_STACK_TRACE = p_stackTrace
        End With

        ' Both callers ignore this result, so a failed insert leaves no trace beyond the -1 they
        ' already return.
        If (objMessageLog.InsertMessage(structMessage) = False) Then
            Return -1
        End If

        Return 0
    End Function

#End Region

End Class

#End Region
