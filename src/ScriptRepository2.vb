' Reads and writes script records in a SQL Server Compact database reached through the connection
' string given at construction. Each query method builds its command text by appending fragments
' from StringResolver, binds typed QueryParameter objects (always including the database
' connection key) and runs them through a fresh SqlCeDataAccess, while the write methods go
' through DatabaseWriter inside a connection and transaction owned by the caller. SaveScripts ties
' the pieces together: for each script it asks ScriptRunner2 for a version number, writes the
' record, and then has ScriptRunner2 either deploy or update the module depending on that number.
' Each Friend method returns a negative integer on failure, and exceptions caught here are written
' to the message log through AddEventLog. The option read from SettingsStore at construction is
' passed unchanged to every ScriptRunner2 call.
Imports System.Text
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

''' <summary>
''' Keeps no mutable state, only two read-only strings, so every method builds its own data-access,
''' writer or runner objects and calls on the same instance do not affect one another.
''' </summary>
Friend Class ScriptRepository2
    ''' <summary>
    ''' Assigned once in the constructor from a settings option and then passed as the first
    ''' argument to every ScriptRunner2 call made by the private helpers.
    ''' </summary>
    Private ReadOnly CommandcuttingMethod As String = ""
    ''' <summary>
    ''' Shared by every database object this class creates: SqlCeDataAccess receives it per query,
    ''' while DatabaseWriter, ScriptRunner2 and MessageLogRepository2 receive it in their
    ''' constructors.
    ''' </summary>
    Private ReadOnly connectionString As String = ""
    ''' <summary>
    ''' Inicializador
    ''' </summary>
    ''' <param name="pConnectionString"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal pConnectionString As String)
        ' The settings are read only here, so an option changed after construction does not reach
        ' this instance; build a new repository to pick it up.
        Dim currentSettings As New SettingsStore
        ' The option is looked up by a resolved key and converted with CStr, and the ReadOnly
        ' field cannot be reassigned after this constructor finishes.
        Me.CommandcuttingMethod = CStr(currentSettings.Options(StringResolver.GetString(30820)))
        Me.connectionString = pConnectionString
    End Sub
    ''' <summary>
    ''' Extrae la última fecha de actualización
    ''' </summary>
    ''' <param name="pDatabaseConnectionKey"></param>
    ''' <param name="pSqlModuleName"></param>
    ''' <param name="pCreationDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function QueryLastDate(ByVal pDatabaseConnectionKey As Integer, ByVal pSqlModuleName As String, ByRef pCreationDate As Date) As Integer
        Dim currentCommand As StringBuilder
        Dim currentParameters As ArrayList
        Dim currentFwkDataAccess As SqlCeDataAccess

        currentCommand = New StringBuilder
        currentParameters = New ArrayList
        currentFwkDataAccess = New SqlCeDataAccess
        ' The command is the concatenation of four resolved fragments, and the Trim applied before
        ' execution removes only leading and trailing whitespace, so the fragments must supply any
        ' spacing needed between them.
        currentCommand.Append(StringResolver.GetString(35823))
        currentCommand.Append(StringResolver.GetString(35757))
        currentCommand.Append(StringResolver.GetString(35345))
        currentCommand.Append(StringResolver.GetString(35490))

        ' This parameter name, resolved from the same key, is used for the connection key in every
        ' method of the class, so the fragments of each command must refer to it by that name.
        Dim currentSqlParameterInt As New QueryParameter
        currentSqlParameterInt.DataType = SqlDbType.Int
        currentSqlParameterInt.ParameterName = StringResolver.GetString(6978)
        currentSqlParameterInt.Value = pDatabaseConnectionKey
        currentParameters.Add(currentSqlParameterInt)

        ' The module name is bound as NVarChar with size 200.
        Dim currentSqlParameterNvarchar As New QueryParameter
        currentSqlParameterNvarchar.DataType = SqlDbType.NVarChar
        currentSqlParameterNvarchar.ParameterName = StringResolver.GetString(35790)
        currentSqlParameterNvarchar.Size = 200
        currentSqlParameterNvarchar.Value = pSqlModuleName
        currentParameters.Add(currentSqlParameterNvarchar)

        Dim currentResult As Object = Nothing

        Try
            currentResult = currentFwkDataAccess.QueryScalarWithParameters(Me.connectionString, currentCommand.ToString.Trim, currentParameters)
            ' Returns 0 and sets pCreationDate only when a value comes back. If the query yields
            ' Nothing or DBNull, -2 is returned and pCreationDate keeps whatever the caller passed in.
            If currentResult IsNot Nothing AndAlso Not currentResult.Equals(DBNull.Value) Then
                ' Convert.ToDateTime turns the scalar into a Date; a value it cannot convert
                ' throws and lands in the catch below, which returns -1 rather than -2.
                pCreationDate = Convert.ToDateTime(currentResult)
                Return 0
            Else
                Return -2
            End If
        Catch currentException As Exception
            ' The result of AddEventLog is ignored, so a failed log write does not change the -1
            ' returned to the caller.
            AddEventLog(pDatabaseConnectionKey, _
                        StringResolver.GetString(17747), _
                        StringResolver.GetString(35703), _
                        StringResolver.GetString(35630), _
                        StringResolver.GetString(35022), _
                        currentException.Message, _
                        currentException.StackTrace)
            ' Return codes are 0 when a date was found, -2 when the query gave no usable value,
            ' and -1 when any exception occurred.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Extrae las descripciones de los módulos del repositorio
    ''' </summary>
    ''' <param name="pIsUpToDate"></param>
    ''' <param name="pDatabaseConnectionKey"></param>
    ''' <param name="pRepositoryModulesList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LoadScriptStructures(ByVal pIsUpToDate As Boolean, ByVal pDatabaseConnectionKey As Integer, ByRef pRepositoryModulesList As ArrayList) As Integer
        Dim currentCommand As StringBuilder
        ' Counts only the rows added by this call, which is what the method returns.
        Dim currentNumberOfElements As Integer = 0
        Dim currentSqlParameters As ArrayList
        Dim currentFwkDataAccessDB As SqlCeDataAccess

        currentCommand = New StringBuilder
        currentSqlParameters = New ArrayList
        currentFwkDataAccessDB = New SqlCeDataAccess

        ' The flag chooses between two command texts that share their first four fragments, and
        ' both also append fragment 35345. Only the key parameter is bound afterwards in either
        ' case, so neither text may reference any other parameter.
        If pIsUpToDate Then
            currentCommand.Append(StringResolver.GetString(34964))
            currentCommand.Append(StringResolver.GetString(35203))
            currentCommand.Append(StringResolver.GetString(35268))
            currentCommand.Append(StringResolver.GetString(35165))
            currentCommand.Append(StringResolver.GetString(36470))
            currentCommand.Append(StringResolver.GetString(35345))
            currentCommand.Append(StringResolver.GetString(36304))
            currentCommand.Append(StringResolver.GetString(36084))
            currentCommand.Append(StringResolver.GetString(36723))
            currentCommand.Append(StringResolver.GetString(36852))
            currentCommand.Append(StringResolver.GetString(35102))
            currentCommand.Append(StringResolver.GetString(36241))
            currentCommand.Append(StringResolver.GetString(35001))
            currentCommand.Append(StringResolver.GetString(36010))
            currentCommand.Append(StringResolver.GetString(34943))
            currentCommand.Append(StringResolver.GetString(36529))
            currentCommand.Append(StringResolver.GetString(36401))
            currentCommand.Append(StringResolver.GetString(35848))
            currentCommand.Append(StringResolver.GetString(34819))
            currentCommand.Append(StringResolver.GetString(35921))
        Else
            currentCommand.Append(StringResolver.GetString(34964))
            currentCommand.Append(StringResolver.GetString(35203))
            currentCommand.Append(StringResolver.GetString(35268))
            currentCommand.Append(StringResolver.GetString(35165))
            currentCommand.Append(StringResolver.GetString(35757))
            currentCommand.Append(StringResolver.GetString(35345))
            currentCommand.Append(StringResolver.GetString(35848))
            currentCommand.Append(StringResolver.GetString(36096))
        End If

        Dim currentSqlParameterInt As New QueryParameter
        currentSqlParameterInt.DataType = SqlDbType.Int
        currentSqlParameterInt.ParameterName = StringResolver.GetString(6978)
        currentSqlParameterInt.Value = pDatabaseConnectionKey
        currentSqlParameters.Add(currentSqlParameterInt)

        ' Starts as Nothing so the catch can tell whether the reader was ever opened before
        ' closing it.
        Dim reader As SqlCeDataReader = Nothing

        Try
            reader = currentFwkDataAccessDB.QueryReaderWithParameters(Me.connectionString, currentCommand.ToString.Trim, currentSqlParameters)

            Dim repositoryModuleRow As SqlScriptStructure

            ' Each row becomes a new SqlScriptStructure; only the key, version number, module name
            ' and creation date are filled, and the script text stays unset until LoadScriptText
            ' is called for that record.
            While (reader.Read)
                repositoryModuleRow = New SqlScriptStructure
                ' Every column is read as text, trimmed and then converted, so " 12 " becomes 12;
                ' a DBNull value turns into an empty string, which Convert.ToInt32 and CInt reject
                ' with an exception, ending in -1.
                repositoryModuleRow.RECORD_KEY = Convert.ToInt32(reader(StringResolver.GetString(37534)).ToString().Trim())
                repositoryModuleRow.SQL_VERSION_NO = CInt(reader(StringResolver.GetString(37469)).ToString().Trim())
                repositoryModuleRow.SQL_MODULE_NAME = reader(StringResolver.GetString(37572)).ToString().Trim()
                ' CDate parses the trimmed text under the current culture, so the stored date
                ' format must be one that culture can read.
                repositoryModuleRow.SQL_CREATION_DATE = CDate(reader(StringResolver.GetString(37515)).ToString().Trim())
                ' Rows are appended to the caller's list without clearing it. If the list already
                ' held 3 items and the query yields 5 rows, the list ends with 8 and the method
                ' returns 5. When a later row throws, the rows already added remain in the list
                ' even though -1 is returned.
                pRepositoryModulesList.Add(repositoryModuleRow)
                currentNumberOfElements += 1
            End While

            reader.Close()
            ' The reader is closed and disposed after all rows have been copied into the list, or
            ' in the catch when a row fails.
            reader.Dispose()
            ' Reaching this line means every row was read and converted, and the count is 0 when
            ' the query yields no rows.
            Return currentNumberOfElements
        Catch currentException As Exception
            ' The reader is released only if it was opened; when the failure happened inside
            ' QueryReaderWithParameters it is still Nothing.
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            AddEventLog(pDatabaseConnectionKey, _
                       StringResolver.GetString(17747), _
                       StringResolver.GetString(37472), _
                       StringResolver.GetString(35630), _
                       StringResolver.GetString(37409), _
                       currentException.Message, _
                       currentException.StackTrace)
            ' The event is logged under the connection key passed in, with a module-method string
            ' distinct from the other methods so log entries can be told apart.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Carga los fuentes de los objetos que proceda
    ''' </summary>
    ''' <param name="pDatabaseConnectionKey"></param>
    ''' <param name="pSqlScriptStructure"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LoadScriptText(ByVal pDatabaseConnectionKey As Integer, ByRef pSqlScriptStructure As SqlScriptStructure) As Integer
        Dim currentCommand As StringBuilder
        Dim currentSqlParameters As ArrayList
        Dim currentFwkDataAccess As SqlCeDataAccess
        ' Defaults to an empty string, so when no row matches, SQL_SCRIPT is set to "" and the
        ' method still returns 0.
        Dim currentSqlScript As String = ""
        Dim currentReader As SqlCeDataReader = Nothing

        currentCommand = New StringBuilder
        currentSqlParameters = New ArrayList
        currentFwkDataAccess = New SqlCeDataAccess
        currentCommand.Append(StringResolver.GetString(37877))
        currentCommand.Append(StringResolver.GetString(35757))
        currentCommand.Append(StringResolver.GetString(35345))
        currentCommand.Append(StringResolver.GetString(37764))

        Dim currentSqlParameterKey As New QueryParameter
        currentSqlParameterKey.DataType = SqlDbType.Int
        currentSqlParameterKey.ParameterName = StringResolver.GetString(6978)
        currentSqlParameterKey.Value = pDatabaseConnectionKey
        currentSqlParameters.Add(currentSqlParameterKey)

        Dim currentSqlParameterInt As New QueryParameter
        currentSqlParameterInt.DataType = SqlDbType.Int
        currentSqlParameterInt.ParameterName = StringResolver.GetString(2181)
        ' The record key comes from the structure itself, such as one filled by
        ' LoadScriptStructures, and is bound together with the connection key.
        currentSqlParameterInt.Value = pSqlScriptStructure.RECORD_KEY
        currentSqlParameters.Add(currentSqlParameterInt)

        Try
            currentReader = currentFwkDataAccess.QueryReaderWithParameters(Me.connectionString, currentCommand.ToString.Trim, currentSqlParameters)

            ' Only the first row is read; Exit While stops after it, so any further matching rows
            ' are ignored.
            While (currentReader.Read())
                ' A DBNull column becomes an empty string through ToString, so a null script is
                ' stored as "".
                currentSqlScript = currentReader(StringResolver.GetString(37724)).ToString().Trim
                Exit While
            End While

            ' The text is assigned through the ByRef parameter only after reading has finished, so
            ' on an exception the structure's SQL_SCRIPT keeps its previous value.
            pSqlScriptStructure.SQL_SCRIPT = currentSqlScript
            currentReader.Close()
            currentReader.Dispose()
            Return 0
        Catch currentException As Exception
            If currentReader IsNot Nothing Then
                currentReader.Close()
                currentReader.Dispose()
            End If
            AddEventLog(pDatabaseConnectionKey, _
                    StringResolver.GetString(17747), _
                    StringResolver.GetString(37748), _
                    StringResolver.GetString(35630), _
                    StringResolver.GetString(37674), _
                    currentException.Message, _
                    currentException.StackTrace)
            ' Return codes are 0 on success, including when no row exists, and -1 when any
            ' exception occurs.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Guarda los scripts con su nueva versión y los aplica.
    ''' </summary>
    ''' <param name="pSqlScriptStructureList"></param>
    ''' <param name="pDatabaseConnectionStructure"></param>
    ''' <param name="pSqlConnection"></param>
    ''' <param name="pSqlTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function SaveScripts(ByVal pSqlScriptStructureList As ArrayList, _
                                ByVal pDatabaseConnectionStructure As DatabaseConnectionStructure, _
                                ByRef pSqlConnection As SqlCeConnection, _
                                ByRef pSqlTransaction As SqlCeTransaction) As Integer
        ' Filled through ByRef by GetScriptSourceVersion on each iteration and then used both as
        ' the stored version and to choose between deploy and update.
        Dim currentVersionNo As Integer = 0
        ' Incremented only after a record write succeeds, so it equals the list length when the
        ' whole loop completes, and is 0 for an empty list.
        Dim currentRecordCount As Integer = 0
        ' The builder, parameter list and writer are created once and reused for every script,
        ' which is why the command and parameters are cleared at the top of each iteration.
        Dim currentCommand As New StringBuilder
        Dim currentParameters As New ArrayList
        Dim currentDatabaseWriter As New DatabaseWriter(connectionString)
        Dim currentKeyParameter As QueryParameter
        Dim currentSchemaParameter As QueryParameter
        Dim currentModuleParameter As QueryParameter
        Dim currentDateParameter As QueryParameter
        Dim currentVersionParameter As QueryParameter
        Dim currentScriptParameter As QueryParameter

        'Recorremos la lista de scripts para obtener las nuevas versiones de cada uno de los fuentes de los objetos.
        For Each currentSqlScriptStructure As SqlScriptStructure In pSqlScriptStructureList
            'Obtenemos la versión del objeto a actualizar.
            If GetScriptSourceVersion(CommandcuttingMethod, pDatabaseConnectionStructure, currentSqlScriptStructure, currentVersionNo) < 0 Then
                ' An early return leaves every script already processed in this call written and
                ' applied through the caller's transaction; committing or rolling back is left
                ' entirely to the caller.
                Return -1
            End If

            ' Without this Clear the fragments would be appended again after the previous
            ' iteration's command text.
            currentCommand.Clear()
            currentCommand.Append(StringResolver.GetString(36908))
            currentCommand.Append(StringResolver.GetString(3098))
            currentCommand.Append(StringResolver.GetString(37360))
            currentCommand.Append(StringResolver.GetString(37218))
            currentCommand.Append(StringResolver.GetString(37134))
            currentCommand.Append(StringResolver.GetString(38619))
            currentCommand.Append(StringResolver.GetString(36948))
            currentCommand.Append(StringResolver.GetString(36882))
            currentCommand.Append(StringResolver.GetString(3976))
            currentCommand.Append(StringResolver.GetString(3282))
            currentCommand.Append(StringResolver.GetString(3310))
            currentCommand.Append(StringResolver.GetString(9051))
            currentCommand.Append(StringResolver.GetString(8998))
            currentCommand.Append(StringResolver.GetString(37048))
            currentCommand.Append(StringResolver.GetString(37119))
            currentCommand.Append(StringResolver.GetString(37256))
            currentCommand.Append(StringResolver.GetString(37201))
            currentCommand.Append(StringResolver.GetString(9000))

            'Inicializamos los parámetros de actualización del registro
            currentParameters.Clear()
            ' Six parameters are bound for each script: the connection key, the schema and module
            ' names as NVarChar(200), the current date and time, the new version number, and the
            ' script text as NText.
            currentKeyParameter = New QueryParameter
            currentKeyParameter.DataType = SqlDbType.Int
            currentKeyParameter.ParameterName = StringResolver.GetString(6978)
            currentKeyParameter.Value = pDatabaseConnectionStructure.KEY
            currentParameters.Add(currentKeyParameter)

            currentSchemaParameter = New QueryParameter
            currentSchemaParameter.DataType = SqlDbType.NVarChar
            currentSchemaParameter.ParameterName = StringResolver.GetString(8832)
            currentSchemaParameter.Size = 200
            currentSchemaParameter.Value = currentSqlScriptStructure.SQL_SCHEMA_NAME
            currentParameters.Add(currentSchemaParameter)

            currentModuleParameter = New QueryParameter
            currentModuleParameter.DataType = SqlDbType.NVarChar
            currentModuleParameter.ParameterName = StringResolver.GetString(35790)
            currentModuleParameter.Size = 200
            currentModuleParameter.Value = currentSqlScriptStructure.SQL_MODULE_NAME
            currentParameters.Add(currentModuleParameter)

            currentDateParameter = New QueryParameter
            currentDateParameter.DataType = SqlDbType.DateTime
            currentDateParameter.ParameterName = StringResolver.GetString(38582)
            ' DateTime.Now is read separately for each script, so records saved in one call can
            ' carry slightly different timestamps.
            currentDateParameter.Value = DateTime.Now
            currentParameters.Add(currentDateParameter)

            currentVersionParameter = New QueryParameter
            currentVersionParameter.DataType = SqlDbType.Int
            currentVersionParameter.ParameterName = StringResolver.GetString(38628)
            ' This is the value GetScriptSourceVersion just produced for this script, not one
            ' carried over from a previous iteration, because a failed lookup has already
            ' returned.
            currentVersionParameter.Value = currentVersionNo
            currentParameters.Add(currentVersionParameter)

            currentScriptParameter = New QueryParameter
            currentScriptParameter.DataType = SqlDbType.NText
            currentScriptParameter.ParameterName = StringResolver.GetString(38468)
            ' NText is used for the script body so long sources are not limited the way the
            ' 200-character name parameters are.
            currentScriptParameter.Value = currentSqlScriptStructure.SQL_SCRIPT
            currentParameters.Add(currentScriptParameter)

            Try
                ' The write joins the caller's connection and transaction, and the count is
                ' increased only when this call does not throw.
                currentDatabaseWriter.ExecuteWithTransaction(currentCommand.ToString(), currentParameters, pSqlConnection, pSqlTransaction)
                currentRecordCount += 1
            Catch currentException As Exception
                AddEventLog(pDatabaseConnectionStructure.KEY, _
                            StringResolver.GetString(17747), _
                            StringResolver.GetString(38427), _
                            StringResolver.GetString(35630), _
                            StringResolver.GetString(38879), _
                            currentException.Message, _
                            currentException.StackTrace)
                ' The partial count is discarded; any failure in the loop yields -1 regardless of
                ' how many scripts were already written.
                Return -1
            End Try

            ' The version number selects the follow-up step: for example, version 3 is sent to
            ' DeployRepositoryModuleScript, while version 1 (or any value up to 1) goes to
            ' UpdateRepositoryModuleSource.
            If currentVersionNo > 1 Then
                If DeployRepositoryModuleScript(CommandcuttingMethod, _
                                                pDatabaseConnectionStructure, _
                                                currentSqlScriptStructure, _
                                                currentVersionNo, _
                                                pSqlConnection, _
                                                pSqlTransaction) < 0 Then
                    Return -1
                End If
            Else
                If UpdateRepositoryModuleSource(CommandcuttingMethod, _
                                                pDatabaseConnectionStructure, _
                                                currentSqlScriptStructure, _
                                                currentVersionNo, _
                                                pSqlConnection, _
                                                pSqlTransaction) < 0 Then
                    Return -1
                End If
            End If
        Next
        ' Reached only when every script in the list was versioned, written and applied without a
        ' negative result.
        Return currentRecordCount
    End Function

    ''' <summary>
    ''' Elimina los scripts de una conexión.
    ''' </summary>
    ''' <param name="pDatabaseConnectionKey"></param>
    ''' <param name="pSqlConnection"></param>
    ''' <param name="pSqlTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ClearScriptsForKey(ByVal pDatabaseConnectionKey As Integer, _
                                       ByRef pSqlConnection As SqlCeConnection, _
                                       ByRef pSqlTransaction As SqlCeTransaction) As Integer
        Dim currentRecordCount As Integer = 0
        Dim currentCommand As StringBuilder
        Dim currentParameters As ArrayList
        Dim currentDatabaseWriter As DatabaseWriter

        currentCommand = New StringBuilder
        currentParameters = New ArrayList
        currentDatabaseWriter = New DatabaseWriter(connectionString)
        ' The command is built from two fragments and binds only the connection key, so its scope
        ' is limited to records matching that key.
        currentCommand.Append(StringResolver.GetString(38886))
        currentCommand.Append(StringResolver.GetString(35345))

        Dim currentSqlParameter As New QueryParameter
        currentSqlParameter.DataType = SqlDbType.Int
        currentSqlParameter.ParameterName = StringResolver.GetString(6978)
        currentSqlParameter.Value = pDatabaseConnectionKey
        currentParameters.Add(currentSqlParameter)

        Try
            ' The value from ExecuteWithTransaction is passed straight back to the caller. The
            ' delete runs inside the caller's transaction, so it can be combined with SaveScripts
            ' and committed or undone together.
            currentRecordCount = currentDatabaseWriter.ExecuteWithTransaction(currentCommand.ToString.Trim, currentParameters, pSqlConnection, pSqlTransaction)
            Return currentRecordCount
        Catch currentException As Exception
            AddEventLog(pDatabaseConnectionKey, _
                        StringResolver.GetString(17747), _
                        StringResolver.GetString(38826), _
                        StringResolver.GetString(35630), _
                        StringResolver.GetString(38767), _
                        currentException.Message, _
                        currentException.StackTrace)
            ' An exception is logged under the given connection key and reported as -1.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Obtiene el siguiente número de versión del fuente
    ''' </summary>
    ''' <param name="pCommandcuttingMethod"></param>
    ''' <param name="pDatabaseConnectionStructure"></param>
    ''' <param name="pSqlScriptStructure"></param>
    ''' <param name="pVersionNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetScriptSourceVersion(ByVal pCommandcuttingMethod As String, _
                                            ByVal pDatabaseConnectionStructure As DatabaseConnectionStructure, _
                                            ByVal pSqlScriptStructure As SqlScriptStructure, _
                                            ByRef pVersionNo As Integer) As Integer
        ' A new ScriptRunner2 is built for each call with the same connection string; the version
        ' number comes back through pVersionNo, and the runner's return value is passed through
        ' unchanged, with SaveScripts treating anything negative as failure.
        Dim currentScriptRunner As New ScriptRunner2(connectionString)
        Return currentScriptRunner.GetNextVersionNumber(pCommandcuttingMethod, _
                                                        pDatabaseConnectionStructure, _
                                                        pSqlScriptStructure, _
                                                        pVersionNo)
    End Function

    ''' <summary>
    ''' Actualiza el objeto modificado.
    ''' </summary>
    ''' <param name="pCommandcuttingMethod"></param>
    ''' <param name="pDatabaseConnectionStructure"></param>
    ''' <param name="pSqlScriptStructure"></param>
    ''' <param name="pVersionNo"></param>
    ''' <param name="pFwkSqlConnection"></param>
    ''' <param name="pSqlTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateRepositoryModuleSource(ByVal pCommandcuttingMethod As String, _
                                                  ByVal pDatabaseConnectionStructure As DatabaseConnectionStructure, _
                                                  ByVal pSqlScriptStructure As SqlScriptStructure, _
                                                  ByVal pVersionNo As Integer, _
                                                  ByRef pFwkSqlConnection As SqlCeConnection, _
                                                  ByRef pSqlTransaction As SqlCeTransaction) As Integer

        ' Hands the caller's connection and transaction to ScriptRunner2 together with the version
        ' number, and returns the runner's result unchanged.
        Dim currentScriptRunner As New ScriptRunner2(connectionString)
        Return currentScriptRunner.ExecuteModuleUpdate(pCommandcuttingMethod, _
                                                       pDatabaseConnectionStructure, _
                                                       pSqlScriptStructure, _
                                                       pVersionNo, _
                                                       pFwkSqlConnection, _
                                                       pSqlTransaction)
    End Function

    ''' <summary>
    ''' Despliega el script del objeto modificado.
    ''' </summary>
    ''' <param name="pCommandcuttingMethod"></param>
    ''' <param name="pDatabaseConnectionStructure"></param>
    ''' <param name="pSqlScriptStructure"></param>
    ''' <param name="pVersionNo"></param>
    ''' <param name="pFwkSqlConnection"></param>
    ''' <param name="pSqlTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeployRepositoryModuleScript(ByVal pCommandcuttingMethod As String, _
                                                  ByVal pDatabaseConnectionStructure As DatabaseConnectionStructure, _
                                                  ByVal pSqlScriptStructure As SqlScriptStructure, _
                                                  ByVal pVersionNo As Integer, _
                                                  ByRef pFwkSqlConnection As SqlCeConnection, _
                                                  ByRef pSqlTransaction As SqlCeTransaction) As Integer

        ' Same shape as UpdateRepositoryModuleSource but calls ExecuteDeployScript, which
        ' SaveScripts uses only for version numbers greater than 1.
        Dim currentScriptRunner As New ScriptRunner2(connectionString)
        Return currentScriptRunner.ExecuteDeployScript(pCommandcuttingMethod, _
                                                       pDatabaseConnectionStructure, _
                                                       pSqlScriptStructure, _
                                                       pVersionNo, _
                                                       pFwkSqlConnection, _
                                                       pSqlTransaction)
    End Function

    ''' <summary>
    ''' Registra un mensaje en el log.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddEventLog(ByVal pDatabaseConnectionKey As Integer, _
                                 ByVal pMessageTypeCode As String, _
                                 ByVal pGenericMessage As String, _
                                 ByVal pModuleName As String, _
                                 ByVal pModuleMethod As String, _
                                 ByVal pErrorMessage As String, _
                                 ByVal pStackTrace As String) As Integer
        ' Copies all seven arguments into one message structure, which is the only thing written
        ' to the log.
        Dim currentMessageLog As MessageLogStruct
        ' The repository is given only the connection string and no transaction, so the log entry
        ' is written apart from any transaction the failing method was using.
        Dim currentMessageLogRepository As New MessageLogRepository2(connectionString)

        currentMessageLog = New MessageLogStruct
        currentMessageLog.DATABASE_CONNECTION_KEY = pDatabaseConnectionKey
        currentMessageLog.MESSAGE_TYPE_CODE = pMessageTypeCode
        currentMessageLog.GENERIC_MESSAGE = pGenericMessage
        currentMessageLog.MODULE_NAME = pModuleName
        currentMessageLog.MODULE_METHOD = pModuleMethod
        currentMessageLog.ERROR_EXCEPTION_MESSAGE = pErrorMessage
        currentMessageLog.ERROR_EXCEPTION_STACK_TRACE = pStackTrace

        ' InsertMessage's Boolean result is mapped to 0 or -1, but every caller in this class
        ' ignores that value.
        If currentMessageLogRepository.InsertMessage(currentMessageLog) Then
            Return 0
        Else
            Return -1
        End If
    End Function
End Class
