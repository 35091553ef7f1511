' Finds the user views in a SQL Server database that changed after their recorded sync time, and
' either counts them or scripts them into SqlScriptStructure records. Both public methods test the
' connection first, then build an SMO Server using either a SQL login or integrated security. They
' then walk the database's views, skipping system objects, and ask GetLastSyncTime for each view's
' stored sync time. Exceptions are logged through LogError with the connection key and reported as
' -1.
Imports System.Collections.Specialized
Imports System.Text
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Microsoft.SqlServer.Management.Smo
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures.SMO

Friend Class ViewScriptExporter
    ''' <summary>
    ''' Used by the connection tester, the sync-time data access and the message log repository; the
    ''' target server itself is reached through the DatabaseConnectionStructure fields.
    ''' </summary>
    Private _connectionString As String = ""

    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Returns the number of modified user views and also writes it to modifiedCount. It returns -1
    ''' on a failed connection test, a failed lookup or an exception, and in those cases
    ''' modifiedCount is left unchanged. Example: with one view that has lookup result -2, one
    ''' changed after its sync time and one unchanged, the result is 2.
    ''' </summary>
    Friend Function CountModifiedViews(ByVal connection As DatabaseConnectionStructure, ByRef modifiedCount As Integer) As Integer

        Dim result As Integer
        Dim lookupResult As Integer
        Dim connectionKey As Integer
        Dim count As Integer
        Dim lastSyncTime As DateTime
        Dim viewScripter As New Scripter()
        Dim views As ViewCollection
        Dim tester As New ServerConnectionTester(_connectionString)
        Dim serverName As String = ""
        Dim sqlServer As Server
        Dim windowsAuthentication As Char

        Try
            ' A negative test result ends the call before any SMO objects are built.
            If tester.TestConnection(connection) < 0 Then
                Return -1
            End If

            ' The server name is the SERVER field, then a resolved string, then the instance name.
            serverName = connection.SERVER & StringResolver.GetString(12097) & connection.SQL_SERVER_INSTANCE
            connectionKey = connection.KEY
            sqlServer = New Server(serverName)
            windowsAuthentication = connection.WINDOWS_AUTHENTICATION

            ' A SQL login with the stored user ID and password is used only when
            ' WINDOWS_AUTHENTICATION equals the resolved character. Any other value selects
            ' integrated security.
            If windowsAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                sqlServer.ConnectionContext.LoginSecure = False
                sqlServer.ConnectionContext.Login = connection.USER_ID
                sqlServer.ConnectionContext.Password = connection.PASSWORD
            Else
                sqlServer.ConnectionContext.LoginSecure = True
            End If

            viewScripter = New Scripter(sqlServer)
            viewScripter.Options.ScriptDrops = False
            viewScripter.Options.WithDependencies = True
            viewScripter.Options.Indexes = True
            viewScripter.Options.DriAllConstraints = True

            views = viewScripter.Server.Databases(connection.DATABASE).Views

            For Each currentView As View In views
                If currentView.IsSystemObject = True Then
                    'Skip because we do not need to version-control system objects
                Else
                    ' A -1 from the lookup aborts the whole count immediately. Nothing is logged
                    ' for it, since it is a return and not an exception.
                    lookupResult = GetLastSyncTime(connectionKey, currentView.Name, lastSyncTime)
                    If lookupResult = -1 Then
                        Return -1
                    End If
                    ' A lookup result of -2 counts the view as modified whatever its timestamps.
                    ' Otherwise the view counts only when DateLastModified is strictly later than
                    ' the stored sync time.
                    If lookupResult = -2 Or currentView.DateLastModified > lastSyncTime Then
                        count = count + 1
                    End If
                End If
            Next

            modifiedCount = count
            result = count
        Catch ex As Exception
            LogError(connection.KEY, StringResolver.GetString(17747), StringResolver.GetString(89647), StringResolver.GetString(90052), StringResolver.GetString(90093), ex.Message, ex.StackTrace)
            result = -1
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Returns 0 and sets scripts to one record per modified user view, or returns -1 on failure.
    ''' scripts is assigned only after the loop finishes, so a failure part-way leaves the caller's
    ''' list untouched.
    ''' </summary>
    Friend Function GetModifiedViewScripts(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer

        Dim connectionKey As Integer
        Dim lookupResult As Integer
        Dim lastSyncTime As DateTime
        Dim modifiedScripts As New ArrayList
        Dim scriptText As New StringBuilder
        Dim tester As New ServerConnectionTester(_connectionString)
        Dim viewScripter As New Scripter()
        Dim views As ViewCollection
        Dim scriptStructure As SqlScriptStructure
        Dim scriptLines As StringCollection
        Dim currentView As View
        Dim serverName As String = ""
        Dim sqlServer As Server
        Dim windowsAuthentication As Char

        Try
            If tester.TestConnection(connection) < 0 Then
                Return -1
            End If

            serverName = connection.SERVER & StringResolver.GetString(12097) & connection.SQL_SERVER_INSTANCE
            connectionKey = connection.KEY
            sqlServer = New Server(serverName)
            windowsAuthentication = connection.WINDOWS_AUTHENTICATION

            If windowsAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                sqlServer.ConnectionContext.LoginSecure = False
                sqlServer.ConnectionContext.Login = connection.USER_ID
                sqlServer.ConnectionContext.Password = connection.PASSWORD
            Else
                sqlServer.ConnectionContext.LoginSecure = True
            End If

            viewScripter = New Scripter(sqlServer)
            viewScripter.Options.ScriptDrops = False
            ' With dependencies, indexes and constraints switched off, each script holds only the
            ' view's own definition.
            viewScripter.Options.WithDependencies = False
            viewScripter.Options.Indexes = False
            viewScripter.Options.DriAllConstraints = False

            views = viewScripter.Server.Databases(connection.DATABASE).Views

            For Each currentView In views
                If currentView.IsSystemObject = True Then
                    'Skip because we do not need to version-control system objects
                Else
                    scriptLines = New StringCollection()
                    ' Every user view is scripted before its sync time is checked, so unchanged
                    ' views are scripted too and then discarded.
                    scriptLines = viewScripter.Script(New Urn() {currentView.Urn})
                    ' The shared builder must be cleared for each view, or scripts would
                    ' accumulate across views. Lines are joined with one space each, so two
                    ' returned lines "A" and "B" become "A B " and then "A B" after Trim.
                    scriptText.Clear()
                    For Each scriptLine As String In scriptLines
                        scriptText.Append(scriptLine & Space(1))
                    Next

                    lookupResult = GetLastSyncTime(connectionKey, currentView.Name, lastSyncTime)
                    If lookupResult = -1 Then
                        Return -1
                    End If

                    If lookupResult = -2 Or currentView.DateLastModified > lastSyncTime Then

                        ' The record is a structure, so resetting it to Nothing clears the
                        ' previous view's field values. Adding it to the ArrayList boxes a copy,
                        ' which keeps each added entry independent of later iterations.
                        scriptStructure = Nothing

                        scriptStructure.SQL_SCHEMA_NAME = currentView.Schema.ToString().Trim()
                        scriptStructure.SQL_MODULE_NAME = currentView.Name.ToString().Trim()
                        scriptStructure.SQL_MODULE_TYPE = StringResolver.GetString(26020)
                        scriptStructure.SQL_SCRIPT = scriptText.ToString().Trim()

                        modifiedScripts.Add(scriptStructure)

                    End If
                End If
            Next

            scripts = modifiedScripts
        Catch ex As Exception
            LogError(connection.KEY, StringResolver.GetString(17747), StringResolver.GetString(89993), StringResolver.GetString(90052), StringResolver.GetString(90029), ex.Message, ex.StackTrace)
            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Creates a new data access object on each call and passes its result code straight through.
    ''' Callers treat -1 as failure and -2 as "always modified".
    ''' </summary>
    Private Function GetLastSyncTime(ByVal connectionKey As Integer, ByVal moduleName As String, ByRef lastSyncTime As DateTime) As Integer

        Dim dataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), _connectionString)

        Return dataAccess.GetLastSyncTime(connectionKey, moduleName, lastSyncTime)

    End Function

    ''' <summary>
    ''' Fills a message record from the arguments and inserts it, returning -1 if the insert reports
    ''' failure and 0 otherwise. Both callers ignore this result.
    ''' </summary>
    Private Function LogError(ByVal connectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal exceptionMessage As String, ByVal exceptionStackTrace As String) As Integer

        Dim messageLog As MessageLogStruct = Nothing
        Dim repository As New MessageLogRepository2(_connectionString)

        messageLog = Nothing
        messageLog.DATABASE_CONNECTION_KEY = connectionKey
        messageLog.MESSAGE_TYPE_CODE = messageTypeCode
        messageLog.GENERIC_MESSAGE = genericMessage
        messageLog.MODULE_NAME = moduleName
        messageLog.MODULE_METHOD = moduleMethod
        messageLog.ERROR_EXCEPTION_MESSAGE = exceptionMessage
        messageLog.ERROR_EXCEPTION_STACK_TRACE = exceptionStackTrace

        If Not repository.InsertMessage(messageLog) Then
            Return -1
        End If

        Return 0

    End Function

End Class
