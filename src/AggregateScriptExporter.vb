' Finds the user-defined aggregates in one database whose SMO last-modified date is later than the
' date recorded for them in the source control data store, and either counts them or returns their
' creation scripts. Both Friend functions follow the same path. Each tests the server with
' ServerConnectionTester, builds an SMO Server with SQL or integrated login, and opens a Scripter
' on it. It then asks TestModuleChangeStatus for each aggregate's recorded date. A -1 from the
' connection test or the date lookup ends the run with -1, and exceptions are logged through
' WriteErrorLog before returning -1.
Imports System.Text
Imports Microsoft.SqlServer.Management.Smo
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

Friend Class AggregateScriptExporter
    ''' <summary>
    ''' Set once by the constructor and passed unchanged to ServerConnectionTester,
    ''' SourceControlDataAccess and MessageLogRepository2.
    ''' </summary>
    Private sourceFilePath As String = ""

    Public Sub New(ByVal sourceFile As String)
        sourceFilePath = sourceFile
    End Sub

#Region "Scripting"
    ''' <summary>
    ''' Counts the user-defined aggregates that have changed since they were last scripted
    ''' </summary>
    ''' <param name="connectionString">The database connection</param>
    ''' <param name="countOfObjects">Receives the count of changed aggregates</param>
    ''' <returns>The count of changed aggregates, -1 for error</returns>
    Friend Function ExportChangedAggregates(ByVal connectionString As DatabaseConnectionStructure, ByRef countOfObjects As Integer) As Integer
        Dim alterModeInt As Integer = 0
        Dim countInt As Integer = 0
        Dim key As Integer = 0
        Dim alterModeString As String = ""
        Dim databaseRecordLastModifiedDate As Date = Nothing
        Dim sqlServer As Microsoft.SqlServer.Management.Smo.Server
        Dim winAuth As Char
        Dim aggregate As UserDefinedAggregate
        Dim connectionTester As New ServerConnectionTester(sourceFilePath)
        Dim smoScripter As New Scripter

        Try
            ' A failed test has already been logged by ServerConnectionTester, so this returns -1
            ' without logging again and leaves countOfObjects unchanged.
            If connectionTester.TestConnection(connectionString) < 0 Then
                ExportChangedAggregates = -1
                Exit Function
            End If

            'Get the database connection information
            alterModeString = connectionString.SERVER & StringResolver.GetString(12097) & connectionString.SQL_SERVER_INSTANCE

            ' The connection's KEY is the first argument of every recorded-date lookup below and
            ' also tags the error log entry.
            key = connectionString.KEY
            sqlServer = New Microsoft.SqlServer.Management.Smo.Server(alterModeString)
            winAuth = connectionString.WINDOWS_AUTHENTICATION

            ' A WINDOWS_AUTHENTICATION character other than Convert.ToChar(enTrue.one) selects SQL
            ' Server login with USER_ID and PASSWORD, and a match selects integrated Windows
            ' security.
            If Not winAuth.Equals(Convert.ToChar(enTrue.one)) Then
                sqlServer.ConnectionContext.LoginSecure = False
                sqlServer.ConnectionContext.Login = connectionString.USER_ID
                sqlServer.ConnectionContext.Password = connectionString.PASSWORD
            Else
                sqlServer.ConnectionContext.LoginSecure = True
            End If

            ' The Scripter is used here only to reach the Server's databases, and no script is
            ' produced while counting.
            smoScripter = New Scripter(sqlServer)

            smoScripter.Options.ScriptDrops = False
            smoScripter.Options.WithDependencies = True
            smoScripter.Options.Indexes = True
            smoScripter.Options.DriAllConstraints = True

            ' Indexing Databases by DATABASE gives the aggregates of that one database through the
            ' connection configured above.
            Dim userDefinedAggregates As UserDefinedAggregateCollection = smoScripter.Server.Databases(connectionString.DATABASE).UserDefinedAggregates

            For Each aggregate In userDefinedAggregates
                'Determine if the database object has been changed, possibly-inaccurate, but close 99%
                alterModeInt = TestModuleChangeStatus(key, aggregate.Name, databaseRecordLastModifiedDate)

                ' A lookup failure abandons the whole count, so no partial count is returned and
                ' countOfObjects stays as the caller left it.
                If alterModeInt = -1 Then
                    'There was an error -----------
                    ExportChangedAggregates = -1
                    Exit Function
                End If

                ' An aggregate counts as changed when the lookup returned -2 or its
                ' DateLastModified is later than the recorded date. For example, take three
                ' aggregates. The first returns -2, the second was modified after its recorded
                ' date and the third before it. The count is 2.
                If alterModeInt = -2 Or aggregate.DateLastModified > databaseRecordLastModifiedDate Then
                    countInt = countInt + 1
                End If
            Next

            ' On success countOfObjects and the return value hold the same number, which is 0 when
            ' nothing has changed.
            countOfObjects = countInt
            ExportChangedAggregates = countInt
        Catch ex As Exception
            ' The status returned by WriteErrorLog is not checked, so a failed log write still
            ' yields -1 here.
            WriteErrorLog(connectionString.KEY, "E", "Unable to count the changed aggregates", "AggregateScriptExporter", "ExportChangedAggregates", ex.Message, ex.StackTrace)
            ExportChangedAggregates = -1
        End Try
    End Function
    ''' <summary>
    ''' Scripts the user-defined aggregates that have changed since they were last scripted
    ''' </summary>
    ''' <param name="connectionString">The database connection</param>
    ''' <param name="sqlScripts">Receives the scripts of the changed aggregates</param>
    ''' <returns>-1 for error, 0 for completion with no errors</returns>
    Friend Function ExportAggregateScripts(ByVal connectionString As DatabaseConnectionStructure, ByRef sqlScripts As ArrayList) As Integer
        Dim alterModeInt As Integer = 0
        Dim databaseId As Integer = 0
        Dim dbPath As String = ""
        Dim databaseRecordLastModifiedDate As Date = Nothing
        ' Holds SqlScriptStructure entries and is handed to sqlScripts only after every aggregate
        ' is processed, so the caller's list is untouched on any failure.
        Dim sqlScriptList As New ArrayList
        ' Reused for every aggregate and cleared before each one is scripted.
        Dim sqlStringBuilder As New StringBuilder()
        Dim connectionTester As New ServerConnectionTester(sourceFilePath)
        Dim smoScripter As New Scripter
        Dim sqlServer As Microsoft.SqlServer.Management.Smo.Server
        Dim winAuth As Char
        Dim aggregate As UserDefinedAggregate
        Dim script As SqlScriptStructure
        Dim sourceCodeCollection As System.Collections.Specialized.StringCollection

        'Connect to the Database Specified
        Try
            If connectionTester.TestConnection(connectionString) < 0 Then
                ExportAggregateScripts = -1
                Exit Function
            End If

            dbPath = connectionString.SERVER & StringResolver.GetString(12097) & connectionString.SQL_SERVER_INSTANCE

            databaseId = connectionString.KEY
            sqlServer = New Microsoft.SqlServer.Management.Smo.Server(dbPath)
            winAuth = connectionString.WINDOWS_AUTHENTICATION

            If Not winAuth.Equals(Convert.ToChar(enTrue.one)) Then
                sqlServer.ConnectionContext.LoginSecure = False
                sqlServer.ConnectionContext.Login = connectionString.USER_ID
                sqlServer.ConnectionContext.Password = connectionString.PASSWORD
            Else
                sqlServer.ConnectionContext.LoginSecure = True
            End If

            smoScripter = New Scripter(sqlServer)

            'https://msdn.microsoft.com/en-us/library/ms162864(v=sql.130).aspx<--See for additional options
            smoScripter.Options.ScriptDrops = False
            ' With dependencies, indexes and constraints turned off, each Script call yields only
            ' the aggregate's own statements.
            smoScripter.Options.WithDependencies = False
            smoScripter.Options.Indexes = False
            smoScripter.Options.DriAllConstraints = False

            Dim userDefinedAggregates As UserDefinedAggregateCollection = smoScripter.Server.Databases(connectionString.DATABASE).UserDefinedAggregates

            For Each aggregate In userDefinedAggregates
                sourceCodeCollection = New System.Collections.Specialized.StringCollection()

                ' Each aggregate is scripted alone through a one-element Urn array before its
                ' change status is known, so unchanged aggregates are scripted too and then
                ' discarded.
                sourceCodeCollection = smoScripter.Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {aggregate.Urn})

                'Reset changes to module
                sqlStringBuilder.Clear()

                'Get User Defined Aggregate Script
                For Each stringLine As String In sourceCodeCollection
                    ' Lines are joined with a single space instead of line breaks, so the stored
                    ' script is one line, and the trailing space is trimmed when it is stored.
                    sqlStringBuilder.Append(stringLine & Space(1))
                Next

                'Determine if the database object has been changed, possibly-inaccurate, but close 99%
                alterModeInt = TestModuleChangeStatus(databaseId, aggregate.Name, databaseRecordLastModifiedDate)

                ' A lookup failure returns -1 at once and drops the scripts gathered for earlier
                ' aggregates.
                If alterModeInt = -1 Then
                    'There was an error -----------
                    ExportAggregateScripts = -1
                    Exit Function
                End If

                ' Uses the same rule as the counting function: a -2 lookup result or a later SMO
                ' date marks the aggregate as changed.
                If alterModeInt = -2 Or aggregate.DateLastModified > databaseRecordLastModifiedDate Then
                    'Return the Module Text
                    '-----------------------------------------------------
                    script = New SqlScriptStructure()
                    ' Schema and name are trimmed so the stored identifiers carry no surrounding
                    ' spaces.
                    script.SQL_SCHEMA_NAME = aggregate.Schema.ToString().Trim()
                    script.SQL_MODULE_NAME = aggregate.Name.ToString().Trim()
                    script.SQL_MODULE_TYPE = "UDT"
                    script.SQL_SCRIPT = sqlStringBuilder.ToString().Trim()
                    sqlScriptList.Add(script)
                End If
            Next

            ' Replaces the caller's list reference with the newly built list, which can be empty
            ' when nothing has changed.
            sqlScripts = sqlScriptList
        Catch ex As Exception
            WriteErrorLog(connectionString.KEY, "E", "Unable to script the changed aggregates", "AggregateScriptExporter", "ExportAggregateScripts", ex.Message, ex.StackTrace)
            ExportAggregateScripts = -1
            Exit Function
        End Try
        ' Reached only when the Try finished without an exception or an early exit, so 0 means
        ' sqlScripts holds every changed aggregate.
        Return 0
    End Function
    ''' <summary>
    ''' Gets the date the object was last scripted
    ''' </summary>
    ''' <param name="connectionString">The key of the database connection</param>
    ''' <param name="objectName">The Name of the object which is to be scripted</param>
    ''' <param name="dateLastModified">Receives the date the object was last scripted</param>
    ''' <returns>-1 for error</returns>
    Private Function TestModuleChangeStatus(ByVal connectionString As Integer, ByVal objectName As String, ByRef dateLastModified As Date) As Integer
        ' Creates a new SqlClient data access object on each call, so each aggregate gets its own
        ' lookup. The integer argument is the connection key. The result of GetStartedTime is
        ' returned unchanged: callers stop on -1 and treat -2 as changed, and the recorded date
        ' arrives through dateLastModified.
        Dim dataAccess As New SourceControlDataAccess("SqlClient", sourceFilePath)

        TestModuleChangeStatus = dataAccess.GetStartedTime(connectionString, objectName, dateLastModified)
        Exit Function
    End Function
    ''' <summary>
    ''' Writes an error to the message log
    ''' </summary>
    ''' <returns>-1 for error, 0 for completion with no errors</returns>
    Private Function WriteErrorLog(ByVal databaseConnectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal errorMessage As String, ByVal errorStackTrace As String) As Integer
        Dim messageLog As MessageLogStruct
        Dim messageLogRepository As New MessageLogRepository2(sourceFilePath)

        ' Each argument is copied into its matching MessageLogStruct field before the insert.
        messageLog = New MessageLogStruct()
        messageLog.DATABASE_CONNECTION_KEY = databaseConnectionKey
        messageLog.MESSAGE_TYPE_CODE = messageTypeCode
        messageLog.GENERIC_MESSAGE = genericMessage
        messageLog.MODULE_NAME = moduleName
        messageLog.MODULE_METHOD = moduleMethod
        messageLog.ERROR_EXCEPTION_MESSAGE = errorMessage
        messageLog.ERROR_EXCEPTION_STACK_TRACE = errorStackTrace

        ' The insert goes through MessageLogRepository2, and a False result from it becomes -1.
        If Not messageLogRepository.InsertMessage(messageLog) Then
            Return -1
        End If
        Return 0
    End Function
#End Region
End Class
