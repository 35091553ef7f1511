' Reads versioned script records from a SQL Server Compact store and records newly applied script
' versions. Both lookup methods run a scalar query filtered by connection key and module name,
' then pass the integer it returns as a third parameter to a second query. LoadScriptList and
' LoadScriptText fill script structures for a caller, and ApplyScripts inserts a record per script
' and hands it to ScriptRunner2 inside a transaction the caller owns. Every method shares the
' connection string and option value captured by the constructor, logs exceptions through
' WriteStatusMessage and reports failure as -1 rather than throwing.
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl

''' <summary>
''' Reads the stored upgrade scripts and applies them to the source control database
''' </summary>
Friend Class DatabaseUpgrader


#Region "Constructors"

    ''' <summary>
    ''' Allocates the memory and the resources for the class
    ''' </summary>
    ''' <param name="vConnectionString"></param>
    Friend Sub New(ByVal vConnectionString As String)
        ' A new SettingsStore is read once, and the option it yields is kept as text so
        ' ApplyScripts can pass it unchanged to each ScriptRunner2 call without reading settings
        ' again.
        Dim vSettingsStore As SettingsStore
        vSettingsStore = New SettingsStore
        ConfigurationValue = CStr(vSettingsStore.Options(StringResolver.GetString(30940)))
        SqlConnectionString = vConnectionString
    End Sub

#End Region


#Region "Private Members"

    ''' <summary>
    ''' Set only by the constructor and handed as the first argument to GetNextVersionNumber,
    ''' ExecuteModuleUpdate and ExecuteDeployScript for every script.
    ''' </summary>
    Private ConfigurationValue As String = ""
    ''' <summary>
    ''' Used for every query here and to construct each DatabaseWriter, ScriptRunner2 and
    ''' MessageLogRepository2, so all of them work against the same store.
    ''' </summary>
    Private SqlConnectionString As String = ""

#End Region


#Region "Upgrade Methods"

    ''' <summary>
    ''' Looks up the record key and the version text of a module
    ''' </summary>
    ''' <param name="pConnectionKey"></param>
    ''' <param name="pSqlModuleName"></param>
    ''' <param name="pRecordKey"></param>
    ''' <param name="pVersionText"></param>
    ''' <returns></returns>
    Friend Function LookupScriptVersion(ByVal pConnectionKey As Integer, ByVal pSqlModuleName As String, ByRef pRecordKey As Integer, ByRef pVersionText As String) As Integer

        ' Returns 0 when a row is found, and also when the first scalar comes back as DBNull, in
        ' which case pRecordKey and pVersionText keep their incoming values. Returns -2 when the
        ' first query yields a value but the second finds no row, and -1 after any exception,
        ' which is logged.
        Dim vWhileCounter As Integer = 0 : Dim vReturnValue As Integer = 0
        Dim vReturnKey As Integer = 0 : Dim vReturnText As String = "" : Dim vScalarReturnObject As Object = Nothing
        Dim vStringBuilder As Text.StringBuilder : Dim vParameters As ArrayList : Dim vDataAccess As SqlCeDataAccess
        Dim vKeyParameter As QueryParameter : Dim vModuleParameter As QueryParameter : Dim vCountParameter As QueryParameter
        Dim vDataReader As SqlCeDataReader = Nothing

        vStringBuilder = New Text.StringBuilder
        vParameters = New ArrayList
        vDataAccess = New SqlCeDataAccess

        ' The first query is joined from four resolved fragments and bound to the connection-key
        ' and module-name parameters created just below.
        vStringBuilder.Append(StringResolver.GetString(61169))
        vStringBuilder.Append(StringResolver.GetString(61107))
        vStringBuilder.Append(StringResolver.GetString(61028))
        vStringBuilder.Append(StringResolver.GetString(59648))

        vKeyParameter = New QueryParameter
        vKeyParameter.DataType = SqlDbType.Int
        vKeyParameter.ParameterName = StringResolver.GetString(6978)
        vKeyParameter.Value = pConnectionKey
        vParameters.Add(vKeyParameter)

        vModuleParameter = New QueryParameter
        vModuleParameter.DataType = SqlDbType.NVarChar
        vModuleParameter.ParameterName = StringResolver.GetString(60996)
        ' The module name is bound as NVarChar with a size of 200.
        vModuleParameter.Size = 200
        vModuleParameter.Value = pSqlModuleName
        vParameters.Add(vModuleParameter)

        Try
            ' Trim removes surrounding whitespace from the joined text. If the call returned
            ' Nothing instead of DBNull, the Equals call would raise and the method would end in
            ' the catch block with -1.
            vScalarReturnObject = vDataAccess.QueryScalarWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
            If Not vScalarReturnObject.Equals(DBNull.Value) Then
                vReturnValue = Convert.ToInt32(vScalarReturnObject)

                ' Setting Length to zero reuses the builder. The second query repeats the three
                ' filter fragments of the first, adds two leading fragments and one trailing
                ' fragment, and is bound to three parameters.
                vStringBuilder.Length = 0
                vStringBuilder.Append(StringResolver.GetString(61376))
                vStringBuilder.Append(StringResolver.GetString(61255))
                vStringBuilder.Append(StringResolver.GetString(61107))
                vStringBuilder.Append(StringResolver.GetString(61028))
                vStringBuilder.Append(StringResolver.GetString(59648))
                vStringBuilder.Append(StringResolver.GetString(61334))
                ' The list is cleared and both earlier parameters are built again as new objects,
                ' so the second query binds exactly three parameters in this order.
                vParameters.Clear()

                vKeyParameter = New QueryParameter
                vKeyParameter.DataType = SqlDbType.Int
                vKeyParameter.ParameterName = StringResolver.GetString(6978)
                vKeyParameter.Value = pConnectionKey
                vParameters.Add(vKeyParameter)

                vModuleParameter = New QueryParameter
                vModuleParameter.DataType = SqlDbType.NVarChar
                vModuleParameter.ParameterName = StringResolver.GetString(60996)
                vModuleParameter.Size = 200
                vModuleParameter.Value = pSqlModuleName
                vParameters.Add(vModuleParameter)

                ' Carries the integer from the first query into the second. For example, if the
                ' first scalar returns 4, the second query is filtered by this connection key,
                ' this module name and 4.
                vCountParameter = New QueryParameter
                vCountParameter.DataType = SqlDbType.Int
                vCountParameter.ParameterName = StringResolver.GetString(61405)
                vCountParameter.Value = vReturnValue
                vParameters.Add(vCountParameter)

                vDataReader = vDataAccess.QueryReaderWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
                ' Only the first row is consumed because of Exit Do, so vWhileCounter ends at
                ' either 0 or 1 and any further rows are ignored.
                Do While vDataReader.Read
                    vWhileCounter += 1
                    ' The key column is converted through its trimmed text, so a non-numeric value
                    ' throws and the method returns -1.
                    vReturnKey = Convert.ToInt32(vDataReader.Item(StringResolver.GetString(61231)).ToString.Trim)
                    vReturnText = vDataReader.Item(StringResolver.GetString(61201)).ToString.Trim
                    Exit Do
                Loop
                ' The reader is closed before the counter is checked, so the -2 path below does
                ' not leave it open.
                vDataReader.Close() : vDataReader.Dispose()

                If vWhileCounter > 0 Then
                    pRecordKey = vReturnKey : pVersionText = vReturnText
                Else
                    Return -2
                End If
            End If
        Catch ex As Exception
            ' The reader is still Nothing if the failure happened during the first query or while
            ' it was being opened, hence the check before closing.
            If vDataReader IsNot Nothing Then
                vDataReader.Close()
                vDataReader.Dispose()
            End If
            ' The failure is logged under the caller's connection key together with the exception
            ' text and stack trace. The result of logging is ignored and -1 is returned either
            ' way.
            WriteStatusMessage(pConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(60614), _
                StringResolver.GetString(60545), StringResolver.GetString(60576), ex.Message, ex.StackTrace)
            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Gets a single value of a module
    ''' </summary>
    ''' <param name="pConnectionKey"></param>
    ''' <param name="pSqlModuleName"></param>
    ''' <param name="pValue"></param>
    ''' <returns></returns>
    Friend Function GetScalarValue(ByVal pConnectionKey As Integer, ByVal pSqlModuleName As String, ByRef pValue As String) As Integer

        ' Follows the same two-step pattern as LookupScriptVersion but returns a single value.
        ' Returns 0 with pValue set, -2 when the first scalar is DBNull (unlike
        ' LookupScriptVersion, which returns 0 in that case), and -1 after a logged exception.
        Dim vReturnValue As Integer = 0 : Dim vScalarReturnObject As Object = Nothing
        Dim vStringBuilder As Text.StringBuilder : Dim vParameters As ArrayList : Dim vDataAccess As SqlCeDataAccess
        Dim vKeyParameter As QueryParameter : Dim vModuleParameter As QueryParameter : Dim vCountParameter As QueryParameter

        vStringBuilder = New Text.StringBuilder
        vParameters = New ArrayList
        vDataAccess = New SqlCeDataAccess

        ' This first query is identical to the one in LookupScriptVersion, so both methods obtain
        ' the same integer for a given key and module.
        vStringBuilder.Append(StringResolver.GetString(61169))
        vStringBuilder.Append(StringResolver.GetString(61107))
        vStringBuilder.Append(StringResolver.GetString(61028))
        vStringBuilder.Append(StringResolver.GetString(59648))

        vKeyParameter = New QueryParameter
        vKeyParameter.DataType = SqlDbType.Int
        vKeyParameter.ParameterName = StringResolver.GetString(6978)
        vKeyParameter.Value = pConnectionKey
        vParameters.Add(vKeyParameter)

        vModuleParameter = New QueryParameter
        vModuleParameter.DataType = SqlDbType.NVarChar
        vModuleParameter.ParameterName = StringResolver.GetString(60996)
        vModuleParameter.Size = 200
        vModuleParameter.Value = pSqlModuleName
        vParameters.Add(vModuleParameter)

        Try
            vScalarReturnObject = vDataAccess.QueryScalarWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
            If Not vScalarReturnObject.Equals(DBNull.Value) Then
                vReturnValue = Convert.ToInt32(vScalarReturnObject)

                vStringBuilder.Length = 0
                ' Only the leading fragment differs from LookupScriptVersion's second query, and
                ' it is the same leading fragment LoadScriptText uses. The three filter fragments
                ' and the trailing fragment are shared.
                vStringBuilder.Append(StringResolver.GetString(60534))
                vStringBuilder.Append(StringResolver.GetString(61107))
                vStringBuilder.Append(StringResolver.GetString(61028))
                vStringBuilder.Append(StringResolver.GetString(59648))
                vStringBuilder.Append(StringResolver.GetString(61334))
                ' The parameter list is emptied and rebuilt in the same order (key, module,
                ' integer) so the second query sees three fresh parameters.
                vParameters.Clear()

                vKeyParameter = New QueryParameter
                vKeyParameter.DataType = SqlDbType.Int
                vKeyParameter.ParameterName = StringResolver.GetString(6978)
                vKeyParameter.Value = pConnectionKey
                vParameters.Add(vKeyParameter)

                vModuleParameter = New QueryParameter
                vModuleParameter.DataType = SqlDbType.NVarChar
                vModuleParameter.ParameterName = StringResolver.GetString(60996)
                vModuleParameter.Size = 200
                vModuleParameter.Value = pSqlModuleName
                vParameters.Add(vModuleParameter)

                vCountParameter = New QueryParameter
                vCountParameter.DataType = SqlDbType.Int
                vCountParameter.ParameterName = StringResolver.GetString(61405)
                vCountParameter.Value = vReturnValue
                vParameters.Add(vCountParameter)

                ' If the second query yields DBNull, ToString produces an empty string and the
                ' method still returns 0. A Nothing result raises on ToString and is reported as
                ' -1.
                vScalarReturnObject = vDataAccess.QueryScalarWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
                pValue = vScalarReturnObject.ToString.Trim
                Return 0
            End If
            ' This is reached only when the first scalar was DBNull.
            Return -2
        Catch ex As Exception
            WriteStatusMessage(pConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(60416), _
                StringResolver.GetString(50226), StringResolver.GetString(60922), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Loads the list of stored scripts
    ''' </summary>
    ''' <param name="pShowAll"></param>
    ''' <param name="pConnectionKey"></param>
    ''' <param name="pSqlScriptStructures"></param>
    ''' <returns></returns>
    Friend Function LoadScriptList(ByVal pShowAll As Boolean, ByVal pConnectionKey As Integer, ByRef pSqlScriptStructures As ArrayList) As Integer

        ' Appends one structure per returned row to the caller's list and returns how many were
        ' appended, or -1 on failure. The list is never cleared, so earlier contents remain. A
        ' Nothing list makes Add throw inside the Try block, which also yields -1.
        Dim vReturnValue As Integer = 0
        Dim vStringBuilder As Text.StringBuilder : Dim vParameters As ArrayList : Dim vDataAccess As SqlCeDataAccess
        Dim vKeyParameter As QueryParameter : Dim vDataReader As SqlCeDataReader = Nothing

        vStringBuilder = New Text.StringBuilder
        vParameters = New ArrayList
        vDataAccess = New SqlCeDataAccess

        ' pShowAll selects between two query texts. They share the same four opening fragments,
        ' differ in the middle and end, and both bind only the connection-key parameter.
        If pShowAll Then
            vStringBuilder.Append(StringResolver.GetString(60803))
            vStringBuilder.Append(StringResolver.GetString(61703))
            vStringBuilder.Append(StringResolver.GetString(62265))
            vStringBuilder.Append(StringResolver.GetString(62047))
            vStringBuilder.Append(StringResolver.GetString(63184))
            vStringBuilder.Append(StringResolver.GetString(61028))
            vStringBuilder.Append(StringResolver.GetString(62329))
            vStringBuilder.Append(StringResolver.GetString(61511))
            vStringBuilder.Append(StringResolver.GetString(63122))
            vStringBuilder.Append(StringResolver.GetString(62449))
            vStringBuilder.Append(StringResolver.GetString(61474))
            vStringBuilder.Append(StringResolver.GetString(60852))
            vStringBuilder.Append(StringResolver.GetString(61639))
            vStringBuilder.Append(StringResolver.GetString(61447))
            vStringBuilder.Append(StringResolver.GetString(61979))
            vStringBuilder.Append(StringResolver.GetString(61575))
            vStringBuilder.Append(StringResolver.GetString(61761))
            vStringBuilder.Append(StringResolver.GetString(61998))
            vStringBuilder.Append(StringResolver.GetString(60705))
            vStringBuilder.Append(StringResolver.GetString(62181))
        Else
            vStringBuilder.Append(StringResolver.GetString(60803))
            vStringBuilder.Append(StringResolver.GetString(61703))
            vStringBuilder.Append(StringResolver.GetString(62265))
            vStringBuilder.Append(StringResolver.GetString(62047))
            vStringBuilder.Append(StringResolver.GetString(61107))
            vStringBuilder.Append(StringResolver.GetString(61028))
            vStringBuilder.Append(StringResolver.GetString(61998))
            vStringBuilder.Append(StringResolver.GetString(62992))
        End If

        vKeyParameter = New QueryParameter
        vKeyParameter.DataType = SqlDbType.Int
        vKeyParameter.ParameterName = StringResolver.GetString(6978)
        vKeyParameter.Value = pConnectionKey
        vParameters.Add(vKeyParameter)

        Try
            vDataReader = vDataAccess.QueryReaderWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
            Do While vDataReader.Read
                ' A fresh structure is created for each row, so every list entry holds its own
                ' record key, version, module name and date.
                Dim vSqlScriptStructure As New Structures.SMO.SqlScriptStructure
                vSqlScriptStructure.RECORD_KEY = Convert.ToInt32(vDataReader.Item(StringResolver.GetString(63384)).ToString.Trim)
                ' The version is read with CInt on the trimmed text, while the record key uses
                ' Convert.ToInt32. A value that neither accepts throws and sends the method to the
                ' catch block.
                vSqlScriptStructure.SQL_VERSION_NO = CInt(vDataReader.Item(StringResolver.GetString(63381)).ToString.Trim)
                vSqlScriptStructure.SQL_MODULE_NAME = vDataReader.Item(StringResolver.GetString(63323)).ToString.Trim
                ' CDate parses the text with the current culture. If row three fails to parse, the
                ' method returns -1, but the two structures already appended stay in the caller's
                ' list.
                vSqlScriptStructure.SQL_CREATION_DATE = CDate(vDataReader.Item(StringResolver.GetString(63447)).ToString.Trim)
                pSqlScriptStructures.Add(vSqlScriptStructure)
                vReturnValue += 1
            Loop
            ' The reader is closed and disposed on the success path before the count is returned.
            ' The catch block covers the failure path.
            vDataReader.Close()
            vDataReader.Dispose()
            Return vReturnValue
        Catch ex As Exception
            If vDataReader IsNot Nothing Then
                vDataReader.Close() : vDataReader.Dispose()
            End If
            WriteStatusMessage(pConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(63356), _
                StringResolver.GetString(60545), StringResolver.GetString(63292), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Loads the text of a stored script
    ''' </summary>
    ''' <param name="pConnectionKey"></param>
    ''' <param name="pSqlScriptStructure"></param>
    ''' <returns></returns>
    Friend Function LoadScriptText(ByVal pConnectionKey As Integer, ByRef pSqlScriptStructure As Structures.SMO.SqlScriptStructure) As Integer

        ' Fills SQL_SCRIPT on the caller's structure, which is passed ByRef so the caller sees the
        ' change. The structure's RECORD_KEY must already be set, for example by LoadScriptList.
        Dim vStringBuilder As Text.StringBuilder : Dim vParameters As ArrayList : Dim vDataAccess As SqlCeDataAccess
        Dim vKeyParameter As QueryParameter : Dim vRecordKeyParameter As QueryParameter
        Dim vDataReader As SqlCeDataReader = Nothing : Dim vSqlScript As String = ""

        vStringBuilder = New Text.StringBuilder
        vParameters = New ArrayList
        vDataAccess = New SqlCeDataAccess

        ' The query uses the same leading fragment as GetScalarValue's second query and is
        ' filtered by the connection key and the structure's record key.
        vStringBuilder.Append(StringResolver.GetString(60534))
        vStringBuilder.Append(StringResolver.GetString(61107))
        vStringBuilder.Append(StringResolver.GetString(61028))
        vStringBuilder.Append(StringResolver.GetString(62659))

        vKeyParameter = New QueryParameter
        vKeyParameter.DataType = SqlDbType.Int
        vKeyParameter.ParameterName = StringResolver.GetString(6978)
        vKeyParameter.Value = pConnectionKey
        vParameters.Add(vKeyParameter)

        vRecordKeyParameter = New QueryParameter
        vRecordKeyParameter.DataType = SqlDbType.Int
        vRecordKeyParameter.ParameterName = StringResolver.GetString(2181)
        vRecordKeyParameter.Value = pSqlScriptStructure.RECORD_KEY
        vParameters.Add(vRecordKeyParameter)

        Try
            vDataReader = vDataAccess.QueryReaderWithParameters(SqlConnectionString, vStringBuilder.ToString.Trim, vParameters)
            ' Only the first matching row is read. With no matching row, vSqlScript stays empty,
            ' SQL_SCRIPT is set to an empty string and the method still returns 0.
            Do While vDataReader.Read
                ' Trim strips leading and trailing whitespace, including line breaks, from the
                ' stored script text before it is stored on the structure.
                vSqlScript = vDataReader.Item(StringResolver.GetString(62619)).ToString.Trim
                Exit Do
            Loop
            ' Assigned before the reader is closed, so a failure while closing is logged and
            ' returns -1 even though the text has already been set.
            pSqlScriptStructure.SQL_SCRIPT = vSqlScript
            vDataReader.Close()
            vDataReader.Dispose()
            Return 0
        Catch ex As Exception
            If vDataReader IsNot Nothing Then
                vDataReader.Close()
                vDataReader.Dispose()
            End If
            WriteStatusMessage(pConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(62642), _
                StringResolver.GetString(60545), StringResolver.GetString(62579), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Applies the scripts to the database within the given transaction
    ''' </summary>
    ''' <param name="pArrayListOfScripts"></param>
    ''' <param name="pDatabaseConnection"></param>
    ''' <param name="pSqlDatabaseConnection"></param>
    ''' <param name="pSqlDatabaseTransaction"></param>
    ''' <returns></returns>
    Friend Function ApplyScripts(ByVal pArrayListOfScripts As ArrayList, ByVal pDatabaseConnection As Structures.DatabaseConnectionStructure, _
        ByRef pSqlDatabaseConnection As SqlCeConnection, ByRef pSqlDatabaseTransaction As SqlCeTransaction) As Integer

        ' The caller must supply an open connection and an active transaction, and commit or roll
        ' back after this returns. Returns the number of scripts processed, or -1 as soon as any
        ' step fails. Writes made for earlier scripts remain in the transaction.
        Dim vVersionNumber As Integer = 0 : Dim vRowsAffected As Integer = 0 : Dim vRowsChanged As Integer = 0
        Dim vConnectionKeyParameter As QueryParameter : Dim vSchemaNameParameter As QueryParameter
        Dim vModuleNameParameter As QueryParameter : Dim vDateParameter As QueryParameter
        Dim vDataTypeParameter As QueryParameter : Dim vDataTypeLengthParameter As QueryParameter
        Dim vVersionParameter As QueryParameter : Dim vScriptParameter As QueryParameter
        Dim vStringBuilder As New Text.StringBuilder
        Dim vParameters As New ArrayList
        Dim vDataAccess As New SqlCeDataAccess
        Dim vDatabaseWriter As New DatabaseWriter(SqlConnectionString)

        ' Each list item is cast to SqlScriptStructure. An item of another type throws outside any
        ' Try block, so that exception reaches the caller rather than being logged.
        For Each vSqlScript As Structures.SMO.SqlScriptStructure In pArrayListOfScripts

            ' The version number comes back through the ByRef argument and decides both the
            ' version parameter of the insert and which ScriptRunner2 path runs below.
            If GetNextVersionNumber(ConfigurationValue, pDatabaseConnection, vSqlScript, vVersionNumber) < 0 Then
                Return -1
            End If

            ' The builder and parameter list are reused across iterations. Clearing both here
            ' keeps the previous script's command text and parameters from accumulating.
            vStringBuilder.Clear()
            vStringBuilder.Append(StringResolver.GetString(64295))
            vStringBuilder.Append(StringResolver.GetString(3098))
            vStringBuilder.Append(StringResolver.GetString(63722))
            vStringBuilder.Append(StringResolver.GetString(62738))
            vStringBuilder.Append(StringResolver.GetString(64250))
            vStringBuilder.Append(StringResolver.GetString(62782))
            vStringBuilder.Append(StringResolver.GetString(64494))
            vStringBuilder.Append(StringResolver.GetString(64447))
            vStringBuilder.Append(StringResolver.GetString(64329))
            vStringBuilder.Append(StringResolver.GetString(64150))
            vStringBuilder.Append(StringResolver.GetString(3976))
            vStringBuilder.Append(StringResolver.GetString(3282))
            vStringBuilder.Append(StringResolver.GetString(3310))
            vStringBuilder.Append(StringResolver.GetString(9051))
            vStringBuilder.Append(StringResolver.GetString(8998))
            vStringBuilder.Append(StringResolver.GetString(62955))
            vStringBuilder.Append(StringResolver.GetString(62806))
            vStringBuilder.Append(StringResolver.GetString(62854))
            vStringBuilder.Append(StringResolver.GetString(64068))
            vStringBuilder.Append(StringResolver.GetString(64010))
            vStringBuilder.Append(StringResolver.GetString(64466))
            vStringBuilder.Append(StringResolver.GetString(9000))

            vParameters.Clear()

            ' Eight parameters are bound per script, in this order: connection key, schema name,
            ' module name, current date, data type, data type length, version and script body.
            vConnectionKeyParameter = New QueryParameter
            vConnectionKeyParameter.DataType = SqlDbType.Int
            vConnectionKeyParameter.ParameterName = StringResolver.GetString(6978)
            vConnectionKeyParameter.Value = pDatabaseConnection.KEY
            vParameters.Add(vConnectionKeyParameter)

            vSchemaNameParameter = New QueryParameter
            vSchemaNameParameter.DataType = SqlDbType.NVarChar
            vSchemaNameParameter.ParameterName = StringResolver.GetString(8832)
            vSchemaNameParameter.Size = 200
            vSchemaNameParameter.Value = vSqlScript.SQL_SCHEMA_NAME
            vParameters.Add(vSchemaNameParameter)

            vModuleNameParameter = New QueryParameter
            vModuleNameParameter.DataType = SqlDbType.NVarChar
            vModuleNameParameter.ParameterName = StringResolver.GetString(60996)
            vModuleNameParameter.Size = 200
            vModuleNameParameter.Value = vSqlScript.SQL_MODULE_NAME
            vParameters.Add(vModuleNameParameter)

            vDateParameter = New QueryParameter
            vDateParameter.DataType = SqlDbType.DateTime
            vDateParameter.ParameterName = StringResolver.GetString(64278)
            ' Date.Now is taken separately for each script, so scripts in the same batch can
            ' receive slightly different timestamps.
            vDateParameter.Value = Date.Now
            vParameters.Add(vDateParameter)

            vDataTypeParameter = New QueryParameter
            vDataTypeParameter.DataType = SqlDbType.NVarChar
            vDataTypeParameter.ParameterName = StringResolver.GetString(64163)
            ' The data type text is limited to 50 characters, compared with 200 for the schema and
            ' module names.
            vDataTypeParameter.Size = 50
            vDataTypeParameter.Value = vSqlScript.SQL_DATA_TYPE
            vParameters.Add(vDataTypeParameter)

            vDataTypeLengthParameter = New QueryParameter
            vDataTypeLengthParameter.DataType = SqlDbType.Int
            vDataTypeLengthParameter.ParameterName = StringResolver.GetString(62471)
            vDataTypeLengthParameter.Value = vSqlScript.SQL_DATA_TYPE_LENGTH
            vParameters.Add(vDataTypeLengthParameter)

            vVersionParameter = New QueryParameter
            vVersionParameter.DataType = SqlDbType.Int
            vVersionParameter.ParameterName = StringResolver.GetString(62942)
            vVersionParameter.Value = vVersionNumber
            vParameters.Add(vVersionParameter)

            vScriptParameter = New QueryParameter
            ' The script body is bound as NText with no size set, so long scripts are not bound
            ' through a sized NVarChar.
            vScriptParameter.DataType = SqlDbType.NText
            vScriptParameter.ParameterName = StringResolver.GetString(63618)
            vScriptParameter.Value = vSqlScript.SQL_SCRIPT
            vParameters.Add(vScriptParameter)

            Try
                ' The counter is raised just before the write. Because any failure returns -1 at
                ' once, a normal return equals the number of scripts that completed every step.
                vRowsChanged += 1
                ' Runs on the caller's connection and transaction, so the insert commits or rolls
                ' back together with the ScriptRunner2 work that follows.
                vRowsAffected = vDatabaseWriter.ExecuteWithTransaction(vStringBuilder.ToString, vParameters, pSqlDatabaseConnection, pSqlDatabaseTransaction)
            Catch ex As Exception
                WriteStatusMessage(pDatabaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(63648), _
                    StringResolver.GetString(60545), StringResolver.GetString(63591), ex.Message, ex.StackTrace)
                Return -1
            End Try

            ' A version above 1 goes through ExecuteDeployScript; 1 or lower goes through
            ' ExecuteModuleUpdate. For example, a next version of 1 runs the module update, and a
            ' next version of 3 runs the deploy path. Both share the caller's transaction.
            If vVersionNumber > 1 Then
                If ExecuteDeployScript(ConfigurationValue, pDatabaseConnection, vSqlScript, vVersionNumber, pSqlDatabaseConnection, pSqlDatabaseTransaction) < 0 Then
                    Return -1
                End If
            Else
                If ExecuteModuleUpdate(ConfigurationValue, pDatabaseConnection, vSqlScript, vVersionNumber, pSqlDatabaseConnection, pSqlDatabaseTransaction) < 0 Then
                    Return -1
                End If
            End If

        Next

        Return vRowsChanged

    End Function

    ''' <summary>
    ''' Executes a command for the connection within the given transaction
    ''' </summary>
    ''' <param name="pConnectionKey"></param>
    ''' <param name="pSqlDatabaseConnection"></param>
    ''' <param name="pSqlDatabaseTransaction"></param>
    ''' <returns></returns>
    Friend Function ExecuteBatch(ByVal pConnectionKey As Integer, _
        ByRef pSqlDatabaseConnection As SqlCeConnection, ByRef pSqlDatabaseTransaction As SqlCeTransaction) As Integer

        ' Runs one command built from two fragments and bound only to the connection key, inside
        ' the caller's transaction. Returns the row count reported by DatabaseWriter, or -1 after
        ' logging an exception.
        Dim vRowsAffected As Integer = 0
        Dim vStringBuilder As Text.StringBuilder : Dim vParameters As ArrayList
        Dim vKeyParameter As QueryParameter : Dim vDatabaseWriter As DatabaseWriter : Dim vDataAccess As SqlCeDataAccess

        vStringBuilder = New Text.StringBuilder
        vParameters = New ArrayList
        vDataAccess = New SqlCeDataAccess
        vDatabaseWriter = New DatabaseWriter(SqlConnectionString)

        vStringBuilder.Append(StringResolver.GetString(63529))
        vStringBuilder.Append(StringResolver.GetString(61028))

        vKeyParameter = New QueryParameter
        vKeyParameter.DataType = SqlDbType.Int
        vKeyParameter.ParameterName = StringResolver.GetString(6978)
        vKeyParameter.Value = pConnectionKey
        vParameters.Add(vKeyParameter)

        Try
            ' Committing is left to the caller, so the effect of this command is discarded if the
            ' caller rolls back the transaction.
            vRowsAffected = vDatabaseWriter.ExecuteWithTransaction(vStringBuilder.ToString.Trim, vParameters, pSqlDatabaseConnection, pSqlDatabaseTransaction)
            Return vRowsAffected
        Catch ex As Exception
            WriteStatusMessage(pConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(63996), _
                StringResolver.GetString(60545), StringResolver.GetString(63923), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Gets the next version number of the script
    ''' </summary>
    Private Function GetNextVersionNumber(ByVal pConfigurationValue As String, ByVal pDatabaseConnection As Structures.DatabaseConnectionStructure, _
        ByVal pSqlScriptStructure As Structures.SMO.SqlScriptStructure, ByRef pVersionNumber As Integer) As Integer

        ' A new ScriptRunner2 is built on the stored connection string for each call, and its
        ' result is passed through unchanged. ApplyScripts treats any negative value as failure.
        Dim vScriptRunner As New ScriptRunner2(SqlConnectionString)
        Return vScriptRunner.GetNextVersionNumber(pConfigurationValue, pDatabaseConnection, pSqlScriptStructure, pVersionNumber)

    End Function

    ''' <summary>
    ''' Updates the module of the script
    ''' </summary>
    Private Function ExecuteModuleUpdate(ByVal pConfigurationValue As String, ByVal pDatabaseConnection As Structures.DatabaseConnectionStructure, _
        ByVal pSqlScriptStructure As Structures.SMO.SqlScriptStructure, ByVal pVersionNumber As Integer, _
        ByRef pSqlDatabaseConnection As SqlCeConnection, ByRef pSqlDatabaseTransaction As SqlCeTransaction) As Integer

        ' Delegates to ScriptRunner2 with the same connection and transaction ApplyScripts
        ' received, so the module update takes part in the caller's transaction.
        Dim vScriptRunner As New ScriptRunner2(SqlConnectionString)
        Return vScriptRunner.ExecuteModuleUpdate(pConfigurationValue, pDatabaseConnection, pSqlScriptStructure, pVersionNumber, pSqlDatabaseConnection, pSqlDatabaseTransaction)

    End Function

    ''' <summary>
    ''' Deploys the script
    ''' </summary>
    Private Function ExecuteDeployScript(ByVal pConfigurationValue As String, ByVal pDatabaseConnection As Structures.DatabaseConnectionStructure, _
        ByVal pSqlScriptStructure As Structures.SMO.SqlScriptStructure, ByVal pVersionNumber As Integer, _
        ByRef pSqlDatabaseConnection As SqlCeConnection, ByRef pSqlDatabaseTransaction As SqlCeTransaction) As Integer

        ' Delegates the deploy step to ScriptRunner2 on the caller's connection and transaction.
        ' Its return value is checked by ApplyScripts, where a negative value stops the loop.
        Dim vScriptRunner As New ScriptRunner2(SqlConnectionString)
        Return vScriptRunner.ExecuteDeployScript(pConfigurationValue, pDatabaseConnection, pSqlScriptStructure, pVersionNumber, pSqlDatabaseConnection, pSqlDatabaseTransaction)

    End Function

    ''' <summary>
    ''' Writes a message to the message log
    ''' </summary>
    Private Function WriteStatusMessage(ByVal pConnectionKey As Integer, ByVal pMessageTypeCode As String, ByVal pGenericMessage As String, _
        ByVal pModuleName As String, ByVal pModuleMethod As String, ByVal pErrorMessage As String, ByVal pStackTrace As String) As Integer

        ' Builds one log record from the arguments and inserts it through MessageLogRepository2 on
        ' the stored connection string. Returns -1 if the insert reports false and 0 otherwise.
        ' Every caller in this class discards that result.
        Dim vMessageLogRepository As New MessageLogRepository2(SqlConnectionString)
        Dim vMessageLogStructure As New Structures.MessageLog.MessageLogStruct

        vMessageLogStructure.DATABASE_CONNECTION_KEY = pConnectionKey
        vMessageLogStructure.MESSAGE_TYPE_CODE = pMessageTypeCode
        vMessageLogStructure.GENERIC_MESSAGE = pGenericMessage
        vMessageLogStructure.MODULE_NAME = pModuleName
        vMessageLogStructure.MODULE_METHOD = pModuleMethod
        vMessageLogStructure.ERROR_EXCEPTION_MESSAGE = pErrorMessage
        vMessageLogStructure.ERROR_EXCEPTION_STACK_TRACE = pStackTrace

        If Not vMessageLogRepository.InsertMessage(vMessageLogStructure) Then
            Return -1
        End If
        Return 0

    End Function

#End Region


End Class
