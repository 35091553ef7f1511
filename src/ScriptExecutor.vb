' Reads and records per-module script history for database connections in a SQL Server Compact
' store, reached through SqlCeDataAccess and DatabaseWriter. The read methods (TryGetLastModified,
' ReadScriptStructures, LoadScriptText) query through the repository connection string.
' ExecuteScripts and ExecuteStatement instead run inside a connection and transaction that the
' caller passes in and keeps, and neither commits nor rolls it back. Methods report through
' integer codes, where -1 marks failure and caught exceptions are logged through LogCommonMessage.
' SQL text is assembled from StringResolver fragments, and every value goes in as a typed
' QueryParameter entry.
Imports SQLServer.SourceControl

Friend Class ScriptExecutor

#Region "Class Level Variables"
    ''' <summary>
    ''' Engine connection string read from settings; no query here runs on it, and it is only handed
    ''' on as the EngineCSN argument of ScriptRunner2 calls.
    ''' </summary>
    Private _engineCSN As String = ""
    ''' <summary>
    ''' Repository connection string from the constructor; every read, the DatabaseWriter, each
    ''' ScriptRunner2 and the message log are built on it.
    ''' </summary>
    Private _engineRHCSN As String = ""
#End Region

#Region "Constructors"

    ''' <summary>
    ''' The settings value is read once from a new SettingsStore; later calls never re-read it, so a
    ''' settings change needs a new instance to take effect.
    ''' </summary>
    Public Sub New(ByVal RepositoryConnectionString As String)
        'set the engine's connection strings
        Dim ddse As New SettingsStore
        _engineCSN = CStr(ddse.Options(StringResolver.GetString(31544)))
        'set the class level connection string
        _engineRHCSN = RepositoryConnectionString
    End Sub

#End Region

#Region "Module Revision History"

    ''' <summary>
    ''' Looks up one timestamp for the key and module name. Returns 0 and sets LastTimeStamp when
    ''' the scalar is non-null, and returns -2 on DBNull with LastTimeStamp left untouched. Any
    ''' exception is logged and gives -1. If the scalar call returns Nothing, the Equals call
    ''' throws, so that case also ends as -1 through the catch.
    ''' </summary>
    Friend Function TryGetLastModified(ByVal DatabaseConnectionKey As Integer, ByVal ModuleName As String, ByRef LastTimeStamp As Date) As Integer

        Dim SQLQuery As New System.Text.StringBuilder
        Dim SQLParameters As New System.Collections.ArrayList
        ' A new data-access object per call; nothing is kept between calls.
        Dim l_MODULE_REVISION_HISTORY_DAL As New SqlCeDataAccess
        Dim ReturnString As Object = Nothing

        SQLQuery.Append(StringResolver.GetString(55368))
        SQLQuery.Append(StringResolver.GetString(55485))
        SQLQuery.Append(StringResolver.GetString(55546))
        SQLQuery.Append(StringResolver.GetString(56077))

        Dim SQLParameter As QueryParameter
        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.Int
        SQLParameter.ParameterName = StringResolver.GetString(6978)
        SQLParameter.Value = DatabaseConnectionKey
        SQLParameters.Add(SQLParameter)

        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.NVarChar
        SQLParameter.ParameterName = StringResolver.GetString(56082)
        ' Size 200 bounds the module name; ExecuteScripts uses the same size for schema and module
        ' names.
        SQLParameter.Size = 200
        SQLParameter.Value = ModuleName
        SQLParameters.Add(SQLParameter)

        Try
            ReturnString = l_MODULE_REVISION_HISTORY_DAL.QueryScalarWithParameters(_engineRHCSN, SQLQuery.ToString.Trim, SQLParameters)

            If ReturnString.Equals(System.DBNull.Value) = False Then
                ' Convert.ToDateTime accepts a Date or a parsable string; any other value throws
                ' and is reported as -1.
                LastTimeStamp = Convert.ToDateTime(ReturnString)
                Return 0
            End If
            Return -2
        Catch Exception As Exception
            Call LogCommonMessage(DatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(55322), StringResolver.GetString(55331), StringResolver.GetString(55755), Exception.Message, Exception.StackTrace)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Appends one SqlScriptStructure per returned row to the caller's list, which is not cleared
    ''' first, and returns how many it added, or -1 on error. Rows added before a failure stay in
    ''' the list, so after -1 the list may hold a partial result.
    ''' </summary>
    Friend Function ReadScriptStructures(ByVal IncludeOnlyDoNotCheckInReasons As Boolean, ByVal DatabaseConnectionKey As Integer, ByRef ScriptArrayList As ArrayList) As Integer
        Dim RecordCount As Integer = 0
        Dim SQL As New System.Text.StringBuilder
        Dim SQLParameters As New System.Collections.ArrayList
        Dim l_SQL_SCRIPT_DAL As New SqlCeDataAccess

        ' Both variants start with the same four fragments and share the single connection-key
        ' parameter; the flag only changes which fragments follow.
        If IncludeOnlyDoNotCheckInReasons = True Then
            SQL.Append(StringResolver.GetString(55783))
            SQL.Append(StringResolver.GetString(55690))
            SQL.Append(StringResolver.GetString(56485))
            SQL.Append(StringResolver.GetString(56887))
            SQL.Append(StringResolver.GetString(55585))
            SQL.Append(StringResolver.GetString(55546))
            SQL.Append(StringResolver.GetString(57292))
            SQL.Append(StringResolver.GetString(6585))
            SQL.Append(StringResolver.GetString(57169))
            SQL.Append(StringResolver.GetString(57079))
            SQL.Append(StringResolver.GetString(56925))
            SQL.Append(StringResolver.GetString(57151))
            SQL.Append(StringResolver.GetString(7970))
            SQL.Append(StringResolver.GetString(57256))
            SQL.Append(StringResolver.GetString(56444))
            SQL.Append(StringResolver.GetString(55623))
            SQL.Append(StringResolver.GetString(57241))
            SQL.Append(StringResolver.GetString(56449))
            SQL.Append(StringResolver.GetString(55568))
            SQL.Append(StringResolver.GetString(55728))
        Else
            SQL.Append(StringResolver.GetString(55783))
            SQL.Append(StringResolver.GetString(55690))
            SQL.Append(StringResolver.GetString(56485))
            SQL.Append(StringResolver.GetString(56887))
            SQL.Append(StringResolver.GetString(55485))
            SQL.Append(StringResolver.GetString(55546))
            SQL.Append(StringResolver.GetString(56449))
            SQL.Append(StringResolver.GetString(56348))
        End If

        Dim SQLParameter As QueryParameter
        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.Int
        SQLParameter.ParameterName = StringResolver.GetString(6978)
        SQLParameter.Value = DatabaseConnectionKey
        SQLParameters.Add(SQLParameter)

        Dim SQLScriptReader As Data.SqlServerCe.SqlCeDataReader = Nothing
        Try

            SQLScriptReader = l_SQL_SCRIPT_DAL.QueryReaderWithParameters(_engineRHCSN, SQL.ToString.Trim, SQLParameters)

            Do While SQLScriptReader.Read
                Dim SqlStructure As New Structures.SMO.SqlScriptStructure
                ' Convert.ToInt32 and CInt throw on an empty or non-numeric string, and a null
                ' column becomes an empty string through ToString, so either case ends the read
                ' with -1.
                SqlStructure.RECORD_KEY = Convert.ToInt32(SQLScriptReader(StringResolver.GetString(56364)).ToString.Trim)
                SqlStructure.SQL_VERSION_NO = CInt(SQLScriptReader(StringResolver.GetString(56795)).ToString.Trim)
                SqlStructure.SQL_MODULE_NAME = SQLScriptReader(StringResolver.GetString(56826)).ToString.Trim
                ScriptArrayList.Add(SqlStructure)
                RecordCount += 1
            Loop

            ' The reader is released here on success; the catch releases it too, guarded against
            ' Nothing for when the query call itself failed.
            SQLScriptReader.Close()
            SQLScriptReader.Dispose()

            Return RecordCount

        Catch Exception As Exception
            Call LogCommonMessage(DatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(56808), StringResolver.GetString(55331), StringResolver.GetString(56766), Exception.Message, Exception.StackTrace)
            If SQLScriptReader IsNot Nothing Then
                SQLScriptReader.Close()
                SQLScriptReader.Dispose()
            End If
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Fills SQL_SCRIPT of the passed structure from the first row matching the connection key and
    ''' that structure's RECORD_KEY. Returns 0 even when no row matches, and then SQL_SCRIPT is set
    ''' to an empty string; -1 comes only from an exception.
    ''' </summary>
    Friend Function LoadScriptText(ByVal DatabaseConnectionKey As Integer, ByRef SqlScriptStructure As Structures.SMO.SqlScriptStructure) As Integer
        Dim SQLScript As String = ""
        Dim SQL As New System.Text.StringBuilder
        Dim SQLParameters As New System.Collections.ArrayList
        Dim l_SQL_SCRIPT_DAL As New SqlCeDataAccess

        SQL.Append(StringResolver.GetString(56693))
        SQL.Append(StringResolver.GetString(55485))
        SQL.Append(StringResolver.GetString(55546))
        SQL.Append(StringResolver.GetString(56659))

        Dim SQLParameter As QueryParameter

        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.Int
        SQLParameter.ParameterName = StringResolver.GetString(6978)
        SQLParameter.Value = DatabaseConnectionKey
        SQLParameters.Add(SQLParameter)

        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.Int
        SQLParameter.ParameterName = StringResolver.GetString(2181)
        SQLParameter.Value = SqlScriptStructure.RECORD_KEY
        SQLParameters.Add(SQLParameter)

        Dim SQLScriptReader As Data.SqlServerCe.SqlCeDataReader = Nothing
        Try

            SQLScriptReader = l_SQL_SCRIPT_DAL.QueryReaderWithParameters(_engineRHCSN, SQL.ToString.Trim, SQLParameters)

            Do While SQLScriptReader.Read
                SQLScript = SQLScriptReader(StringResolver.GetString(56592)).ToString.Trim
                ' Only the first row is read; any further matching rows are ignored.
                Exit Do
            Loop

            SqlScriptStructure.SQL_SCRIPT = SQLScript

            SQLScriptReader.Close()
            SQLScriptReader.Dispose()

            Return 0

        Catch Exception As Exception
            ' The reader is disposed before the failure is logged.
            If SQLScriptReader IsNot Nothing Then
                SQLScriptReader.Close()
                SQLScriptReader.Dispose()
            End If
            Call LogCommonMessage(DatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(56580), StringResolver.GetString(55331), StringResolver.GetString(58059), Exception.Message, Exception.StackTrace)
        End Try

        Return -1
    End Function

#End Region

#Region "Transactional Related Functions"

#Region "SQL Scripts"

    ''' <summary>
    ''' Runs the list in order inside the caller's transaction. For each script it gets the next
    ''' version number and inserts one row with connection key, schema, module name, current time,
    ''' version and script text. It then calls one of two ScriptRunner2 follow-ups chosen by that
    ''' version. Returns the number of scripts processed, or -1 at the first failure, leaving
    ''' earlier writes for the transaction owner to keep or roll back. Example: with three scripts
    ''' and the second failing, -1 comes back after the first was fully written.
    ''' </summary>
    Friend Function ExecuteScripts(ByVal ScriptList As ArrayList, ByVal DatabaseConnectionStructure As Structures.DatabaseConnectionStructure, ByRef DestinationConnection As Data.SqlServerCe.SqlCeConnection, ByRef sqltransaction As Data.SqlServerCe.SqlCeTransaction) As Integer
        Dim VersionNumber As Integer = 0
        Dim RC As Integer = 0
        Dim SQLScriptRecordCount As Integer = 0
        Dim SQL As New System.Text.StringBuilder
        Dim SQLParameterArrayList As New ArrayList
        Dim SQLParameter As QueryParameter
        Dim SqlScriptDal As New SqlCeDataAccess
        Dim l_MODULE_REVISION_HISTORY_bal As New DatabaseWriter(_engineRHCSN)
        For Each SqlScriptStructure As Structures.SMO.SqlScriptStructure In ScriptList
            ' VersionNumber is filled by reference; a negative result stops the whole batch before
            ' this script's row is written.
            If GetModuleSQLScriptsCountByKeyAndVersion(_engineCSN, DatabaseConnectionStructure, SqlScriptStructure, VersionNumber) < 0 Then
                Return -1
            End If

            ' The builder and parameter list are reused across iterations, so both are cleared
            ' before each script.
            SQL.Clear()
            SQL.Append(StringResolver.GetString(58304))
            SQL.Append(StringResolver.GetString(3098))
            SQL.Append(StringResolver.GetString(58265))
            SQL.Append(StringResolver.GetString(58093))
            SQL.Append(StringResolver.GetString(57995))
            SQL.Append(StringResolver.GetString(58032))
            SQL.Append(StringResolver.GetString(58291))
            SQL.Append(StringResolver.GetString(58197))
            SQL.Append(StringResolver.GetString(3976))
            SQL.Append(StringResolver.GetString(3282))
            SQL.Append(StringResolver.GetString(3310))
            SQL.Append(StringResolver.GetString(9051))
            SQL.Append(StringResolver.GetString(8998))
            SQL.Append(StringResolver.GetString(57929))
            SQL.Append(StringResolver.GetString(57975))
            SQL.Append(StringResolver.GetString(57858))
            SQL.Append(StringResolver.GetString(57893))
            SQL.Append(StringResolver.GetString(9000))

            SQLParameterArrayList.Clear()
            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.Int
            SQLParameter.ParameterName = StringResolver.GetString(6978)
            SQLParameter.Value = DatabaseConnectionStructure.KEY
            SQLParameterArrayList.Add(SQLParameter)

            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.NVarChar
            SQLParameter.ParameterName = StringResolver.GetString(8832)
            SQLParameter.Size = 200
            SQLParameter.Value = SqlScriptStructure.SQL_SCHEMA_NAME
            SQLParameterArrayList.Add(SQLParameter)

            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.NVarChar
            SQLParameter.ParameterName = StringResolver.GetString(56082)
            SQLParameter.Size = 200
            SQLParameter.Value = SqlScriptStructure.SQL_MODULE_NAME
            SQLParameterArrayList.Add(SQLParameter)

            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.DateTime
            SQLParameter.ParameterName = StringResolver.GetString(58227)
            ' Date.Now is local time, taken per script, so scripts in one batch can carry
            ' different timestamps.
            SQLParameter.Value = Date.Now
            SQLParameterArrayList.Add(SQLParameter)

            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.Int
            SQLParameter.ParameterName = StringResolver.GetString(58131)
            SQLParameter.Value = VersionNumber
            SQLParameterArrayList.Add(SQLParameter)

            SQLParameter = New QueryParameter
            SQLParameter.DataType = SqlDbType.NText
            SQLParameter.ParameterName = StringResolver.GetString(58175)
            SQLParameter.Value = SqlScriptStructure.SQL_SCRIPT
            SQLParameterArrayList.Add(SQLParameter)

            Try
                ' A throw from the execute returns -1 at once. So on a normal return the count
                ' equals the list length, and an empty list gives 0.
                SQLScriptRecordCount += 1
                RC = l_MODULE_REVISION_HISTORY_bal.ExecuteWithTransaction(SQL.ToString(), SQLParameterArrayList, DestinationConnection, sqltransaction)
            Catch Exception As Exception
                Call LogCommonMessage(DatabaseConnectionStructure.KEY, StringResolver.GetString(17747), StringResolver.GetString(58156), StringResolver.GetString(55331), StringResolver.GetString(57577), Exception.Message, Exception.StackTrace)
                Return -1
            End Try
            ' A version of 1 or lower goes to the update path (ExecuteModuleUpdate), any higher
            ' one to the deploy path (ExecuteDeployScript). For example, version 1 takes the
            ' update path and version 3 the deploy path. A negative result from either ends the
            ' batch with -1 without logging here.
            If VersionNumber > 1 Then
                If InsertModuleRevisionHistoryExecutedScriptsByConnection(_engineCSN, DatabaseConnectionStructure, SqlScriptStructure, VersionNumber, DestinationConnection, sqltransaction) < 0 Then
                    Return -1
                End If
            Else
                If UpdateModuleRevisionHistoryExecutedScriptsByConnection(_engineCSN, DatabaseConnectionStructure, SqlScriptStructure, VersionNumber, DestinationConnection, sqltransaction) < 0 Then
                    Return -1
                End If
            End If
        Next
        Return SQLScriptRecordCount
    End Function

    ''' <summary>
    ''' Runs one statement built from two fragments, bound only to the connection key, inside the
    ''' caller's transaction. Returns whatever ExecuteWithTransaction returns, or -1 after a logged
    ''' exception.
    ''' </summary>
    Friend Function ExecuteStatement(ByVal DatabaseConnectionKey As Integer, ByRef DestinationConnection As Data.SqlServerCe.SqlCeConnection, ByRef SQLTransaction As Data.SqlServerCe.SqlCeTransaction) As Integer
        Dim RecordCount As Integer = 0
        Dim SQL As New System.Text.StringBuilder
        Dim SQLParameterList As New System.Collections.ArrayList
        Dim l_SQL_SCRIPT_DAL As New SqlCeDataAccess
        Dim l_MODULE_REVISION_HISTORY_bal As New DatabaseWriter(_engineRHCSN)

        SQL.Append(StringResolver.GetString(57529))
        SQL.Append(StringResolver.GetString(55546))

        Dim SQLParameter As QueryParameter

        SQLParameter = New QueryParameter
        SQLParameter.DataType = SqlDbType.Int
        SQLParameter.ParameterName = StringResolver.GetString(6978)
        SQLParameter.Value = DatabaseConnectionKey
        SQLParameterList.Add(SQLParameter)

        Try
            RecordCount = l_MODULE_REVISION_HISTORY_bal.ExecuteWithTransaction(SQL.ToString.Trim, SQLParameterList, DestinationConnection, SQLTransaction)
            Return RecordCount

        Catch Exception As Exception
            Call LogCommonMessage(DatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(57430), StringResolver.GetString(55331), StringResolver.GetString(57363), Exception.Message, Exception.StackTrace)
        End Try

        Return -1
    End Function

#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Each private helper creates a fresh ScriptRunner2 on the repository string, forwards its
    ''' arguments unchanged and passes back that object's return code.
    ''' </summary>
    Private Function GetModuleSQLScriptsCountByKeyAndVersion(ByVal EngineCSN As String, ByVal DatabaseConnectionStructure As Structures.DatabaseConnectionStructure, ByVal SqlScriptStructure As Structures.SMO.SqlScriptStructure, ByRef VersionNumber As Integer) As Integer
        Dim l_MODULE_REVISION_HISTORY_SCRIPTS As New ScriptRunner2(_engineRHCSN)
        Return l_MODULE_REVISION_HISTORY_SCRIPTS.GetNextVersionNumber(EngineCSN, DatabaseConnectionStructure, SqlScriptStructure, VersionNumber)
    End Function

    ''' <summary>
    ''' Receives the version number as ScriptCount; ExecuteScripts calls it when the version is 1 or
    ''' lower.
    ''' </summary>
    Private Function UpdateModuleRevisionHistoryExecutedScriptsByConnection(ByVal EngineCSN As String, ByVal DatabaseConnectionStructure As Structures.DatabaseConnectionStructure, ByVal SqlScriptStructure As Structures.SMO.SqlScriptStructure, ByVal ScriptCount As Integer, ByRef DestinationConnection As Data.SqlServerCe.SqlCeConnection, ByRef sqltransaction As Data.SqlServerCe.SqlCeTransaction) As Integer
        Dim l_MODULE_REVISION_HISTORY_SCRIPTS As New ScriptRunner2(_engineRHCSN)
        Return l_MODULE_REVISION_HISTORY_SCRIPTS.ExecuteModuleUpdate(EngineCSN, DatabaseConnectionStructure, SqlScriptStructure, ScriptCount, DestinationConnection, sqltransaction)
    End Function

    ''' <summary>
    ''' Receives the version number as ScriptCount; ExecuteScripts calls it when the version is
    ''' above 1.
    ''' </summary>
    Private Function InsertModuleRevisionHistoryExecutedScriptsByConnection(ByVal EngineCSN As String, ByVal DatabaseConnectionStructure As Structures.DatabaseConnectionStructure, ByVal SqlScriptStructure As Structures.SMO.SqlScriptStructure, ByVal ScriptCount As Integer, ByRef DestinationConnection As Data.SqlServerCe.SqlCeConnection, ByRef sqltransaction As Data.SqlServerCe.SqlCeTransaction) As Integer
        Dim l_MODULE_REVISION_HISTORY_SCRIPTS As New ScriptRunner2(_engineRHCSN)
        Return l_MODULE_REVISION_HISTORY_SCRIPTS.ExecuteDeployScript(EngineCSN, DatabaseConnectionStructure, SqlScriptStructure, ScriptCount, DestinationConnection, sqltransaction)
    End Function

    ''' <summary>
    ''' Writes one entry to the message log through MessageLogRepository2 and returns 0 when
    ''' InsertMessage reports success, -1 otherwise. Every caller in this class discards the result,
    ''' so a failed log write never changes their own return codes.
    ''' </summary>
    Private Function LogCommonMessage(ByVal DatabaseConnectionKey As Integer, ByVal MessageTypeCode As String, ByVal GenericMessage As String, ByVal ModuleName As String, ByVal ModuleMethod As String, ByVal ExceptionMessage As String, ByVal ExceptionStackTrace As String) As Integer
        Dim MessageLogStructure As Structures.MessageLog.MessageLogStruct
        Dim MessageLog As New MessageLogRepository2(_engineRHCSN)

        MessageLogStructure = New Structures.MessageLog.MessageLogStruct
        MessageLogStructure.DATABASE_CONNECTION_KEY = DatabaseConnectionKey
        MessageLogStructure.MESSAGE_TYPE_CODE = MessageTypeCode
        MessageLogStructure.GENERIC_MESSAGE = GenericMessage
        MessageLogStructure.MODULE_NAME = ModuleName
        MessageLogStructure.MODULE_METHOD = ModuleMethod
        MessageLogStructure.ERROR_EXCEPTION_MESSAGE = ExceptionMessage
        MessageLogStructure.ERROR_EXCEPTION_STACK_TRACE = ExceptionStackTrace

        If MessageLog.InsertMessage(MessageLogStructure) Then
            Return 0
        End If
        Return -1
    End Function

#End Region

End Class
