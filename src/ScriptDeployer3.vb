' Reads and writes SQL script records in a local SQL Server Compact database whose file path is
' held per instance, and applies lists of scripts inside a connection and transaction supplied by
' the caller. Query text is built from StringResolver fragments, and values are bound through
' QueryParameter lists passed to SqlCeDataAccess or DatabaseWriter. LoadScriptList fills script
' headers, LoadScriptText then fills the body of one header by its record key, and ApplyScripts
' stores each script under a new version number before handing it to ScriptRunner2. Each public
' method reports through an integer code, and returns -1 after a caught exception, which it writes
' to the message log through MessageLogRepository2.
Imports System.Text
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

''' <summary>
''' Holds no connection of its own; each method opens its own access object against innerDbFilename,
''' or uses the connection and transaction the caller passes in.
''' </summary>
Friend Class ScriptDeployer3

#Region "Class Fields"

    ''' <summary>
    ''' Read from the application settings in the constructor and passed to every ScriptRunner2
    ''' call, so it must be set before ApplyScripts runs.
    ''' </summary>
    Private innerAppBasePath As String = ""
    ''' <summary>
    ''' Path of the local database used by every query, writer, ScriptRunner2 and message-log
    ''' repository in this class.
    ''' </summary>
    Private innerDbFilename As String = ""

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The constructor parameter is stored as the database file name, while the base path passed on
    ''' to ScriptRunner2 comes from the settings store, so the two can differ.
    ''' </summary>
    Friend Sub New(ByVal appBasePath As String)
        Dim appSettings As New SettingsStore
        innerAppBasePath = CStr(appSettings.Options(StringResolver.GetString(30730)))
        innerDbFilename = appBasePath

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns 0 when a date was read into lastUpdateDate, -2 when no value is stored, and -1 after
    ''' a logged exception; the caller must check the code before it trusts lastUpdateDate.
    ''' </summary>
    Friend Function ReadLastChangeDate(ByVal databaseConnectionKey As Integer, ByVal moduleName As String, ByRef lastUpdateDate As DateTime) As Integer

        Dim sqlToExec As StringBuilder = New StringBuilder()
        Dim scalarValue As Object = Nothing

        'load command parameters
        Dim inputParameters As New ArrayList
        Dim objectDataAccess As New SqlCeDataAccess

        'create command strings using mofiying parameter data
        sqlToExec.Append(StringResolver.GetString(57379))
        ' The fragments are appended in a fixed order to form one statement, and the whole text is
        ' trimmed before execution.
        sqlToExec.Append(StringResolver.GetString(57779))
        sqlToExec.Append(StringResolver.GetString(57685))
        sqlToExec.Append(StringResolver.GetString(57842))

        ' Binds the database key and module name under the same parameter names the query
        ' fragments refer to; both must be present for the query to run.
        Dim databaseKeyParameter As New QueryParameter
        databaseKeyParameter.DataType = SqlDbType.Int
        databaseKeyParameter.ParameterName = StringResolver.GetString(6978)
        databaseKeyParameter.Value = databaseConnectionKey
        inputParameters.Add(databaseKeyParameter)

        Dim moduleNameParameter As New QueryParameter
        moduleNameParameter.DataType = SqlDbType.NVarChar
        moduleNameParameter.ParameterName = StringResolver.GetString(57730)
        ' Module names bound here are limited to 200 characters, the same size used for the name
        ' parameters in ApplyScripts.
        moduleNameParameter.Size = 200
        moduleNameParameter.Value = moduleName
        inputParameters.Add(moduleNameParameter)

        Try

            scalarValue = objectDataAccess.QueryScalarWithParameters(innerDbFilename, sqlToExec.ToString.Trim, inputParameters)
            ' A Nothing or DBNull result means no date is stored for this database and module. It returns -2
            ' and leaves lastUpdateDate unchanged.
            If scalarValue IsNot Nothing AndAlso scalarValue.Equals(DBNull.Value) = False Then
                ' Convert.ToDateTime throws if the stored value is not a date, and the catch below
                ' turns that into a -1 result.
                lastUpdateDate = System.Convert.ToDateTime(scalarValue)
            Else
                Return -2
            End If

        Catch ex As Exception
            'log error
            LogMessage(databaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(57615), StringResolver.GetString(59088), StringResolver.GetString(59079), ex.Message, ex.StackTrace)
            ' The exception is logged under the given database key before the error code is
            ' returned, so callers need not log it again.
            Return -1
        End Try

        ' Reached only when a non-null value was converted without error.
        Return 0

    End Function

    ''' <summary>
    ''' Appends one SqlScriptStructure per returned row to listOfData without clearing it first, so
    ''' the caller must pass an existing list. Returns the number of rows added, which is 0 when no
    ''' rows match, or -1 on error; rows added before a failure stay in the list.
    ''' </summary>
    Friend Function LoadScriptList(ByVal isAllData As Boolean, ByVal databaseKey As Integer, ByRef listOfData As ArrayList) As Integer

        'initialize counter as function to count of processes
        Dim count As Integer = 0

        'get all text objects stored in the database
        Dim dataReader As SqlCeDataReader = Nothing

        'create command strings using mofiying parameter data
        Dim sqlToExec As New System.Text.StringBuilder()

        'execute query for data that have changed since last update
        Dim inputParams = New ArrayList
        Dim objectDataAccess As New SqlCeDataAccess

        ' The two branches build different statements from partly shared fragments, but both bind
        ' only the database key parameter declared below.
        If isAllData Then

            sqlToExec.Append(StringResolver.GetString(59039))
            sqlToExec.Append(StringResolver.GetString(58864))
            sqlToExec.Append(StringResolver.GetString(59221))
            sqlToExec.Append(StringResolver.GetString(58493))
            sqlToExec.Append(StringResolver.GetString(58935))
            sqlToExec.Append(StringResolver.GetString(57685))
            sqlToExec.Append(StringResolver.GetString(58531))
            sqlToExec.Append(StringResolver.GetString(6585))
            sqlToExec.Append(StringResolver.GetString(59245))
            sqlToExec.Append(StringResolver.GetString(58797))
            sqlToExec.Append(StringResolver.GetString(58568))
            sqlToExec.Append(StringResolver.GetString(59021))
            sqlToExec.Append(StringResolver.GetString(7970))
            sqlToExec.Append(StringResolver.GetString(59283))
            sqlToExec.Append(StringResolver.GetString(58902))
            sqlToExec.Append(StringResolver.GetString(59323))
            sqlToExec.Append(StringResolver.GetString(59331))
            sqlToExec.Append(StringResolver.GetString(58379))
            sqlToExec.Append(StringResolver.GetString(58783))
            sqlToExec.Append(StringResolver.GetString(58412))

        Else

            ' Shorter query used when isAllData is False; it shares its opening fragments with the
            ' full query above.
            sqlToExec.Append(StringResolver.GetString(59039))
            sqlToExec.Append(StringResolver.GetString(58864))
            sqlToExec.Append(StringResolver.GetString(59221))
            sqlToExec.Append(StringResolver.GetString(58493))
            sqlToExec.Append(StringResolver.GetString(57779))
            sqlToExec.Append(StringResolver.GetString(57685))
            sqlToExec.Append(StringResolver.GetString(58379))
            sqlToExec.Append(StringResolver.GetString(58646))

        End If

        'add parameter data to command
        Dim paramDatabaseKey As New QueryParameter
        ' A single integer parameter for the database key, bound by the same name used in the
        ' other methods of this class.
        paramDatabaseKey.DataType = SqlDbType.Int
        paramDatabaseKey.ParameterName = StringResolver.GetString(6978)
        paramDatabaseKey.Value = databaseKey
        inputParams.Add(paramDatabaseKey)

        Try

            'execute sql
            dataReader = objectDataAccess.QueryReaderWithParameters(innerDbFilename, sqlToExec.ToString.Trim, inputParams)

            ' Each column is read as trimmed text and then converted. An empty or null column
            ' makes Convert.ToInt32, CInt or CDate throw, which ends the loop and returns -1
            ' through the catch.
            While dataReader.Read

                Dim sqlScript As New SqlScriptStructure
                With sqlScript
                    .RECORD_KEY = Convert.ToInt32(dataReader(StringResolver.GetString(58663)).ToString.Trim)
                    .SQL_VERSION_NO = CInt(dataReader(StringResolver.GetString(60096)).ToString.Trim)
                    .SQL_MODULE_NAME = dataReader(StringResolver.GetString(60125)).ToString.Trim
                    .SQL_CREATION_DATE = CDate(dataReader(StringResolver.GetString(60128)).ToString.Trim)
                End With

                'add object fields to function list
                listOfData.Add(sqlScript)

                'increment for every object
                count += 1

            End While

            'always need to be called in order to avoid leaving a connection open for reders
            dataReader.Close()
            ' Closing and disposing here covers the success path only; the catch block repeats
            ' both steps for a failure partway through the reader.
            dataReader.Dispose()

            'return number of objects added to list
            LoadScriptList = count

        Catch ex As Exception
            ' The reader is Nothing if the query itself threw, so it is only closed when it was
            ' created.
            If dataReader IsNot Nothing Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            LogMessage(databaseKey, StringResolver.GetString(17747), StringResolver.GetString(60039), StringResolver.GetString(59088),
                       StringResolver.GetString(59979), ex.Message, ex.StackTrace)
            ' A failure gives -1 even if some rows were already appended, so count is not returned
            ' in that case.
            LoadScriptList = -1

        End Try

    End Function

    ''' <summary>
    ''' Fills SQL_SCRIPT of the passed structure, matched by the database key and the structure's
    ''' RECORD_KEY. Since the structure is passed ByRef, the caller's copy is updated. Nothing is
    ''' assigned to the result on success, so the function returns the Integer default 0; it returns
    ''' -1 after a logged exception.
    ''' </summary>
    Friend Function LoadScriptText(ByVal databaseKey As Integer, ByRef sqlScriptStruct As SqlScriptStructure) As Integer

        Dim sqlScript As String = ""

        'get the first match from the script table
        Dim dataReader As SqlCeDataReader = Nothing

        'create command strings using mofiying parameter data
        Dim sqlToExec As New System.Text.StringBuilder()

        Dim inputParams = New ArrayList
        Dim objectDataAccess As New SqlCeDataAccess

        ' Builds the lookup statement whose two parameters, database key and record key, are bound
        ' next.
        sqlToExec.Append(StringResolver.GetString(60002))
        sqlToExec.Append(StringResolver.GetString(57779))
        sqlToExec.Append(StringResolver.GetString(57685))
        sqlToExec.Append(StringResolver.GetString(59918))

        Dim paramDatabaseKey As New QueryParameter
        paramDatabaseKey.DataType = SqlDbType.Int
        paramDatabaseKey.ParameterName = StringResolver.GetString(6978)
        paramDatabaseKey.Value = databaseKey
        inputParams.Add(paramDatabaseKey)

        Dim paramRecordKey As New QueryParameter
        paramRecordKey.DataType = SqlDbType.Int
        paramRecordKey.ParameterName = StringResolver.GetString(2181)
        ' RECORD_KEY must already be set, for example by LoadScriptList, or the query matches on
        ' whatever value the structure holds.
        paramRecordKey.Value = sqlScriptStruct.RECORD_KEY
        inputParams.Add(paramRecordKey)

        Try

            'execute sql
            dataReader = objectDataAccess.QueryReaderWithParameters(innerDbFilename, sqlToExec.ToString.Trim, inputParams)
            ' Only the first row is read; any further rows are ignored. With no rows, sqlScript
            ' keeps its empty initial value and SQL_SCRIPT is set to an empty string.
            While dataReader.Read
                sqlScript = dataReader(StringResolver.GetString(59939)).ToString.Trim
                Exit While
            End While

            sqlScriptStruct.SQL_SCRIPT = sqlScript

            'always need to be called in order to avoid leaving a connection open for reders
            dataReader.Close()
            dataReader.Dispose()

        Catch ex As Exception
            ' Same cleanup as LoadScriptList: the reader is released only if the query returned
            ' one.
            If dataReader IsNot Nothing Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            LogMessage(databaseKey, StringResolver.GetString(17747), StringResolver.GetString(60039), StringResolver.GetString(59088), StringResolver.GetString(59979), ex.Message, ex.StackTrace)
            LoadScriptText = -1

        End Try

    End Function

    ''' <summary>
    ''' For each script, gets the next version number, inserts a row holding the script and that
    ''' version, and then runs it through ScriptRunner2, all on the caller's connection and
    ''' transaction. Nothing is committed or rolled back here; on any -1 the earlier steps remain in
    ''' the caller's transaction for the caller to handle.
    ''' </summary>
    Friend Function ApplyScripts(ByVal listOfSqlScripts As ArrayList, ByVal databaseConnectionStruct As DatabaseConnectionStructure, ByRef databaseConnection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim versionNumber As Integer = 0
        Dim returnCode As Integer = 0
        Dim counter As Integer = 0

        Dim sqlToExec As New StringBuilder
        Dim insertParameters As New ArrayList
        Dim objectDataAccess As New SqlCeDataAccess
        ' One writer serves every insert in the loop, and each insert runs on the caller's
        ' connection and transaction.
        Dim scriptWriter As New DatabaseWriter(innerDbFilename)

        Dim sqlScript As SqlScriptStructure

        ' An empty list skips the loop and returns 0.
        For Each sqlScript In listOfSqlScripts

            'get the version number for the script
            If GetNextVersionNumber(innerAppBasePath, databaseConnectionStruct, sqlScript, versionNumber) < 0 Then
                ' A failed version lookup aborts the whole list at once, so scripts later in the
                ' list are not stored or run.
                Return -1
            End If

            'load the command string
            sqlToExec.Clear()
            ' The builder is cleared first because it is reused across iterations; without Clear
            ' each insert text would carry the previous script's statement.
            sqlToExec.Append(StringResolver.GetString(60372))
            sqlToExec.Append(StringResolver.GetString(3098))
            sqlToExec.Append(StringResolver.GetString(60392))
            sqlToExec.Append(StringResolver.GetString(60237))
            sqlToExec.Append(StringResolver.GetString(60266))
            sqlToExec.Append(StringResolver.GetString(60178))
            sqlToExec.Append(StringResolver.GetString(60197))
            sqlToExec.Append(StringResolver.GetString(59635))
            sqlToExec.Append(StringResolver.GetString(59530))
            sqlToExec.Append(StringResolver.GetString(3976))
            sqlToExec.Append(StringResolver.GetString(3282))
            sqlToExec.Append(StringResolver.GetString(3310))
            sqlToExec.Append(StringResolver.GetString(9051))
            sqlToExec.Append(StringResolver.GetString(8998))
            sqlToExec.Append(StringResolver.GetString(57929))
            sqlToExec.Append(StringResolver.GetString(59569))
            sqlToExec.Append(StringResolver.GetString(59485))
            sqlToExec.Append(StringResolver.GetString(59502))
            sqlToExec.Append(StringResolver.GetString(60216))
            sqlToExec.Append(StringResolver.GetString(9000))
            ' The parameter list is also reused, so it is emptied before the parameters for this
            ' script are added.
            insertParameters.Clear()

            'load command parameters
            Dim fieldDatabaseKey As New QueryParameter
            fieldDatabaseKey.DataType = SqlDbType.Int
            fieldDatabaseKey.ParameterName = StringResolver.GetString(6978)
            ' The database key comes from the connection structure rather than from the script, so
            ' all inserted rows belong to that connection.
            fieldDatabaseKey.Value = databaseConnectionStruct.KEY
            insertParameters.Add(fieldDatabaseKey)

            Dim fieldSqlSchemaName As New QueryParameter
            fieldSqlSchemaName.DataType = SqlDbType.NVarChar
            fieldSqlSchemaName.ParameterName = StringResolver.GetString(8832)
            fieldSqlSchemaName.Size = 200
            fieldSqlSchemaName.Value = sqlScript.SQL_SCHEMA_NAME
            insertParameters.Add(fieldSqlSchemaName)

            Dim fieldSqlTableName As New QueryParameter
            fieldSqlTableName.DataType = SqlDbType.NVarChar
            fieldSqlTableName.ParameterName = StringResolver.GetString(56082)
            fieldSqlTableName.Size = 200
            fieldSqlTableName.Value = sqlScript.SQL_TABLE_NAME
            insertParameters.Add(fieldSqlTableName)

            Dim fieldSqlModuleName As New QueryParameter
            fieldSqlModuleName.DataType = SqlDbType.NVarChar
            fieldSqlModuleName.ParameterName = StringResolver.GetString(57730)
            fieldSqlModuleName.Size = 200
            fieldSqlModuleName.Value = sqlScript.SQL_MODULE_NAME
            insertParameters.Add(fieldSqlModuleName)

            Dim fieldLastUpdateDate As New QueryParameter
            fieldLastUpdateDate.DataType = SqlDbType.DateTime
            fieldLastUpdateDate.ParameterName = StringResolver.GetString(60335)
            ' The stored update date is the local time at insert, not a date taken from the
            ' script.
            fieldLastUpdateDate.Value = Date.Now
            insertParameters.Add(fieldLastUpdateDate)

            Dim fieldSqlVersion As New QueryParameter
            fieldSqlVersion.DataType = SqlDbType.Int
            fieldSqlVersion.ParameterName = StringResolver.GetString(60301)
            ' Binds the number obtained from GetNextVersionNumber for this script, which also
            ' decides the branch below.
            fieldSqlVersion.Value = versionNumber
            insertParameters.Add(fieldSqlVersion)

            Dim fieldSqlScript As New QueryParameter
            fieldSqlScript.DataType = SqlDbType.NText
            fieldSqlScript.ParameterName = StringResolver.GetString(59399)
            fieldSqlScript.Value = sqlScript.SQL_SCRIPT
            insertParameters.Add(fieldSqlScript)

            Try
                ' The counter rises before the insert runs, but a failed insert returns -1, so a
                ' returned count only covers scripts that completed every step.
                counter += 1
                returnCode = scriptWriter.ExecuteWithTransaction(sqlToExec.ToString, insertParameters, databaseConnection, transaction)
            Catch ex As Exception
                'log error and abort the process
                LogMessage(databaseConnectionStruct.KEY, StringResolver.GetString(17747), StringResolver.GetString(59434), StringResolver.GetString(59088), StringResolver.GetString(59890), ex.Message, ex.StackTrace)
                Return -1
            End Try

            ' Version 1 goes to ExecuteModuleUpdate and any higher version goes to
            ' ExecuteDeployScript; for example, versionNumber 3 runs the deploy path. A version of
            ' 0 or less also takes the module-update path.
            If versionNumber > 1 Then

                If ExecuteDeployScript(innerAppBasePath, databaseConnectionStruct, sqlScript, versionNumber, databaseConnection, transaction) < 0 Then
                    'abort the process
                    Return -1
                End If

            Else

                If ExecuteModuleUpdate(innerAppBasePath, databaseConnectionStruct, sqlScript, versionNumber, databaseConnection, transaction) < 0 Then
                    'abort the process
                    Return -1
                End If

            End If

        Next

        ' Number of scripts processed, equal to the list length when every step succeeded.
        Return counter

    End Function

    ''' <summary>
    ''' Runs one statement keyed by the database key inside the caller's transaction and returns the
    ''' writer's result code, or -1 after a logged exception.
    ''' </summary>
    Friend Function RecordScriptRun(ByVal databaseKey As Integer, ByRef databaseConnection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer

        Dim returnCode As Integer = 0
        Dim sqlToExec As New StringBuilder()

        'load command parameters
        Dim inputParameters As New ArrayList
        Dim objectDataAccess As New SqlCeDataAccess
        Dim scriptWriter As New DatabaseWriter(innerDbFilename)

        ' The statement is built from two fragments and trimmed before execution, as in
        ' ReadLastChangeDate.
        sqlToExec.Append(StringResolver.GetString(59785))
        sqlToExec.Append(StringResolver.GetString(57685))

        Dim databaseKeyParameter As New QueryParameter
        databaseKeyParameter.DataType = SqlDbType.Int
        databaseKeyParameter.ParameterName = StringResolver.GetString(6978)
        databaseKeyParameter.Value = databaseKey
        inputParameters.Add(databaseKeyParameter)

        Try

            'execute the command
            returnCode = scriptWriter.ExecuteWithTransaction(sqlToExec.ToString.Trim, inputParameters, databaseConnection, transaction)
            ' The writer's code is passed through unchanged, so its meaning is defined by
            ' DatabaseWriter.ExecuteWithTransaction.
            RecordScriptRun = returnCode

        Catch ex As Exception
            LogMessage(databaseKey, StringResolver.GetString(17747), StringResolver.GetString(59821), StringResolver.GetString(59088), StringResolver.GetString(59765), ex.Message, ex.StackTrace)
            RecordScriptRun = -1
        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Each helper below creates a new ScriptRunner2 on the same database file and forwards its
    ''' arguments, returning that runner's code unchanged.
    ''' </summary>
    Private Function GetNextVersionNumber(ByVal appBasePath As String, ByVal databaseConnectionStruct As DatabaseConnectionStructure, ByVal sqlScriptStruct As SqlScriptStructure, ByRef versionNumber As Integer) As Integer
        Dim scriptRunner As New ScriptRunner2(innerDbFilename)
        Return scriptRunner.GetNextVersionNumber(appBasePath, databaseConnectionStruct, sqlScriptStruct, versionNumber)
    End Function

    ''' <summary>
    ''' Receives the caller's connection and transaction ByRef, so the update runs in the same
    ''' transaction as the insert made in ApplyScripts.
    ''' </summary>
    Private Function ExecuteModuleUpdate(ByVal appBasePath As String, ByVal databaseConnectionStruct As DatabaseConnectionStructure, ByVal sqlScriptStruct As SqlScriptStructure, ByVal versionNumber As Integer, ByRef databaseConnection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer
        Dim scriptRunner As New ScriptRunner2(innerDbFilename)
        Return scriptRunner.ExecuteModuleUpdate(appBasePath, databaseConnectionStruct, sqlScriptStruct, versionNumber, databaseConnection, transaction)
    End Function

    ''' <summary>
    ''' Reached from ApplyScripts only for version numbers above 1, using the same connection and
    ''' transaction as the insert.
    ''' </summary>
    Private Function ExecuteDeployScript(ByVal appBasePath As String, ByVal databaseConnectionStruct As DatabaseConnectionStructure, ByVal sqlScriptStruct As SqlScriptStructure, ByVal versionNumber As Integer, ByRef databaseConnection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer
        Dim scriptRunner As New ScriptRunner2(innerDbFilename)
        Return scriptRunner.ExecuteDeployScript(appBasePath, databaseConnectionStruct, sqlScriptStruct, versionNumber, databaseConnection, transaction)
    End Function

    ''' <summary>
    ''' Copies the arguments into a MessageLogStruct and inserts it through MessageLogRepository2 on
    ''' the same database file. Returns -1 when the insert reports failure and 0 otherwise; the
    ''' callers in this class discard the result.
    ''' </summary>
    Private Function LogMessage(ByVal databaseConnectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal exceptionMessage As String, ByVal exceptionStackTrace As String) As Integer
        Dim messageLogRepository As New MessageLogRepository2(innerDbFilename)
        Dim messageLog As New MessageLogStruct

        messageLog.DATABASE_CONNECTION_KEY = databaseConnectionKey
        messageLog.MESSAGE_TYPE_CODE = messageTypeCode
        messageLog.GENERIC_MESSAGE = genericMessage
        messageLog.MODULE_NAME = moduleName
        messageLog.MODULE_METHOD = moduleMethod
        messageLog.ERROR_EXCEPTION_MESSAGE = exceptionMessage
        messageLog.ERROR_EXCEPTION_STACK_TRACE = exceptionStackTrace

        ' The repository reports success as a Boolean, which is mapped here to the class's integer
        ' codes.
        If messageLogRepository.InsertMessage(messageLog) = False Then
            Return -1
        End If

        Return 0
    End Function

#End Region

End Class
