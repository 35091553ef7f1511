' Reads deployment data from a SQL Server Compact store and applies lists of scripts inside a
' connection and transaction that the caller supplies. The constructor fixes the connection string
' and a script location read from settings, and every later call uses both. Each query method
' builds its text from resolved string fragments in a StringBuilder, binds typed parameters keyed
' on the connection key, and returns a status code: 0 or a row count on success, -1 after logging
' an exception, and -2 when no last-run date is found. DeployScripts takes each script in turn: it
' gets a version number, inserts a record, then runs either the deploy step or the module-update
' step through ScriptRunner2, and it stops at the first failure. Every caught exception is written
' to the message log through WriteMessageLog.
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.MessageLog
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures.SMO

Class DatabaseDeployer

#Region " Local Variables "

    ''' <summary>
    ''' Set once in the constructor from the settings store, then passed as the location argument to
    ''' every ScriptRunner2 call made by the private wrappers.
    ''' </summary>
    Private scriptLocation As String = ""
    ''' <summary>
    ''' Handed to each helper object that this class creates per call (data access, writer, runner,
    ''' message repository), so all of them work against the same database.
    ''' </summary>
    Private connectionString As String = ""

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A new SettingsStore is read on every construction, so a changed script-location option only
    ''' takes effect for instances created afterwards.
    ''' </summary>
    Friend Sub New(ByVal databaseConnectionString As String)

        Dim settings As New SettingsStore

        scriptLocation = CStr(settings.Options(StringResolver.GetString(30886)))

        connectionString = databaseConnectionString

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets lastRunDate only on success and returns 0. Returns -2 when the query yields no value,
    ''' leaving lastRunDate as the caller passed it, and -1 after logging any exception.
    ''' </summary>
    Friend Function LoadLastRunDate(ByVal connectionKey As Integer, ByVal moduleName As String, ByRef lastRunDate As Date) As Integer

        Dim sql As New System.Text.StringBuilder
        Dim result As Object = Nothing
        Dim parameters As New ArrayList
        Dim dataAccess As New SqlCeDataAccess

        ' The four fragments are joined with no separators added here, so each fragment must carry
        ' its own spacing; the whole text is trimmed before it runs.
        sql.Append(StringResolver.GetString(42079))
        sql.Append(StringResolver.GetString(42214))
        sql.Append(StringResolver.GetString(42083))
        sql.Append(StringResolver.GetString(42459))

        Dim connectionParameter As New QueryParameter
        connectionParameter.DataType = SqlDbType.Int
        ' The connection-key parameter name comes from the same resource in every method of this
        ' class, so the query fragments must all use that one placeholder name.
        connectionParameter.ParameterName = StringResolver.GetString(6978)
        connectionParameter.Value = connectionKey
        parameters.Add(connectionParameter)

        Dim moduleParameter As New QueryParameter
        moduleParameter.DataType = SqlDbType.NVarChar
        moduleParameter.ParameterName = StringResolver.GetString(42155)
        ' 200 matches the size used for the module-name parameter in DeployScripts.
        moduleParameter.Size = 200
        moduleParameter.Value = moduleName
        parameters.Add(moduleParameter)

        Try

            result = dataAccess.QueryScalarWithParameters(connectionString, sql.ToString.Trim, parameters)

            ' Both cases map to -2. No matching row gives Nothing, while a row whose column is
            ' null gives DBNull.Value; for example, a module that has never run returns -2 and not
            ' -1.
            If result IsNot Nothing AndAlso result.Equals(DBNull.Value) = False Then
                ' A value that cannot be converted to a date throws here and is reported through
                ' the Catch as -1, not -2.
                lastRunDate = Convert.ToDateTime(result)
                Return 0
            Else
                Return -2
            End If

        Catch ex As Exception

            WriteMessageLog(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(42467), StringResolver.GetString(42400), StringResolver.GetString(42307), ex.Message, ex.StackTrace)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Appends to the caller's list without clearing it first and returns the number of rows added
    ''' by this call. The caller must pass an existing ArrayList. allScripts picks one of two query
    ''' texts; both bind only the connection key.
    ''' </summary>
    Friend Function LoadScriptList(ByVal allScripts As Boolean, ByVal connectionKey As Integer, ByRef scripts As ArrayList) As Integer

        Dim count As Integer = 0
        Dim sql As New System.Text.StringBuilder
        Dim parameters As New ArrayList
        Dim dataAccess As New SqlCeDataAccess

        Select Case allScripts

            ' The two branches share their first four fragments and the fragment that is also used
            ' in LoadLastRunDate. The rest of the text differs, so the two branches can select
            ' different rows or orderings.
            Case True

                sql.Append(StringResolver.GetString(42263))
                sql.Append(StringResolver.GetString(43312))
                sql.Append(StringResolver.GetString(43716))
                sql.Append(StringResolver.GetString(43095))
                sql.Append(StringResolver.GetString(42299))
                sql.Append(StringResolver.GetString(42083))
                sql.Append(StringResolver.GetString(43632))
                sql.Append(StringResolver.GetString(43860))
                sql.Append(StringResolver.GetString(43110))
                sql.Append(StringResolver.GetString(43803))
                sql.Append(StringResolver.GetString(43404))
                sql.Append(StringResolver.GetString(43527))
                sql.Append(StringResolver.GetString(43905))
                sql.Append(StringResolver.GetString(43274))
                sql.Append(StringResolver.GetString(43614))
                sql.Append(StringResolver.GetString(43513))
                sql.Append(StringResolver.GetString(44752))
                sql.Append(StringResolver.GetString(43193))
                sql.Append(StringResolver.GetString(43254))
                sql.Append(StringResolver.GetString(43665))

            Case False

                sql.Append(StringResolver.GetString(42263))
                sql.Append(StringResolver.GetString(43312))
                sql.Append(StringResolver.GetString(43716))
                sql.Append(StringResolver.GetString(43095))
                sql.Append(StringResolver.GetString(42214))
                sql.Append(StringResolver.GetString(42083))
                sql.Append(StringResolver.GetString(43193))
                sql.Append(StringResolver.GetString(44773))

        End Select

        '----------------------------------------------------
        ' Add DatabaseConnectionKey
        '----------------------------------------------------

        Dim connectionParameter As New QueryParameter
        connectionParameter.DataType = SqlDbType.Int
        connectionParameter.ParameterName = StringResolver.GetString(6978)
        connectionParameter.Value = connectionKey
        parameters.Add(connectionParameter)

        Dim reader As SqlCeDataReader = Nothing

        Try

            reader = dataAccess.QueryReaderWithParameters(connectionString, sql.ToString.Trim, parameters)

            Do While reader.Read

                Dim script As New SqlScriptStructure

                ' Each column is read as a string, trimmed and then converted. A value that will
                ' not convert throws into the Catch, and rows added before the failing row stay in
                ' scripts even though -1 is returned.
                script.RECORD_KEY = Convert.ToInt32(reader(StringResolver.GetString(44544)).ToString.Trim)

                script.SQL_VERSION_NO = CInt(reader(StringResolver.GetString(44719)).ToString.Trim)

                script.SQL_MODULE_NAME = reader(StringResolver.GetString(44608)).ToString.Trim

                ' CDate parses the string using the current culture, so it relies on the reader's
                ' ToString output being readable in that same culture.
                script.SQL_CREATION_DATE = CDate(reader(StringResolver.GetString(44648)).ToString.Trim)

                scripts.Add(script)
                count += 1
            Loop

            ' The reader is closed on the success path here; the Catch block handles the failure
            ' path.
            reader.Close()
            reader.Dispose()

            Return count

        Catch ex As Exception

            ' reader is still Nothing when QueryReaderWithParameters itself threw, so this guard
            ' avoids a second exception while cleaning up.
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If

            WriteMessageLog(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(44604), StringResolver.GetString(42400), StringResolver.GetString(45052), ex.Message, ex.StackTrace)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Looks up the script body by connection key and script.RECORD_KEY, then writes it into
    ''' script.SQL_SCRIPT. Because script is passed ByRef, the caller sees the new text.
    ''' </summary>
    Friend Function LoadScriptText(ByVal connectionKey As Integer, ByRef script As SqlScriptStructure) As Integer

        Dim reader As SqlCeDataReader = Nothing
        Dim scriptText As String = ""
        Dim sql As New System.Text.StringBuilder
        Dim parameters As New ArrayList
        Dim dataAccess As New SqlCeDataAccess

        sql.Append(StringResolver.GetString(44890))
        sql.Append(StringResolver.GetString(42214))
        sql.Append(StringResolver.GetString(42083))
        sql.Append(StringResolver.GetString(44931))

        Dim connectionParameter As New QueryParameter
        connectionParameter.DataType = SqlDbType.Int
        connectionParameter.ParameterName = StringResolver.GetString(6978)
        connectionParameter.Value = connectionKey
        parameters.Add(connectionParameter)

        Dim recordParameter As New QueryParameter
        recordParameter.DataType = SqlDbType.Int
        recordParameter.ParameterName = StringResolver.GetString(2181)
        recordParameter.Value = script.RECORD_KEY
        parameters.Add(recordParameter)

        Try

            reader = dataAccess.QueryReaderWithParameters(connectionString, sql.ToString.Trim, parameters)

            ' Only the first row is used. If no row matches, scriptText stays empty, SQL_SCRIPT is
            ' set to an empty string and the method still returns 0.
            Do While reader.Read

                scriptText = reader(StringResolver.GetString(44923)).ToString.Trim

                Exit Do

            Loop

            script.SQL_SCRIPT = scriptText

            reader.Close()
            reader.Dispose()

            Return 0

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If

            WriteMessageLog(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(44897), StringResolver.GetString(42400), StringResolver.GetString(44838), ex.Message, ex.StackTrace)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Runs every write on the caller's connection and transaction and never commits or rolls back
    ''' here, so the caller decides what to do with the pending work. Returns the number of scripts
    ''' recorded, or -1 at the first failure; writes from scripts already processed then remain in
    ''' the open transaction.
    ''' </summary>
    Friend Function DeployScripts(ByVal scripts As ArrayList, ByVal databaseConnection As DatabaseConnectionStructure, ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim versionNumber As Integer = 0
        Dim rowsAffected As Integer = 0
        Dim deployedCount As Integer = 0
        Dim sql As New System.Text.StringBuilder
        Dim parameters As New ArrayList
        Dim writer As New DatabaseWriter(connectionString)

        For Each script As SqlScriptStructure In scripts

            ' The version number is worked out before the insert because the insert stores it and
            ' the step chosen after the insert depends on it.
            If GetNextVersionNumber(scriptLocation, databaseConnection, script, versionNumber) < 0 Then

                Return -1

            End If

            ' The builder and parameter list are reused across iterations, so both are cleared
            ' before each script's command is built.
            sql.Clear()

            sql.Append(StringResolver.GetString(44316))
            sql.Append(StringResolver.GetString(3098))
            sql.Append(StringResolver.GetString(44323))
            sql.Append(StringResolver.GetString(44103))
            sql.Append(StringResolver.GetString(44093))
            sql.Append(StringResolver.GetString(44130))
            sql.Append(StringResolver.GetString(44171))
            sql.Append(StringResolver.GetString(44199))
            sql.Append(StringResolver.GetString(3976))
            sql.Append(StringResolver.GetString(3282))
            sql.Append(StringResolver.GetString(3310))
            sql.Append(StringResolver.GetString(9051))
            sql.Append(StringResolver.GetString(8998))
            sql.Append(StringResolver.GetString(44529))
            sql.Append(StringResolver.GetString(44432))
            sql.Append(StringResolver.GetString(44448))
            sql.Append(StringResolver.GetString(44412))
            sql.Append(StringResolver.GetString(9000))

            parameters.Clear()

            '--------------------------------------
            ' Add DatabaseConnectionKey
            '--------------------------------------

            Dim connectionParameter As New QueryParameter
            connectionParameter.DataType = SqlDbType.Int
            connectionParameter.ParameterName = StringResolver.GetString(6978)
            connectionParameter.Value = databaseConnection.KEY
            parameters.Add(connectionParameter)

            '--------------------------------------
            ' Add SQLSchemaName
            '--------------------------------------

            Dim schemaParameter As New QueryParameter
            schemaParameter.DataType = SqlDbType.NVarChar
            schemaParameter.ParameterName = StringResolver.GetString(8832)
            schemaParameter.Size = 200
            schemaParameter.Value = script.SQL_SCHEMA_NAME
            parameters.Add(schemaParameter)

            '--------------------------------------
            ' Add SQLModuleName
            '--------------------------------------

            Dim moduleParameter As New QueryParameter
            moduleParameter.DataType = SqlDbType.NVarChar
            moduleParameter.ParameterName = StringResolver.GetString(42155)
            moduleParameter.Size = 200
            moduleParameter.Value = script.SQL_MODULE_NAME
            parameters.Add(moduleParameter)

            '--------------------------------------
            ' Add CreationDate
            '--------------------------------------

            Dim dateParameter As New QueryParameter
            dateParameter.DataType = SqlDbType.DateTime
            dateParameter.ParameterName = StringResolver.GetString(44508)
            ' Date.Now stores local time, and every script in one call gets its own timestamp at
            ' the moment its parameters are built.
            dateParameter.Value = Date.Now
            parameters.Add(dateParameter)

            Dim versionParameter As New QueryParameter
            versionParameter.DataType = SqlDbType.Int
            versionParameter.ParameterName = StringResolver.GetString(44266)
            versionParameter.Value = versionNumber
            parameters.Add(versionParameter)

            '--------------------------------------
            ' Add SQLScript
            '--------------------------------------

            Dim scriptParameter As New QueryParameter
            ' NText has no Size set, so the script body is not cut to a fixed length the way the
            ' 200-character name parameters are.
            scriptParameter.DataType = SqlDbType.NText
            scriptParameter.ParameterName = StringResolver.GetString(45818)
            scriptParameter.Value = script.SQL_SCRIPT
            parameters.Add(scriptParameter)

            Try

                rowsAffected = writer.ExecuteWithTransaction(sql.ToString, parameters, connection, transaction)

                ' Counted once the insert succeeds. If the step that follows fails, the method
                ' returns -1 and this count is discarded.
                deployedCount += 1

            Catch ex As Exception

                WriteMessageLog(databaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(45804), StringResolver.GetString(42400), StringResolver.GetString(45731), ex.Message, ex.StackTrace)

                Return -1

            End Try

            ' The version number chooses the step. For example, version 1 (or anything lower) goes
            ' to ExecuteModuleUpdate, while version 3 goes to ExecuteDeployScript.
            If versionNumber > 1 Then

                If ExecuteDeployScript(scriptLocation, databaseConnection, script, versionNumber, connection, transaction) < 0 Then

                    Return -1

                End If

            Else

                If ExecuteModuleUpdate(scriptLocation, databaseConnection, script, versionNumber, connection, transaction) < 0 Then

                    Return -1

                End If

            End If

        Next

        ' An empty list returns 0. Otherwise, reaching this line means every script succeeded, so
        ' the count equals the number of items in scripts.
        Return deployedCount

    End Function

    ''' <summary>
    ''' Runs one parameterised statement for the connection key inside the caller's transaction.
    ''' Returns whatever ExecuteWithTransaction reports, or -1 after logging an exception.
    ''' </summary>
    Friend Function ExecuteStatements(ByVal connectionKey As Integer, ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim sql As New System.Text.StringBuilder
        Dim parameters As New ArrayList
        Dim writer As New DatabaseWriter(connectionString)
        Dim result As Integer = 0

        ' Only two fragments make up this statement, and the second is the same one used in the
        ' other queries, so it is bound with the same connection-key parameter.
        sql.Append(StringResolver.GetString(45685))
        sql.Append(StringResolver.GetString(42083))

        '--------------------------------------
        ' Add DatabaseConnectionKey
        '--------------------------------------

        Dim connectionParameter As New QueryParameter
        connectionParameter.DataType = SqlDbType.Int
        connectionParameter.ParameterName = StringResolver.GetString(6978)
        connectionParameter.Value = connectionKey
        parameters.Add(connectionParameter)

        Try

            result = writer.ExecuteWithTransaction(sql.ToString.Trim, parameters, connection, transaction)

            Return result

        Catch ex As Exception

            WriteMessageLog(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(45624), StringResolver.GetString(42400), StringResolver.GetString(46076), ex.Message, ex.StackTrace)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' This wrapper and the two below it each create a fresh ScriptRunner2 on the same connection
    ''' string and pass its return code straight through. DeployScripts treats any negative value
    ''' from them as failure.
    ''' </summary>
    Private Function GetNextVersionNumber(ByVal location As String, ByVal databaseConnection As DatabaseConnectionStructure, ByVal script As SqlScriptStructure, ByRef versionNumber As Integer) As Integer

        Dim runner As New ScriptRunner2(connectionString)

        Return runner.GetNextVersionNumber(location, databaseConnection, script, versionNumber)

    End Function

    ''' <summary>
    ''' Takes the same connection and transaction ByRef, so this step shares the transaction with
    ''' the insert DeployScripts has just made.
    ''' </summary>
    Private Function ExecuteModuleUpdate(ByVal location As String, ByVal databaseConnection As DatabaseConnectionStructure, ByVal script As SqlScriptStructure, ByVal versionNumber As Integer, ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim runner As New ScriptRunner2(connectionString)

        Return runner.ExecuteModuleUpdate(location, databaseConnection, script, versionNumber, connection, transaction)

    End Function

    Private Function ExecuteDeployScript(ByVal location As String, ByVal databaseConnection As DatabaseConnectionStructure, ByVal script As SqlScriptStructure, ByVal versionNumber As Integer, ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim runner As New ScriptRunner2(connectionString)

        Return runner.ExecuteDeployScript(location, databaseConnection, script, versionNumber, connection, transaction)

    End Function

    ''' <summary>
    ''' Copies the arguments into a MessageLogStruct and inserts it through MessageLogRepository2,
    ''' returning 0 on success and -1 otherwise. Callers in this class do not check the result, so a
    ''' failed log write leaves their own return codes unchanged.
    ''' </summary>
    Private Function WriteMessageLog(ByVal connectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal exceptionMessage As String, ByVal stackTrace As String) As Integer

        ' The repository uses the connection string directly rather than the caller's transaction,
        ' so the log entry is written apart from any deployment work that may still be pending.
        Dim repository As New MessageLogRepository2(connectionString)

        Dim message As New MessageLogStruct

        With message

            .DATABASE_CONNECTION_KEY = connectionKey

            .MESSAGE_TYPE_CODE = messageTypeCode

            .GENERIC_MESSAGE = genericMessage

            .MODULE_NAME = moduleName

            .MODULE_METHOD = moduleMethod

            .ERROR_EXCEPTION_MESSAGE = exceptionMessage

            .ERROR_EXCEPTION_STACK_TRACE = stackTrace

        End With

        If repository.InsertMessage(message) Then

            Return 0

        Else

            Return -1

        End If

    End Function

#End Region

End Class
