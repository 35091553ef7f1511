' Reads and writes script-run records in a SQL Server Compact database using parameterized
' statements whose text is built from resolved string fragments. LoadScriptList fills the script
' structures with RECORD_KEY and other fields. LoadScriptText needs that key to add each script's
' text. ExecuteScripts then consumes SQL_SCRIPT, and RecordExecution runs one more keyed statement
' on the same caller-supplied connection and transaction. Version numbering and the per-version
' follow-up work go to ScriptRunner2, which receives the settings connection string read in the
' constructor. Exceptions caught in these methods are written to the message log and reported to
' the caller as -1 instead of being rethrown.
Imports System.Data.SqlServerCe

Class ScriptRunner3

#Region "Variables"

    ''' <summary>
    ''' Read from the application settings in the constructor. It is used only as the first argument
    ''' handed on to ScriptRunner2, never for this class's own queries.
    ''' </summary>
    Private msSettingsConnectionString As String = ""
    ''' <summary>
    ''' Connection string behind every query, writer, ScriptRunner2 instance and message-log
    ''' repository this class creates.
    ''' </summary>
    Private msConnectionString As String

#End Region

#Region "Constants"



#End Region

#Region "Enums"

#End Region

#Region "Properties"

#End Region

#Region "Events"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Setup constructor passing the connection string
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(ByVal psConnectionString As String)

        MyBase.New()

        Dim settings As SettingsStore

        msConnectionString = ""
        settings = New SettingsStore()
        ' Looks up a settings option under a resolved key and converts its Object value with CStr
        ' before storing it for the ScriptRunner2 calls.
        msSettingsConnectionString = CStr(settings.Options(StringResolver.GetString(30838)))
        msConnectionString = psConnectionString

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Gets the date a module was last run for a connection
    ''' </summary>
    ''' <param name="connectionKey"></param>
    ''' <param name="moduleName"></param>
    ''' <param name="lastRunDate"></param>
    ''' <returns>0 found, -2 no date, -1 error</returns>
    ''' <remarks></remarks>
    Friend Function GetLastRunDate(ByVal connectionKey As Integer, ByVal moduleName As String, ByRef lastRunDate As DateTime) As Integer

        Dim returnValue As Integer
        Dim alFunctionParameter As ArrayList
        Dim SQLStatement As System.Text.StringBuilder
        Dim dataAccess As SqlCeDataAccess
        Dim keyParameter As QueryParameter
        Dim moduleParameter As QueryParameter
        Dim dateValue As Object = Nothing

        SQLStatement = New System.Text.StringBuilder
        alFunctionParameter = New ArrayList
        dataAccess = New SqlCeDataAccess()

        ' The statement is four resolved fragments joined in order. Trim at execution removes
        ' whitespace left at either end by the fragments.
        SQLStatement.Append(StringResolver.GetString(40087))
        SQLStatement.Append(StringResolver.GetString(40154))
        SQLStatement.Append(StringResolver.GetString(40822))
        SQLStatement.Append(StringResolver.GetString(40185))

        ' The two parameters carry resolved names that the statement text must reference. The
        ' module name goes as NVarChar sized 200.
        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        keyParameter.Value = connectionKey
        alFunctionParameter.Add(keyParameter)

        moduleParameter = New QueryParameter
        moduleParameter.DataType = SqlDbType.NVarChar
        moduleParameter.ParameterName = StringResolver.GetString(40744)
        moduleParameter.Size = 200
        moduleParameter.Value = moduleName
        alFunctionParameter.Add(moduleParameter)

        Try

            ' Only the first column of the first row is read. An exception here, or in the date
            ' conversion below, lands in the Catch.
            dateValue = dataAccess.QueryScalarWithParameters(msConnectionString, SQLStatement.ToString().Trim(), alFunctionParameter)

            ' A Nothing or DBNull result means there is no recorded date and gives -2. lastRunDate is
            ' assigned only when 0 is returned; otherwise the caller's value is left unchanged.
            If dateValue IsNot Nothing AndAlso Not dateValue.Equals(DBNull.Value) Then
                ' Because Convert.ToDateTime runs inside the Try, a stored value that cannot
                ' convert gives -1 instead of throwing to the caller.
                lastRunDate = Convert.ToDateTime(dateValue)
                Return 0
            End If

            returnValue = -2

        Catch ex As Exception

            ' The logging result is ignored. The caller sees only -1, and lastRunDate keeps the
            ' value it had on entry.
            Call LogException(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(40099), StringResolver.GetString(40049), StringResolver.GetString(40033), ex.Message, ex.StackTrace)
            returnValue = -1

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Loads the list of scripts that need to be executed against the database
    ''' </summary>
    ''' <param name="useFullQuery"></param>
    ''' <param name="connectionKey"></param>
    ''' <param name="scriptList"></param>
    ''' <returns>Number of scripts loaded, -1 on error</returns>
    ''' <remarks></remarks>
    Friend Function LoadScriptList(ByVal useFullQuery As Boolean, ByVal connectionKey As Integer, ByRef scriptList As ArrayList) As Integer

        Dim returnValue As Integer
        Dim SQLStatement As System.Text.StringBuilder
        Dim alFunctionParameter As ArrayList
        Dim dataAccess As SqlCeDataAccess
        Dim keyParameter As QueryParameter
        Dim dataReader As SqlCeDataReader = Nothing
        Dim script As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure
        Dim rowCount As Integer = 0

        SQLStatement = New System.Text.StringBuilder
        alFunctionParameter = New ArrayList
        dataAccess = New SqlCeDataAccess()

        ' Both statement variants start with the same four fragments. Only the connection-key
        ' parameter is supplied below, so whichever variant is chosen can reference no other
        ' parameter.
        If useFullQuery Then

            SQLStatement.Append(StringResolver.GetString(39994))
            SQLStatement.Append(StringResolver.GetString(40286))
            SQLStatement.Append(StringResolver.GetString(41903))
            SQLStatement.Append(StringResolver.GetString(41660))
            SQLStatement.Append(StringResolver.GetString(40262))
            SQLStatement.Append(StringResolver.GetString(40822))
            SQLStatement.Append(StringResolver.GetString(41173))
            SQLStatement.Append(StringResolver.GetString(6585))
            SQLStatement.Append(StringResolver.GetString(41574))
            SQLStatement.Append(StringResolver.GetString(41678))
            SQLStatement.Append(StringResolver.GetString(40441))
            SQLStatement.Append(StringResolver.GetString(41792))
            SQLStatement.Append(StringResolver.GetString(7970))
            SQLStatement.Append(StringResolver.GetString(41934))
            SQLStatement.Append(StringResolver.GetString(41974))
            SQLStatement.Append(StringResolver.GetString(41872))
            SQLStatement.Append(StringResolver.GetString(40223))
            SQLStatement.Append(StringResolver.GetString(40232))
            SQLStatement.Append(StringResolver.GetString(41559))
            SQLStatement.Append(StringResolver.GetString(39976))

        Else

            SQLStatement.Append(StringResolver.GetString(39994))
            SQLStatement.Append(StringResolver.GetString(40286))
            SQLStatement.Append(StringResolver.GetString(41903))
            SQLStatement.Append(StringResolver.GetString(41660))
            SQLStatement.Append(StringResolver.GetString(40154))
            SQLStatement.Append(StringResolver.GetString(40822))
            SQLStatement.Append(StringResolver.GetString(40232))
            SQLStatement.Append(StringResolver.GetString(41184))

        End If

        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        keyParameter.Value = connectionKey
        alFunctionParameter.Add(keyParameter)

        Try

            ' Rows are appended to the list passed in, which is not cleared first, so the return
            ' value counts only rows added by this call. A Nothing list raises inside the Try and
            ' gives -1.
            dataReader = dataAccess.QueryReaderWithParameters(msConnectionString, SQLStatement.ToString().Trim(), alFunctionParameter)

            While dataReader.Read()

                script = New SQLServer.SourceControl.Structures.SMO.SqlScriptStructure

                ' Each column passes through ToString and Trim before conversion, so a DBNull
                ' column becomes an empty string that fails to convert and sends the whole call to
                ' the Catch. Scripts added before that row stay in the list.
                script.RECORD_KEY = Convert.ToInt32(dataReader.Item(StringResolver.GetString(41071)).ToString().Trim())
                script.SQL_VERSION_NO = CInt(dataReader.Item(StringResolver.GetString(41138)).ToString().Trim())
                script.SQL_MODULE_NAME = dataReader.Item(StringResolver.GetString(41087)).ToString().Trim()
                ' CDate parses the text form of the creation date using the current culture's date
                ' format.
                script.SQL_CREATION_DATE = CDate(dataReader.Item(StringResolver.GetString(41055)).ToString().Trim())

                scriptList.Add(script)

                rowCount = rowCount + 1

            End While

            ' The reader is closed here on success. The Finally also disposes it, which covers the
            ' path where Read or a column conversion throws.
            dataReader.Close()
            dataReader.Dispose()

            ' For example, three returned rows give 3 and no rows give 0, which callers can tell
            ' apart from the -1 failure code.
            returnValue = rowCount

        Catch ex As Exception

            Call LogException(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(41061), StringResolver.GetString(40049), StringResolver.GetString(41002), ex.Message, ex.StackTrace)
            returnValue = -1

        Finally

            If dataReader IsNot Nothing Then
                dataReader.Dispose()
            End If

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Loads the text of a script by its record key
    ''' </summary>
    ''' <param name="connectionKey"></param>
    ''' <param name="sqlScriptStructure"></param>
    ''' <returns>0 success, -1 error</returns>
    ''' <remarks></remarks>
    Friend Function LoadScriptText(ByVal connectionKey As Integer, ByRef sqlScriptStructure As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure) As Integer

        Dim returnValue As Integer
        Dim alFunctionParameter As ArrayList
        Dim SQLStatement As System.Text.StringBuilder
        Dim dataAccess As SqlCeDataAccess
        Dim keyParameter As QueryParameter
        Dim recordParameter As QueryParameter
        Dim dataReader As SqlCeDataReader = Nothing
        Dim scriptValue As String = ""

        SQLStatement = New System.Text.StringBuilder
        alFunctionParameter = New ArrayList
        dataAccess = New SqlCeDataAccess()

        ' The statement is keyed by both the connection key and the structure's RECORD_KEY, so the
        ' structure passed in must already carry the key that LoadScriptList sets.
        SQLStatement.Append(StringResolver.GetString(41422))
        SQLStatement.Append(StringResolver.GetString(40154))
        SQLStatement.Append(StringResolver.GetString(40822))
        SQLStatement.Append(StringResolver.GetString(41463))

        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        keyParameter.Value = connectionKey
        alFunctionParameter.Add(keyParameter)

        recordParameter = New QueryParameter
        recordParameter.DataType = SqlDbType.Int
        recordParameter.ParameterName = StringResolver.GetString(2181)
        recordParameter.Value = sqlScriptStructure.RECORD_KEY
        alFunctionParameter.Add(recordParameter)

        Try

            dataReader = dataAccess.QueryReaderWithParameters(msConnectionString, SQLStatement.ToString().Trim(), alFunctionParameter)

            ' Only the first row is read. If none come back, scriptValue stays empty and the
            ' method still returns 0 with SQL_SCRIPT set to an empty string.
            While dataReader.Read()

                scriptValue = dataReader.Item(StringResolver.GetString(41352)).ToString().Trim()

                Exit While

            End While

            ' Written through the ByRef argument so the caller's own variable receives the text.
            sqlScriptStructure.SQL_SCRIPT = scriptValue

            dataReader.Close()
            dataReader.Dispose()

            Return 0

        Catch ex As Exception
            ' With no Finally block here, the reader is closed on the failure path in this Catch.
            ' SQL_SCRIPT is left unchanged when the exception comes before the assignment above.
            If dataReader IsNot Nothing Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            Call LogException(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(41406), StringResolver.GetString(40049), StringResolver.GetString(41292), ex.Message, ex.StackTrace)
            returnValue = -1

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Executes the scripts that are passed in.
    ''' Any exception halts the process and is returned to
    ''' the calling function.
    ''' </summary>
    ''' <param name="scriptsList"></param>
    ''' <param name="dbConnectionSetup"></param>
    ''' <param name="connection"></param>
    ''' <param name="sqlTransaction"></param>
    ''' <returns>Number of scripts run, -1 on error</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteScripts(ByVal scriptsList As ArrayList, _
                                   ByVal dbConnectionSetup As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, _
                                   ByRef connection As SqlCeConnection, _
                                   ByRef sqlTransaction As SqlCeTransaction) As Integer

        Dim keyParameter As QueryParameter
        Dim schemaParameter As QueryParameter
        Dim moduleParameter As QueryParameter
        Dim dateParameter As QueryParameter
        Dim versionParameter As QueryParameter
        Dim scriptParameter As QueryParameter
        Dim versionNumber As Integer = 0
        Dim executeResult As Integer = 0
        Dim scriptCount As Integer = 0
        Dim SQLStatement As New System.Text.StringBuilder()
        Dim alFunctionParameter As New ArrayList()
        Dim dataAccess As New SqlCeDataAccess()
        ' One writer serves the whole loop, and every statement runs on the caller's connection
        ' and transaction. Committing or rolling back is left to the caller.
        Dim databaseWriter As New DatabaseWriter(msConnectionString)

        ' Scripts run in list order. On the first failure the method returns -1 at once, and the
        ' work of earlier scripts stays inside the caller's transaction.
        For Each script As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure In scriptsList

            ' ScriptRunner2 fills versionNumber for each script before it is used as a parameter
            ' and to choose the follow-up step. A negative result stops the loop without this
            ' method writing a log entry.
            If GetNextVersionNumber(msSettingsConnectionString, dbConnectionSetup, script, versionNumber) < 0 Then
                Return -1
            End If

            ' The builder and parameter list are reused across iterations. Clearing them keeps one
            ' script's text and parameters from piling onto the next.
            SQLStatement.Clear()

            SQLStatement.Append(StringResolver.GetString(41252))
            SQLStatement.Append(StringResolver.GetString(3098))
            SQLStatement.Append(StringResolver.GetString(42693))
            SQLStatement.Append(StringResolver.GetString(42654))
            SQLStatement.Append(StringResolver.GetString(42631))
            SQLStatement.Append(StringResolver.GetString(42670))
            SQLStatement.Append(StringResolver.GetString(42540))
            SQLStatement.Append(StringResolver.GetString(42944))
            SQLStatement.Append(StringResolver.GetString(3976))
            SQLStatement.Append(StringResolver.GetString(3282))
            SQLStatement.Append(StringResolver.GetString(3310))
            SQLStatement.Append(StringResolver.GetString(9051))
            SQLStatement.Append(StringResolver.GetString(8998))
            SQLStatement.Append(StringResolver.GetString(41313))
            SQLStatement.Append(StringResolver.GetString(41230))
            SQLStatement.Append(StringResolver.GetString(42561))
            SQLStatement.Append(StringResolver.GetString(42523))
            SQLStatement.Append(StringResolver.GetString(9000))

            alFunctionParameter.Clear()

            keyParameter = New QueryParameter
            keyParameter.DataType = SqlDbType.Int
            keyParameter.ParameterName = StringResolver.GetString(6978)
            ' The key comes from the connection setup rather than from the script, so every script
            ' in one call is written under the same connection key.
            keyParameter.Value = dbConnectionSetup.KEY
            alFunctionParameter.Add(keyParameter)

            schemaParameter = New QueryParameter
            schemaParameter.DataType = SqlDbType.NVarChar
            schemaParameter.ParameterName = StringResolver.GetString(8832)
            schemaParameter.Size = 200
            schemaParameter.Value = script.SQL_SCHEMA_NAME
            alFunctionParameter.Add(schemaParameter)

            moduleParameter = New QueryParameter
            moduleParameter.DataType = SqlDbType.NVarChar
            moduleParameter.ParameterName = StringResolver.GetString(40744)
            moduleParameter.Size = 200
            moduleParameter.Value = script.SQL_MODULE_NAME
            alFunctionParameter.Add(moduleParameter)

            dateParameter = New QueryParameter
            dateParameter.DataType = SqlDbType.DateTime
            dateParameter.ParameterName = StringResolver.GetString(42984)
            ' Each script is stamped with the local time at which its parameters are built, so
            ' scripts in one call get slightly different times.
            dateParameter.Value = DateTime.Now
            alFunctionParameter.Add(dateParameter)

            versionParameter = New QueryParameter
            versionParameter.DataType = SqlDbType.Int
            versionParameter.ParameterName = StringResolver.GetString(42497)
            versionParameter.Value = versionNumber
            alFunctionParameter.Add(versionParameter)

            scriptParameter = New QueryParameter
            ' The script body is passed as NText with no Size set, unlike the name parameters
            ' sized 200.
            scriptParameter.DataType = SqlDbType.NText
            scriptParameter.ParameterName = StringResolver.GetString(42891)
            scriptParameter.Value = script.SQL_SCRIPT
            alFunctionParameter.Add(scriptParameter)

            Try

                ' The count rises before the write, but any failure returns -1. A returned count
                ' therefore equals the number of scripts fully processed, and an empty list
                ' returns 0.
                scriptCount = scriptCount + 1
                executeResult = databaseWriter.ExecuteWithTransaction(SQLStatement.ToString(), alFunctionParameter, connection, sqlTransaction)

            Catch ex As Exception

                Call LogException(dbConnectionSetup.KEY, StringResolver.GetString(17747), StringResolver.GetString(42939), StringResolver.GetString(40049), StringResolver.GetString(42828), ex.Message, ex.StackTrace)
                Return -1

            End Try

            ' A version above 1 goes to the deploy step, and anything else to the module update.
            ' For example, a next version of 2 calls ExecuteDeployScript, while 1 calls
            ' ExecuteModuleUpdate.
            If versionNumber > 1 Then
                If ExecuteDeployScript(msSettingsConnectionString, dbConnectionSetup, script, versionNumber, connection, sqlTransaction) < 0 Then
                    Return -1
                End If
            Else
                If ExecuteModuleUpdate(msSettingsConnectionString, dbConnectionSetup, script, versionNumber, connection, sqlTransaction) < 0 Then
                    Return -1
                End If
            End If

        Next

        Return scriptCount

    End Function

    ''' <summary>
    ''' Records the execution for a connection
    ''' </summary>
    ''' <param name="connectionKey"></param>
    ''' <param name="connection"></param>
    ''' <param name="sqlTransaction"></param>
    ''' <returns>Result of the update, -1 on error</returns>
    ''' <remarks></remarks>
    Friend Function RecordExecution(ByVal connectionKey As Integer, ByRef connection As SqlCeConnection, ByRef sqlTransaction As SqlCeTransaction) As Integer

        Dim returnValue As Integer
        Dim SQLStatement As System.Text.StringBuilder
        Dim alFunctionParameter As ArrayList
        Dim keyParameter As QueryParameter
        Dim databaseWriter As DatabaseWriter
        Dim dataAccess As SqlCeDataAccess
        Dim executeResult As Integer = 0

        SQLStatement = New System.Text.StringBuilder
        alFunctionParameter = New ArrayList
        dataAccess = New SqlCeDataAccess()
        databaseWriter = New DatabaseWriter(msConnectionString)

        ' Two resolved fragments form a statement parameterized only by the connection key.
        SQLStatement.Append(StringResolver.GetString(42852))
        SQLStatement.Append(StringResolver.GetString(40822))

        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        keyParameter.Value = connectionKey
        alFunctionParameter.Add(keyParameter)

        Try

            ' Runs on the caller's connection and transaction, the same pair ExecuteScripts
            ' accepts, and passes back whatever ExecuteWithTransaction reports.
            executeResult = databaseWriter.ExecuteWithTransaction(SQLStatement.ToString().Trim(), alFunctionParameter, connection, sqlTransaction)
            returnValue = executeResult

        Catch ex As Exception

            Call LogException(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(42757), StringResolver.GetString(40049), StringResolver.GetString(42190), ex.Message, ex.StackTrace)
            returnValue = -1

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Delegates to a new ScriptRunner2 built on this class's connection string. The settings
    ''' connection string and the ByRef versionNumber pass straight through, so ScriptRunner2's
    ''' result reaches ExecuteScripts.
    ''' </summary>
    Private Function GetNextVersionNumber(ByVal p_sConnectionString As String, _
                                          ByVal dbConnectionSetup As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, _
                                          ByVal script As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure, _
                                          ByRef versionNumber As Integer) As Integer

        Dim scriptRunner As New ScriptRunner2(msConnectionString)
        Return scriptRunner.GetNextVersionNumber(p_sConnectionString, dbConnectionSetup, script, versionNumber)

    End Function

    ''' <summary>
    ''' Called by ExecuteScripts when the version number is 1 or lower. A fresh ScriptRunner2 is
    ''' built on each call, so one is created per script.
    ''' </summary>
    Private Function ExecuteModuleUpdate(ByVal p_sConnectionString As String, _
                                         ByVal dbConnectionSetup As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, _
                                         ByVal script As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure, _
                                         ByVal versionNumber As Integer, _
                                         ByRef connection As SqlCeConnection, _
                                         ByRef sqlTransaction As SqlCeTransaction) As Integer

        Dim scriptRunner As New ScriptRunner2(msConnectionString)
        Return scriptRunner.ExecuteModuleUpdate(p_sConnectionString, dbConnectionSetup, script, versionNumber, connection, sqlTransaction)

    End Function

    ''' <summary>
    ''' Called by ExecuteScripts when the version number is above 1. Any result below zero makes
    ''' ExecuteScripts return -1.
    ''' </summary>
    Private Function ExecuteDeployScript(ByVal p_sConnectionString As String, _
                                         ByVal dbConnectionSetup As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, _
                                         ByVal script As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure, _
                                         ByVal versionNumber As Integer, _
                                         ByRef connection As SqlCeConnection, _
                                         ByRef sqlTransaction As SqlCeTransaction) As Integer

        Dim scriptRunner As New ScriptRunner2(msConnectionString)
        Return scriptRunner.ExecuteDeployScript(p_sConnectionString, dbConnectionSetup, script, versionNumber, connection, sqlTransaction)

    End Function

    ''' <summary>
    ''' Writes an exception to the message log
    ''' </summary>
    ''' <returns>0 logged, -1 not logged</returns>
    ''' <remarks></remarks>
    Private Function LogException(ByVal connectionKey As Integer, _
                                  ByVal messageTypeCode As String, _
                                  ByVal genericMessage As String, _
                                  ByVal moduleName As String, _
                                  ByVal moduleMethod As String, _
                                  ByVal errorMessage As String, _
                                  ByVal stackTrace As String) As Integer

        Dim logEntry As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        ' Every caller in this class passes the same resolved message type and module fragments
        ' and varies only the generic message and method fragments, so entries can be told apart
        ' by method.
        Dim messageRepository As New MessageLogRepository2(msConnectionString)

        logEntry = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        logEntry.DATABASE_CONNECTION_KEY = connectionKey
        logEntry.MESSAGE_TYPE_CODE = messageTypeCode
        logEntry.GENERIC_MESSAGE = genericMessage
        logEntry.MODULE_NAME = moduleName
        logEntry.MODULE_METHOD = moduleMethod
        logEntry.ERROR_EXCEPTION_MESSAGE = errorMessage
        logEntry.ERROR_EXCEPTION_STACK_TRACE = stackTrace

        ' A False from InsertMessage gives -1, but every caller uses Call and discards the result,
        ' so a failed log write goes unreported.
        If messageRepository.InsertMessage(logEntry) = False Then
            Return -1
        End If

        Return 0

    End Function

#End Region

End Class
