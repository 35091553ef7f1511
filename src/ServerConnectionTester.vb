' Checks that the server named by a database connection can be reached with its credentials by
' opening an SMO connection and closing it again. When it cannot, it logs the failure through
' WriteErrorLog and returns -1. AggregateScriptExporter calls TestConnection before any scripting,
' so a -1 from here already has its own log entry.
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.MessageLog

Friend Class ServerConnectionTester
    ''' <summary>
    ''' Set by the constructor and used only to build the MessageLogRepository when an error is
    ''' logged.
    ''' </summary>
    Private sourceFilePath As String = ""

    Public Sub New(ByVal sourceFile As String)
        sourceFilePath = sourceFile
    End Sub

    ''' <summary>
    ''' Opens and closes a connection to the server of the database connection
    ''' </summary>
    ''' <param name="connectionString">The database connection</param>
    ''' <returns>-1 for error, 0 for completion with no errors</returns>
    Public Function TestConnection(ByVal connectionString As DatabaseConnectionStructure) As Integer
        Dim sqlServer As Microsoft.SqlServer.Management.Smo.Server
        Dim serverPath As String = ""
        Dim winAuth As Char

        ' The server name is SERVER and SQL_SERVER_INSTANCE joined by the string StringResolver
        ' returns for 12097, built the same way as in AggregateScriptExporter so the test reaches
        ' the same server.
        serverPath = connectionString.SERVER & StringResolver.GetString(12097) & connectionString.SQL_SERVER_INSTANCE
        sqlServer = New Microsoft.SqlServer.Management.Smo.Server(serverPath)
        winAuth = connectionString.WINDOWS_AUTHENTICATION

        If Not winAuth.Equals(Convert.ToChar(enTrue.one)) Then
            sqlServer.ConnectionContext.LoginSecure = False
            sqlServer.ConnectionContext.Login = connectionString.USER_ID
            sqlServer.ConnectionContext.Password = connectionString.PASSWORD
        Else
            sqlServer.ConnectionContext.LoginSecure = True
        End If

        ' Bounds the connect attempt to 30 seconds, so an unreachable server fails the test
        ' instead of stalling the caller.
        sqlServer.ConnectionContext.ConnectTimeout = 30

        ' Only Connect and Disconnect are guarded here, so an exception while building the Server
        ' object above reaches the caller without being logged.
        Try
            sqlServer.ConnectionContext.Connect()
            sqlServer.ConnectionContext.Disconnect()
        Catch ex As Exception
            WriteErrorLog(connectionString.KEY, "E", "Unable to connect to the server", "ServerConnectionTester", "TestConnection", ex.Message, ex.StackTrace)
            TestConnection = -1
            Exit Function
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Writes an error to the message log
    ''' </summary>
    ''' <returns>-1 for error, 0 for completion with no errors</returns>
    Private Function WriteErrorLog(ByVal databaseConnectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal errorMessage As String, ByVal errorStackTrace As String) As Integer
        Dim messageLog As MessageLogStruct
        Dim messageLogRepository As New MessageLogRepository(sourceFilePath)

        messageLog = New MessageLogStruct()
        messageLog.DATABASE_CONNECTION_KEY = databaseConnectionKey
        messageLog.MESSAGE_TYPE_CODE = messageTypeCode
        messageLog.GENERIC_MESSAGE = genericMessage
        messageLog.MODULE_NAME = moduleName
        messageLog.MODULE_METHOD = moduleMethod
        messageLog.ERROR_EXCEPTION_MESSAGE = errorMessage
        messageLog.ERROR_EXCEPTION_STACK_TRACE = errorStackTrace

        ' A False result from InsertLogEntry gives -1, which TestConnection does not check.
        If Not messageLogRepository.InsertLogEntry(messageLog) Then
            Return -1
        End If
        Return 0
    End Function
End Class
