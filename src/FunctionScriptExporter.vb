' Counts and scripts the non-system user-defined functions of one configured database through SMO,
' keeping only those changed since the last recorded upgrade. Both entry points first test the
' connection, then build an SMO Server from the server and instance fields, pick SQL or integrated
' login and walk the database's function collection. For each function they ask
' RetrieveLastUpgradeDate for a stored date. A result of -1 ends the walk with -1, while -2 or a
' newer DateLastModified selects the function. Exceptions are written to the message log through
' RegisterLogAndError and reported as -1.
Imports System.Text
Imports System.Collections.Specialized
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

Class FunctionScriptExporter
    ''' <summary>
    ''' Used for the connection test, the upgrade-date lookup and the message log, but not for the
    ''' SMO connection, which is built from the key's fields.
    ''' </summary>
    Private mSqlConnectionString As String = ""

    Public Sub New(sqlConnectionString As String)
        Me.mSqlConnectionString = sqlConnectionString
    End Sub

    ''' <summary>
    ''' Returns the number of functions that ExportFunctionScripts would select and also copies it
    ''' into recordsCount; when -1 is returned, recordsCount keeps its incoming value.
    ''' </summary>
    Friend Function CountModifiedFunctions(objDatabaseConnectionKey As DatabaseConnectionStructure, ByRef recordsCount As Integer) As Integer

        Dim lastUpgradeId As Integer = 0
        Dim intRecordsCount As Integer = 0
        Dim dtLastUpgradeDate As DateTime = Nothing
        Dim objConnectionTester As New ServerConnectionTester(mSqlConnectionString)
        Dim objScripter As New Scripter
        Dim objServer As Server
        Dim objUserDefinedFunction As UserDefinedFunction
        Dim objUserDefinedFunctionCollection As UserDefinedFunctionCollection
        Dim chrTrustedConnection As Char
        Dim strWhere As String = ""
        Dim strServer As String = ""

        Try

            ' A negative test result ends the call before any SMO object is created.
            If objConnectionTester.TestConnection(objDatabaseConnectionKey) < 0 Then
                Return -1
            End If

            ' The SMO server name is SERVER and SQL_SERVER_INSTANCE joined by a resolved separator
            ' string.
            strServer = objDatabaseConnectionKey.SERVER + StringResolver.GetString(12097) + objDatabaseConnectionKey.SQL_SERVER_INSTANCE

100:        objServer = New Server(strServer)

120:        chrTrustedConnection = objDatabaseConnectionKey.WINDOWS_AUTHENTICATION

            ' When the WINDOWS_AUTHENTICATION character equals the resolved flag character, a SQL
            ' Server login with USER_ID and PASSWORD is used; any other character selects
            ' integrated security.
            If chrTrustedConnection.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                objServer.ConnectionContext.LoginSecure = False
200:            objServer.ConnectionContext.Login = objDatabaseConnectionKey.USER_ID
210:            objServer.ConnectionContext.Password = objDatabaseConnectionKey.PASSWORD
            Else
                objServer.ConnectionContext.LoginSecure = True
            End If

220:        objScripter = New Scripter(objServer)

230:        objScripter.Options.ScriptDrops = False
240:        objScripter.Options.WithDependencies = True
250:        objScripter.Options.Indexes = True
260:        objScripter.Options.DriAllConstraints = True

300:        objUserDefinedFunctionCollection = objScripter.Server.Databases(objDatabaseConnectionKey.DATABASE).UserDefinedFunctions

400:        For Each objUserDefinedFunction In objUserDefinedFunctionCollection

                ' System functions are skipped and never counted.
                If objUserDefinedFunction.IsSystemObject = True Then Continue For

500:            lastUpgradeId = Me.RetrieveLastUpgradeDate(objDatabaseConnectionKey.KEY, objUserDefinedFunction.Name, dtLastUpgradeDate)

                ' Only -1 is handled here; any other value, including 0 and -2, falls through to
                ' the date test.
                Select Case lastUpgradeId

                    Case Is = -1
                        Return -1

                End Select

600:            If lastUpgradeId = -2 Or objUserDefinedFunction.DateLastModified > dtLastUpgradeDate Then
                    intRecordsCount = intRecordsCount + 1
                End If

            Next

            ' For example, five user functions, where two have a DateLastModified after their
            ' stored date and one has a lookup result of -2, give 3 here, and the same 3 is
            ' returned.
            recordsCount = intRecordsCount

            Return intRecordsCount

        Catch ex As Exception
1000:       RegisterLogAndError(objDatabaseConnectionKey.KEY, StringResolver.GetString(17747), StringResolver.GetString(88568),
            StringResolver.GetString(88448), StringResolver.GetString(88409), ex.Message, ex.StackTrace)
1001:       Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds one SqlScriptStructure per selected function and hands the list back through
    ''' objSqlScriptCollection; returns 0 on success and -1 on a failed connection test, a -1 lookup
    ''' or an exception.
    ''' </summary>
    Friend Function ExportFunctionScripts(objDatabaseConnectionKey As DatabaseConnectionStructure, ByRef objSqlScriptCollection As ArrayList) As Integer

        Dim lastUpgradeId As Integer = 0
        Dim dtLastUpgradeDate As DateTime = Nothing
        Dim objSqlScriptList As New ArrayList()
        Dim strSql As StringBuilder = New StringBuilder()
        Dim objConnectionTester As New ServerConnectionTester(mSqlConnectionString)
        Dim objScripter As New Scripter
        Dim objSqlScript As SqlScriptStructure
        Dim objUserDefinedFunction As UserDefinedFunction
        Dim objUserDefinedFunctionCollection As UserDefinedFunctionCollection
        Dim objServer As Server
        Dim chrTrustedConnection As Char
        Dim strServer As String = ""

        Try

            If objConnectionTester.TestConnection(objDatabaseConnectionKey) < 0 Then
                Return -1
            End If

            strServer = objDatabaseConnectionKey.SERVER + StringResolver.GetString(12097) + objDatabaseConnectionKey.SQL_SERVER_INSTANCE

100:        objServer = New Server(strServer)

120:        chrTrustedConnection = objDatabaseConnectionKey.WINDOWS_AUTHENTICATION

            If chrTrustedConnection.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                objServer.ConnectionContext.LoginSecure = False
200:            objServer.ConnectionContext.Login = objDatabaseConnectionKey.USER_ID
210:            objServer.ConnectionContext.Password = objDatabaseConnectionKey.PASSWORD
            Else
                objServer.ConnectionContext.LoginSecure = True
            End If

220:        objScripter = New Scripter(objServer)

230:        objScripter.Options.ScriptDrops = False
240:        objScripter.Options.WithDependencies = False
250:        objScripter.Options.Indexes = False
260:        objScripter.Options.DriAllConstraints = False

400:        objUserDefinedFunctionCollection = objScripter.Server.Databases(objDatabaseConnectionKey.DATABASE).UserDefinedFunctions

500:        For Each objUserDefinedFunction In objUserDefinedFunctionCollection

                Dim objDescriptions As StringCollection
                Dim objDescription As String

                ' Scripter.Script takes an array of URNs, so a one-element array is filled with
                ' the current function's URN.
                Dim urns(0) As Urn

                If objUserDefinedFunction.IsSystemObject = True Then Continue For

                ' Each function is scripted before its date is checked, and the returned
                ' statements are joined with one space each; the trailing space is trimmed later,
                ' so statements "A" and "B" become "A B". Clearing the builder per function keeps
                ' scripts from running together.
                objDescriptions = New StringCollection

600:            urns(0) = objUserDefinedFunction.Urn
602:            objDescriptions = objScripter.Script(urns)
604:            strSql.Clear()

606:            For Each objDescription In objDescriptions
608:                strSql.Append(objDescription + Space(1))
                Next

610:            lastUpgradeId = Me.RetrieveLastUpgradeDate(objDatabaseConnectionKey.KEY, objUserDefinedFunction.Name, dtLastUpgradeDate)

                ' A -1 lookup returns at once and discards the scripts gathered so far.
                Select Case lastUpgradeId

                    Case Is = -1
                        Return -1

                End Select

620:            If lastUpgradeId = -2 Or objUserDefinedFunction.DateLastModified > dtLastUpgradeDate Then

622:                objSqlScript = New SqlScriptStructure

630:                With objSqlScript
632:                    .SQL_SCHEMA_NAME = objUserDefinedFunction.Schema.ToString.Trim()
634:                    .SQL_TABLE_NAME = objUserDefinedFunction.Name.ToString.Trim()
636:                    .SQL_MODULE_NAME = objUserDefinedFunction.Name.ToString.Trim()
638:                    .SQL_MODULE_TYPE = StringResolver.GetString(88095)
640:                    .SQL_SCRIPT = strSql.ToString.Trim()
                    End With

650:                objSqlScriptList.Add(objSqlScript)

                End If

            Next

            ' The caller's list is replaced only after the whole walk succeeds; any early return
            ' leaves it as it was passed in.
            objSqlScriptCollection = objSqlScriptList

        Catch ex As Exception
1000:       RegisterLogAndError(objDatabaseConnectionKey.KEY, StringResolver.GetString(17747), StringResolver.GetString(88436),
            StringResolver.GetString(88448), StringResolver.GetString(88379), ex.Message, ex.StackTrace)
1001:       Return -1
        End Try

        ' Zero means success even when no function was selected and the list is empty.
        Return 0

    End Function

    ''' <summary>
    ''' Delegates to SourceControlDataAccess.GetLastAccessTime, keyed by the instance configuration
    ''' key and the function name. That call fills dtLastUpgradeDate by reference, and its integer
    ''' result drives the -1 and -2 handling in both callers.
    ''' </summary>
    Private Function RetrieveLastUpgradeDate(sqlServerInstanceConfigKey As Integer, strSqlApplicationModuleCode As String, ByRef dtLastUpgradeDate As DateTime) As Integer

        Dim objLastUpgradeData As New SourceControlDataAccess(StringResolver.GetString(19666), mSqlConnectionString)
        Return objLastUpgradeData.GetLastAccessTime(sqlServerInstanceConfigKey, strSqlApplicationModuleCode, dtLastUpgradeDate)

    End Function

    ''' <summary>
    ''' Writes one message log entry with the given key, codes and exception text, returning 0 when
    ''' InsertMessage reports success and -1 otherwise; both callers return -1 whatever this
    ''' returns.
    ''' </summary>
    Private Function RegisterLogAndError(databaseConnectionKey As Integer, messageTypeCode As String, genericMessage As String, moduleName As String, moduleMethod As String, strErrorExceptionMessage As String, strUniqueExceptionStackTrace As String) As Integer

        Dim objMessageLogData As New MessageLogRepository2(mSqlConnectionString)
        Dim objMessageLog As New MessageLogStruct

        With objMessageLog
200:        .DATABASE_CONNECTION_KEY = databaseConnectionKey
202:        .MESSAGE_TYPE_CODE = messageTypeCode
204:        .GENERIC_MESSAGE = genericMessage
206:        .MODULE_NAME = moduleName
208:        .MODULE_METHOD = moduleMethod
210:        .ERROR_EXCEPTION_MESSAGE = strErrorExceptionMessage
212:        .ERROR_EXCEPTION_STACK_TRACE = strUniqueExceptionStackTrace
        End With

214:    If objMessageLogData.InsertMessage(objMessageLog) Then
            Return 0
        Else
            Return -1
        End If

    End Function

End Class
