' Runs versioned SQL scripts against a local SQL Server Compact store through helper data classes,
' keeping one connection string and one settings-derived table name for every call. The read
' methods (QueryScalarDate, LoadScriptList, LoadScriptText) open their own reader or scalar query
' and report through integer codes plus ByRef outputs. The write methods (ApplyScripts,
' InsertVersionRecord) run inside a connection and transaction that the caller supplies, and they
' never commit or roll back, so the caller decides what to keep after a failure. Each public
' method that catches an exception writes a message-log entry and returns -1.
Option Explicit On
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures

''' <summary>
''' Holds no open connection between calls, so each method builds its own SQL, parameter list and
''' helper objects from the two fields set in the constructor.
''' </summary>
Friend Class SchemaUpdater

#Region "Internal Constants and Variables"
    ''' <summary>
    ''' Table name read from settings in the constructor and passed to every ScriptRunner2 call that
    ''' ApplyScripts makes.
    ''' </summary>
    Private mstrTableName As String = "" 'Table Name Variables
    ''' <summary>
    ''' Connection string given to every helper this class creates, including the message-log writer
    ''' used on errors.
    ''' </summary>
    Private mstrConnectionString As String 'Connection Variables
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Loads the table name from SettingsStore first and then stores the caller's connection
    ''' string, so both fields are set before any other method runs.
    ''' </summary>
    Friend Sub New(ByVal iostrDatabaseConnectionString As String)
        '------------------------------------------------------------------------------
        ' Date Created: 03/05/2017
        ' Purpose: Constructor for the SqlScripts Class.
        '------------------------------------------------------------------------------

        Dim lobjDatabaseAPI As SettingsStore

        mstrConnectionString = ""

        lobjDatabaseAPI = New SettingsStore
        ' CStr turns whatever Options returns for the resolved key into the table name; a value
        ' that cannot convert makes the constructor throw.
        mstrTableName = CStr(lobjDatabaseAPI.Options(StringResolver.GetString(30858)))

        mstrConnectionString = iostrDatabaseConnectionString

    End Sub
#End Region

#Region "Sql Scripting Methods"

    ''' <summary>
    ''' Returns 0 and sets oodttSqlCreationDate when the scalar query yields a value, -2 when it
    ''' yields Nothing or DBNull (the ByRef date is then left untouched), and -1 after logging any
    ''' exception.
    ''' </summary>
    Friend Function QueryScalarDate(ByVal iointDatabaseConnectionKey As Integer, ByVal iostrModuleName As String, ByRef oodttSqlCreationDate As Date) As Integer

        Dim lalstParameters As ArrayList
        Dim lstrSql As System.Text.StringBuilder
        Dim lclsSqlDatabaseOperations As SqlCeDataAccess
        Dim lsqlType_Set As QueryParameter
        Dim lsqlType_Where As QueryParameter
        Dim lobjResult As Object = Nothing

        'Build select sql.
        lstrSql = New System.Text.StringBuilder
        lalstParameters = New ArrayList
        lclsSqlDatabaseOperations = New SqlCeDataAccess

        ' The query text is joined from resolved fragments in this fixed order; changing or
        ' reordering a fragment changes the statement that runs.
        lstrSql.Append(StringResolver.GetString(12307))
        lstrSql.Append(StringResolver.GetString(12414))
        lstrSql.Append(StringResolver.GetString(12332))
        lstrSql.Append(StringResolver.GetString(12689))

        'Add parameters. 
        lsqlType_Where = New QueryParameter
        ' This Int parameter carries the connection key, and it is built the same way in every
        ' query this class makes.
        With lsqlType_Where
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(6978)
            .Value = iointDatabaseConnectionKey
        End With
        lalstParameters.Add(lsqlType_Where)

        lsqlType_Set = New QueryParameter
        With lsqlType_Set
            .DataType = SqlDbType.NVarChar
            .ParameterName = StringResolver.GetString(12774)
            .Size = 200
            ' The module name is trimmed before binding, so leading or trailing spaces in the
            ' caller's value do not affect the match.
            .Value = iostrModuleName.Trim()
        End With
        lalstParameters.Add(lsqlType_Set)

        Try

            'Get most recent creation date.
            lobjResult = lclsSqlDatabaseOperations.QueryScalarWithParameters(mstrConnectionString, lstrSql.ToString().Trim(), lalstParameters)

            'Verify there is data, if not return -2.
            If lobjResult IsNot Nothing AndAlso lobjResult.Equals(DBNull.Value) = False Then
                oodttSqlCreationDate = Convert.ToDateTime(lobjResult)
            Else
                Return -2
            End If

            Return 0

        Catch ex As Exception

            Call insert_MessageLog_Message(iointDatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(12717), StringResolver.GetString(12656), StringResolver.GetString(12641), ex.Message, ex.StackTrace)
            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Appends one SqlScriptStructure per row to the caller's octblSqlScripts list without clearing
    ''' it first, and returns how many rows it added, or -1 after logging an exception.
    ''' </summary>
    Friend Function LoadScriptList(ByVal ioblnExtendedList As Boolean, ByVal iointDatabaseConnectionKey As Integer, ByRef octblSqlScripts As ArrayList) As Integer

        Dim lintRecordsCount As Integer = 0
        Dim lalstParameters As ArrayList
        Dim lstrSql As System.Text.StringBuilder
        Dim lclsSqlDatabaseOperations As SqlCeDataAccess
        Dim lsqlData As SqlCeDataReader = Nothing
        Dim lsqlType_Where As QueryParameter
        Dim lstcSqlScript As SqlScriptStructure

        'Build select sql.
        lstrSql = New System.Text.StringBuilder
        lalstParameters = New ArrayList
        lclsSqlDatabaseOperations = New SqlCeDataAccess

        ' The extended flag only chooses which set of fragments makes up the SELECT; both shapes
        ' are read by the same loop below, so both must return the four columns read there.
        If ioblnExtendedList = True Then
            lstrSql.Append(StringResolver.GetString(12603))
            lstrSql.Append(StringResolver.GetString(13833))
            lstrSql.Append(StringResolver.GetString(14285))
            lstrSql.Append(StringResolver.GetString(13989))
            lstrSql.Append(StringResolver.GetString(13878))
            lstrSql.Append(StringResolver.GetString(12332))
            lstrSql.Append(StringResolver.GetString(13526))
            lstrSql.Append(StringResolver.GetString(14186))
            lstrSql.Append(StringResolver.GetString(13384))
            lstrSql.Append(StringResolver.GetString(13712))
            lstrSql.Append(StringResolver.GetString(13363))
            lstrSql.Append(StringResolver.GetString(14311))
            lstrSql.Append(StringResolver.GetString(13949))
            lstrSql.Append(StringResolver.GetString(14013))
            lstrSql.Append(StringResolver.GetString(12585))
            lstrSql.Append(StringResolver.GetString(13500))
            lstrSql.Append(StringResolver.GetString(13538))
            lstrSql.Append(StringResolver.GetString(14024))
            lstrSql.Append(StringResolver.GetString(14086))
            lstrSql.Append(StringResolver.GetString(14063))
        Else
            lstrSql.Append(StringResolver.GetString(12603))
            lstrSql.Append(StringResolver.GetString(13833))
            lstrSql.Append(StringResolver.GetString(14285))
            lstrSql.Append(StringResolver.GetString(13989))
            lstrSql.Append(StringResolver.GetString(12414))
            lstrSql.Append(StringResolver.GetString(12332))
            lstrSql.Append(StringResolver.GetString(14024))
            lstrSql.Append(StringResolver.GetString(13638))
        End If

        'Add parameters. 
        lsqlType_Where = New QueryParameter
        With lsqlType_Where
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(6978)
            .Value = iointDatabaseConnectionKey
        End With
        lalstParameters.Add(lsqlType_Where)

        Try

            'Get the scripts.
            lsqlData = lclsSqlDatabaseOperations.QueryReaderWithParameters(mstrConnectionString, lstrSql.ToString().Trim(), lalstParameters)

            ' For example, three rows append three structures and return 3, while no rows return 0
            ' and leave the list as it was.
            Do While lsqlData.Read
                lstcSqlScript = New SqlScriptStructure
                With lstcSqlScript
                    ' Each column is turned into a string, trimmed, then converted; a value that
                    ' does not convert throws into the Catch, which returns -1 while the rows
                    ' already appended stay in the caller's list.
                    .RECORD_KEY = Convert.ToInt32(lsqlData(StringResolver.GetString(13622)).ToString().Trim())
                    .SQL_VERSION_NO = CInt(lsqlData(StringResolver.GetString(15069)).ToString().Trim())
                    .SQL_MODULE_NAME = lsqlData(StringResolver.GetString(13612)).ToString().Trim()
                    .SQL_CREATION_DATE = CDate(lsqlData(StringResolver.GetString(13585)).ToString().Trim())
                    octblSqlScripts.Add(lstcSqlScript)
                End With
                lintRecordsCount = lintRecordsCount + 1
            Loop

            ' The reader is closed here on success; the Finally block below also runs on every
            ' exit path, so it covers the exception case.
            lsqlData.Close()
            lsqlData.Dispose()

            Return lintRecordsCount

        Catch ex As Exception

            Call insert_MessageLog_Message(iointDatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(15103), StringResolver.GetString(12656), StringResolver.GetString(14989), ex.Message, ex.StackTrace)
            Return -1

        Finally

            If lsqlData IsNot Nothing Then
                lsqlData.Close()
                lsqlData.Dispose()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Reads the script body for the row whose RECORD_KEY is in ioSqlScript and writes it into
    ''' SQL_SCRIPT; ioSqlScript is ByRef so the caller's variable gets the text, and the method
    ''' returns 0 on success or -1 after logging.
    ''' </summary>
    Friend Function LoadScriptText(ByVal iointDatabaseConnectionKey As Integer, ByRef ioSqlScript As SqlScriptStructure) As Integer

        Dim lintReturnValue As Integer
        Dim lalstParameters As ArrayList
        Dim lstrSql As System.Text.StringBuilder
        Dim lclsSqlDatabaseOperations As SqlCeDataAccess
        Dim lsqlData As SqlCeDataReader = Nothing
        Dim lsqlType_Set As QueryParameter
        Dim lsqlType_Where As QueryParameter
        Dim lstrSqlScript As String = ""

        'Build select sql.
        lintReturnValue = 0
        lstrSql = New System.Text.StringBuilder
        lalstParameters = New ArrayList
        lclsSqlDatabaseOperations = New SqlCeDataAccess

        lstrSql.Append(StringResolver.GetString(14971))
        lstrSql.Append(StringResolver.GetString(12414))
        lstrSql.Append(StringResolver.GetString(12332))
        lstrSql.Append(StringResolver.GetString(15014))

        'Add parameters. 
        lsqlType_Where = New QueryParameter
        With lsqlType_Where
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(6978)
            .Value = iointDatabaseConnectionKey
        End With
        lalstParameters.Add(lsqlType_Where)

        lsqlType_Set = New QueryParameter
        With lsqlType_Set
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(2181)
            ' The record key comes from the structure passed in, so RECORD_KEY must already be
            ' filled, for example by LoadScriptList.
            .Value = ioSqlScript.RECORD_KEY
        End With
        lalstParameters.Add(lsqlType_Set)

        Try

            'Get the script text.
            lsqlData = lclsSqlDatabaseOperations.QueryReaderWithParameters(mstrConnectionString, lstrSql.ToString().Trim(), lalstParameters)

            ' Only the first row is used: Exit Do stops after one read, and when there are no rows
            ' SQL_SCRIPT gets the initial value of lstrSqlScript.
            Do While lsqlData.Read
                lstrSqlScript = lsqlData(StringResolver.GetString(14945)).ToString().Trim()
                Exit Do
            Loop

            ioSqlScript.SQL_SCRIPT = lstrSqlScript

            lsqlData.Close()
            lsqlData.Dispose()

            Return lintReturnValue

        Catch ex As Exception
            ' There is no Finally here, so the Catch closes the reader itself before logging.
            If lsqlData IsNot Nothing Then
                lsqlData.Close()
                lsqlData.Dispose()
            End If

            Call insert_MessageLog_Message(iointDatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(14868), StringResolver.GetString(12656), StringResolver.GetString(15323), ex.Message, ex.StackTrace)
            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Runs each script in ioalstSqlScripts in list order on the caller's connection and
    ''' transaction: it looks up a version number, runs the statement built below with that version,
    ''' then runs either the deploy or the update step. It returns the number of scripts processed,
    ''' or -1 on the first failure; statements already run for earlier scripts stay in the open
    ''' transaction for the caller to commit or roll back.
    ''' </summary>
    Friend Function ApplyScripts(ByVal ioalstSqlScripts As ArrayList, ByVal ioDeploymentWorkList_Structure As DatabaseConnectionStructure, ByRef ioSqlConnection As SqlCeConnection, ByRef ioSqlTransaction As SqlCeTransaction) As Integer

        Dim lintReturnValue As Integer
        Dim lsqlCeType_Set As QueryParameter
        Dim lsqlCeType_Where As QueryParameter
        Dim lsqlCeType_SqlScriptsWhere As QueryParameter
        Dim lsqlCeType_SqlScriptsSet As QueryParameter
        Dim lsqlCeType_SqlScriptsVersionNo As QueryParameter
        Dim lsqlCeType_SqlScripts As QueryParameter
        Dim lintRecordsCount As Integer
        Dim lstcSqlScript As SqlScriptStructure
        Dim lintSqlScriptVersion As Integer = 0

        lintRecordsCount = 0

        Dim lstrItem As New System.Text.StringBuilder
        Dim lalstSqlParameters As New ArrayList
        Dim lclsDatabaseCommand As New SqlCeDataAccess
        Dim lclsSqlCeDatabaseOperations As New DatabaseWriter(mstrConnectionString)

        'Process scripts.
        For Each lobjItem As Object In ioalstSqlScripts

            ' Every list element must be a SqlScriptStructure, because CType throws otherwise, and
            ' that throw is not caught inside this method.
            lstcSqlScript = CType(lobjItem, SqlScriptStructure)

            'Get the version number for this script.
            If select_Script_recentversion(mstrTableName, ioDeploymentWorkList_Structure, lstcSqlScript, lintSqlScriptVersion) < 0 Then
                Return -1
            End If

            'Insert item now.
            lstrItem.Clear()

            lstrItem.Append(StringResolver.GetString(15357))
            lstrItem.Append(StringResolver.GetString(3098))
            lstrItem.Append(StringResolver.GetString(15248))
            lstrItem.Append(StringResolver.GetString(15285))
            lstrItem.Append(StringResolver.GetString(15186))
            lstrItem.Append(StringResolver.GetString(15226))
            lstrItem.Append(StringResolver.GetString(14513))
            lstrItem.Append(StringResolver.GetString(14410))
            lstrItem.Append(StringResolver.GetString(3976))
            lstrItem.Append(StringResolver.GetString(3282))
            lstrItem.Append(StringResolver.GetString(3310))
            lstrItem.Append(StringResolver.GetString(9051))
            lstrItem.Append(StringResolver.GetString(8998))
            lstrItem.Append(StringResolver.GetString(14588))
            lstrItem.Append(StringResolver.GetString(14490))
            lstrItem.Append(StringResolver.GetString(15122))
            lstrItem.Append(StringResolver.GetString(15157))
            lstrItem.Append(StringResolver.GetString(9000))

            lalstSqlParameters.Clear()

            lsqlCeType_Where = New QueryParameter
            With lsqlCeType_Where
                .DataType = SqlDbType.Int
                .ParameterName = StringResolver.GetString(6978)
                .Value = ioDeploymentWorkList_Structure.KEY
            End With
            lalstSqlParameters.Add(lsqlCeType_Where)

            lsqlCeType_SqlScriptsWhere = New QueryParameter
            With lsqlCeType_SqlScriptsWhere
                .DataType = SqlDbType.NVarChar
                .ParameterName = StringResolver.GetString(8832)
                .Size = 200
                .Value = lstcSqlScript.SQL_SCHEMA_NAME
            End With
            lalstSqlParameters.Add(lsqlCeType_SqlScriptsWhere)

            lsqlCeType_SqlScriptsSet = New QueryParameter
            With lsqlCeType_SqlScriptsSet
                .DataType = SqlDbType.NVarChar
                .ParameterName = StringResolver.GetString(12774)
                .Size = 200
                .Value = lstcSqlScript.SQL_MODULE_NAME
            End With
            lalstSqlParameters.Add(lsqlCeType_SqlScriptsSet)

            lsqlCeType_Set = New QueryParameter
            With lsqlCeType_Set
                .DataType = SqlDbType.DateTime
                .ParameterName = StringResolver.GetString(14451)
                ' Each row gets the local time at which its parameters are built, so scripts in
                ' one call get slightly different timestamps.
                .Value = Date.Now()
            End With
            lalstSqlParameters.Add(lsqlCeType_Set)

            lsqlCeType_SqlScriptsVersionNo = New QueryParameter
            With lsqlCeType_SqlScriptsVersionNo
                .DataType = SqlDbType.Int
                .ParameterName = StringResolver.GetString(14544)
                .Value = lintSqlScriptVersion
            End With
            lalstSqlParameters.Add(lsqlCeType_SqlScriptsVersionNo)

            lsqlCeType_SqlScripts = New QueryParameter
            With lsqlCeType_SqlScripts
                .DataType = SqlDbType.NText
                .ParameterName = StringResolver.GetString(14355)
                ' The full script body is bound as NText, so SQL_SCRIPT must already hold the
                ' text, as LoadScriptText provides.
                .Value = lstcSqlScript.SQL_SCRIPT
            End With
            lalstSqlParameters.Add(lsqlCeType_SqlScripts)

            Try

                lintReturnValue = lclsSqlCeDatabaseOperations.ExecuteWithTransaction(lstrItem.ToString(), lalstSqlParameters, ioSqlConnection, ioSqlTransaction)
                ' The count goes up once this statement succeeds, before the deploy or update
                ' step; if that step then fails, the method still returns -1.
                lintRecordsCount = lintRecordsCount + 1

            Catch ex As Exception
                Call insert_MessageLog_Message(ioDeploymentWorkList_Structure.KEY, StringResolver.GetString(17747), StringResolver.GetString(14336), StringResolver.GetString(12656), StringResolver.GetString(14805), ex.Message, ex.StackTrace)
                Return -1
            End Try

            'Run the script according to its version.
            If lintSqlScriptVersion > 1 Then
                If insert_SqlScript(mstrTableName, ioDeploymentWorkList_Structure, lstcSqlScript, lintSqlScriptVersion, ioSqlConnection, ioSqlTransaction) < 0 Then
                    Return -1
                End If
            Else
                If update_SqlScript(mstrTableName, ioDeploymentWorkList_Structure, lstcSqlScript, lintSqlScriptVersion, ioSqlConnection, ioSqlTransaction) < 0 Then
                    Return -1
                End If
            End If
        Next

        Return lintRecordsCount

    End Function
    ''' <summary>
    ''' Runs one parameterized statement inside the caller's transaction and returns the
    ''' affected-row count that DatabaseWriter reports (for example 1), or -1 after logging an
    ''' exception.
    ''' </summary>
    Friend Function InsertVersionRecord(ByVal iointDatabaseConnectionKey As Integer, ByRef ioSqlConnection As SqlCeConnection, ByRef ioSqlTransaction As SqlCeTransaction) As Integer

        Dim lintReturnValue As Integer
        Dim lintRecordsEffected As Integer = 0
        Dim lalstSqlParameters As ArrayList
        Dim lsqlCeType_Set As QueryParameter
        Dim lstrSql As System.Text.StringBuilder
        Dim lclsSqlDatabaseOperations As SqlCeDataAccess
        Dim lclsSqlCeDatabaseOperations As DatabaseWriter

        lstrSql = New System.Text.StringBuilder
        lalstSqlParameters = New ArrayList
        lclsSqlDatabaseOperations = New SqlCeDataAccess
        lclsSqlCeDatabaseOperations = New DatabaseWriter(mstrConnectionString)

        lstrSql.Append(StringResolver.GetString(14829))
        lstrSql.Append(StringResolver.GetString(12332))

        lsqlCeType_Set = New QueryParameter
        With lsqlCeType_Set
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(6978)
            .Value = iointDatabaseConnectionKey
        End With
        lalstSqlParameters.Add(lsqlCeType_Set)

        Try

            ' Nothing is committed here; the change becomes durable only if the caller commits
            ' ioSqlTransaction.
            lintRecordsEffected = lclsSqlCeDatabaseOperations.ExecuteWithTransaction(lstrSql.ToString().Trim(), lalstSqlParameters, ioSqlConnection, ioSqlTransaction)
            lintReturnValue = lintRecordsEffected

        Catch ex As Exception

            Call insert_MessageLog_Message(iointDatabaseConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(14720), StringResolver.GetString(12656), StringResolver.GetString(14666), ex.Message, ex.StackTrace)
            lintReturnValue = -1

        End Try

        Return lintReturnValue

    End Function

#End Region

#Region "Sql Scripting Private Methods"

    ''' <summary>
    ''' Hands the version lookup to a new ScriptRunner2; the result code is returned as is, and the
    ''' version comes back through ioSqlScriptVersion, which ApplyScripts treats as failed when the
    ''' code is below 0.
    ''' </summary>
    Private Function select_Script_recentversion(ByVal iostrTableName As String, ByVal ioDatabaseConnectionStructure As DatabaseConnectionStructure, ByVal iosqlSqlScriptStructure As SqlScriptStructure, ByRef ioSqlScriptVersion As Integer) As Integer

        Dim lclsScriptOperations As ScriptRunner2

        lclsScriptOperations = New ScriptRunner2(mstrConnectionString)
        Return lclsScriptOperations.GetNextVersionNumber(iostrTableName, ioDatabaseConnectionStructure, iosqlSqlScriptStructure, ioSqlScriptVersion)

    End Function
    ''' <summary>
    ''' Reached from ApplyScripts when the version is 1 or less, using the same connection and
    ''' transaction so the update joins the same unit of work.
    ''' </summary>
    Private Function update_SqlScript(ByVal iostrTableName As String, ByVal ioDatabaseConnectionStructure As DatabaseConnectionStructure, ByVal iosqlSqlScriptStructure As SqlScriptStructure, ByVal iointsqlVersionNo As Integer, ByRef ioSqlConnection As SqlCeConnection, ByRef ioSqlTransaction As SqlCeTransaction) As Integer

        Dim lclsScriptOperations As ScriptRunner2

        lclsScriptOperations = New ScriptRunner2(mstrConnectionString)

        Return lclsScriptOperations.ExecuteModuleUpdate(iostrTableName, ioDatabaseConnectionStructure, iosqlSqlScriptStructure, iointsqlVersionNo, ioSqlConnection, ioSqlTransaction)

    End Function
    ''' <summary>
    ''' Reached from ApplyScripts when the version is above 1, passing the caller's connection and
    ''' transaction to ExecuteDeployScript.
    ''' </summary>
    Private Function insert_SqlScript(ByVal iostrTableName As String, ByVal ioDatabaseConnectionStructure As DatabaseConnectionStructure, ByVal iosqlSqlScriptStructure As SqlScriptStructure, ByVal iointsqlVersionNo As Integer, ByRef ioSqlConnection As SqlCeConnection, ByRef ioSqlTransaction As SqlCeTransaction) As Integer

        Dim lclsScriptOperations As ScriptRunner2

        lclsScriptOperations = New ScriptRunner2(mstrConnectionString)

        Return lclsScriptOperations.ExecuteDeployScript(iostrTableName, ioDatabaseConnectionStructure, iosqlSqlScriptStructure, iointsqlVersionNo, ioSqlConnection, ioSqlTransaction)

    End Function
    ''' <summary>
    ''' Writes one message-log row through MessageLogRepository2 and returns 0 when InsertMessage
    ''' reports True and -1 otherwise. Every caller here discards the result, so a failed log write
    ''' never changes their own return codes.
    ''' </summary>
    Private Function insert_MessageLog_Message(ByVal iointDatabaseConnectionKey As Integer,
                                                       ByVal iostrMessageLogType As String,
                                                       ByVal iostrGenericMessage As String,
                                                       ByVal iostrModuleName As String,
                                                       ByVal iostrModuleMethod As String,
                                                       ByVal iostrMessageText As String,
                                                       ByVal iostrExceptionStackTrace As String) As Integer

        Dim lclsMessageLogDatabaseOperations As MessageLogRepository2
        Dim lognMessageData As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

        lclsMessageLogDatabaseOperations = New MessageLogRepository2(mstrConnectionString)

        ' The connection key and the six strings go into the structure field for field; the
        ' caller's order of arguments decides which text ends up in which column.
        lognMessageData = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

        With lognMessageData

            .DATABASE_CONNECTION_KEY = iointDatabaseConnectionKey
            .MESSAGE_TYPE_CODE = iostrMessageLogType
            .GENERIC_MESSAGE = iostrGenericMessage
            .MODULE_NAME = iostrModuleName
            .MODULE_METHOD = iostrModuleMethod
            .ERROR_EXCEPTION_MESSAGE = iostrMessageText
            .ERROR_EXCEPTION_STACK_TRACE = iostrExceptionStackTrace

            If lclsMessageLogDatabaseOperations.InsertMessage(lognMessageData) = True Then
                Return 0
            End If

        End With

        ' Reached when InsertMessage returns False; an exception from InsertMessage is not caught
        ' here and would reach the calling Catch block.
        Return -1

    End Function


#End Region

End Class
