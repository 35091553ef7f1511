' Reads script rows for a given database connection key from a SQL Server Compact database with
' parameterized queries, and writes them back as new versioned rows. All SQL text and parameter
' names come from StringResolver.GetString lookups. vl_GetSqlScripts fills a caller's list with
' key, version, module name and creation date but leaves SQL_SCRIPT unset; vl_GetSqlScript fills
' SQL_SCRIPT for one structure; the insert loop reads SQL_SCRIPT from each structure it is given.
' The insert loop and the version update run on a connection and transaction the caller supplies,
' and every script is handed to a fresh ScriptRunner2. Methods return integers: a count or 0 on
' success, -1 after an exception has been logged through vl_LogMessage, and -2 when a lookup finds
' no value.
Imports System.Data.SqlServerCe
Imports System.Text
Imports SQLServer.SourceControl

Friend Class ScriptDeployer2

#Region "Module Variables"

    ''' <summary>
    ''' Read once in the constructor and passed to every ScriptRunner2 call made from the insert
    ''' loop.
    ''' </summary>
    Private _DatabaseMaintenancePath As String = ""
    ''' <summary>
    ''' Passed to each helper object this class creates and to every data call, so they all share
    ''' the caller's module name.
    ''' </summary>
    Private _CurrentModuleName As String = ""
#End Region

#Region "Constructor/Destructor"
    Friend Sub New(ByVal ModuleName As String)

        Dim oSettings As New SettingsStore

        ' The option value is converted with CStr, so a non-string setting is turned into text
        ' before it is stored.
        Me._DatabaseMaintenancePath = CStr(oSettings.Options(StringResolver.GetString(30910)))

        Me._CurrentModuleName = ModuleName
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' A new ScriptRunner2 is created per call. VersionNumber is passed ByRef straight through, so
    ''' the number the runner sets lands in the caller's variable. The runner's return code is
    ''' returned unchanged, and callers treat a negative value as failure.
    ''' </summary>
    Private Function vl_GetNextVersionNumber(ByVal MaintenancePath As String, _
                                             ByVal ScriptingConn As Structures.DatabaseConnectionStructure, _
                                             ByVal SqlScriptStruct As Structures.SMO.SqlScriptStructure, _
                                             ByRef VersionNumber As Integer) As Integer

        Dim oRunner As New ScriptRunner2(Me._CurrentModuleName)

        Return oRunner.GetNextVersionNumber(MaintenancePath, ScriptingConn, SqlScriptStruct, VersionNumber)
    End Function

    ''' <summary>
    ''' Passes its arguments, including the caller's connection and transaction, to a fresh
    ''' ScriptRunner2 and returns its code unchanged. The insert loop calls it only when the new
    ''' version number is 1 or less.
    ''' </summary>
    Private Function vl_ExecuteModuleUpdate(ByVal MaintenancePath As String, _
                                            ByVal ScriptingConn As Structures.DatabaseConnectionStructure, _
                                            ByVal SqlScriptStruct As Structures.SMO.SqlScriptStructure, _
                                            ByVal VersionNumber As Integer, _
                                            ByRef ScriptingSqlConn As SqlCeConnection, _
                                            ByRef ScriptingSqlTrans As SqlCeTransaction) As Integer

        Dim oRunner As New ScriptRunner2(Me._CurrentModuleName)

        Return oRunner.ExecuteModuleUpdate(MaintenancePath, ScriptingConn, SqlScriptStruct, VersionNumber, ScriptingSqlConn, ScriptingSqlTrans)
    End Function

    ''' <summary>
    ''' Same pass-through as vl_ExecuteModuleUpdate, but the insert loop calls it only when the new
    ''' version number is greater than 1.
    ''' </summary>
    Private Function vl_ExecuteDeployScript(ByVal MaintenancePath As String, _
                                            ByVal ScriptingConn As Structures.DatabaseConnectionStructure, _
                                            ByVal SqlScriptStruct As Structures.SMO.SqlScriptStructure, _
                                            ByVal VersionNumber As Integer, _
                                            ByRef ScriptingSqlConn As SqlCeConnection, _
                                            ByRef ScriptingSqlTrans As SqlCeTransaction) As Integer

        Dim oRunner As New ScriptRunner2(Me._CurrentModuleName)

        Return oRunner.ExecuteDeployScript(MaintenancePath, ScriptingConn, SqlScriptStruct, VersionNumber, ScriptingSqlConn, ScriptingSqlTrans)
    End Function

    ''' <summary>
    ''' Method for logging messages to the CM Database.
    ''' </summary>
    ''' <returns>
    ''' 0 = success, 
    ''' -1 = failure</returns>
    Private Function vl_LogMessage(ByVal DatabaseConnectionKey As Integer, _
                                  ByVal MessageTypeCode As String, _
                                  ByVal GenericMessage As String, _
                                  ByVal ModuleName As String, _
                                  ByVal MethodName As String, _
                                  ByVal ExceptionMessage As String, _
                                  ByVal StackTrace As String) As Integer

        Dim oStruct As Structures.MessageLog.MessageLogStruct
        ' Every catch block in this class calls this method and ignores its return value, so a
        ' failed log insert never changes the code the caller receives.
        Dim oCMData As New MessageLogRepository2(Me._CurrentModuleName)

        oStruct = New Structures.MessageLog.MessageLogStruct

        With oStruct
            .DATABASE_CONNECTION_KEY = DatabaseConnectionKey
            .MESSAGE_TYPE_CODE = MessageTypeCode
            .GENERIC_MESSAGE = GenericMessage
            .MODULE_NAME = ModuleName
            .MODULE_METHOD = MethodName
            .ERROR_EXCEPTION_MESSAGE = ExceptionMessage
            .ERROR_EXCEPTION_STACK_TRACE = StackTrace
        End With

        ' Returns 0 only when InsertMessage reports True. Any other outcome gives -1.
        If oCMData.InsertMessage(oStruct) = True Then
            Return (0)
        End If

        Return (-1)
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Returns 0 and sets SqlModuleCreatedOn when the scalar query yields a value. It returns -2
    ''' when the query yields Nothing or DBNull, and -1 after logging when the query throws. On -2
    ''' and -1, SqlModuleCreatedOn keeps whatever value the caller passed in.
    ''' </summary>
    Friend Function vl_UpdateMasterLibrarySqlModule(ByVal CMDatabaseConnectionKey As Integer, _
                                                    ByVal SqlModuleName As String, _
                                                    ByRef SqlModuleCreatedOn As DateTime) As Integer

        Dim iReturn As Integer
        Dim oParams As ArrayList
        Dim oSql As StringBuilder
        Dim oData As SqlCeDataAccess
        Dim oKeyParam As QueryParameter
        Dim oNameParam As QueryParameter
        Dim oResult As Object = Nothing

        oSql = New StringBuilder
        oParams = New ArrayList
        oData = New SqlCeDataAccess

        ' Four resolved fragments are joined with no separator added between them, so each
        ' fragment must carry its own spacing. The finished text is trimmed before it is run.
        oSql.Append(StringResolver.GetString(53829))
        oSql.Append(StringResolver.GetString(54159))
        oSql.Append(StringResolver.GetString(53780))
        oSql.Append(StringResolver.GetString(54271))

        oKeyParam = New QueryParameter
        oKeyParam.DataType = SqlDbType.Int
        oKeyParam.ParameterName = StringResolver.GetString(6978)
        oKeyParam.Value = CMDatabaseConnectionKey
        oParams.Add(oKeyParam)

        oNameParam = New QueryParameter
        oNameParam.DataType = SqlDbType.NVarChar
        oNameParam.ParameterName = StringResolver.GetString(54222)
        oNameParam.Size = 200
        ' The name is trimmed before binding, so " Foo " and "Foo" match the same row. The
        ' parameter is declared with size 200.
        oNameParam.Value = SqlModuleName.Trim
        oParams.Add(oNameParam)

        Try
            oResult = oData.QueryScalarWithParameters(Me._CurrentModuleName, oSql.ToString.Trim, oParams)

            ' Both checks are needed: Nothing means no row came back, and DBNull.Value means a row
            ' came back with a null column. Either one falls through to -2 rather than reaching
            ' Convert.ToDateTime.
            If oResult IsNot Nothing AndAlso Not oResult.Equals(DBNull.Value) Then
                SqlModuleCreatedOn = Convert.ToDateTime(oResult)
                Return (0)
            End If

            iReturn = -2
        Catch ex As Exception
            Me.vl_LogMessage(CMDatabaseConnectionKey, _
                             StringResolver.GetString(17747), _
                             StringResolver.GetString(54182), _
                             StringResolver.GetString(54123), _
                             StringResolver.GetString(54046), _
                             ex.Message, _
                             ex.StackTrace)
            iReturn = -1
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' UseFullQuery picks between two SQL texts, and both bind only the connection key. Rows are
    ''' appended to the caller's SqlScripts, which must already exist; the list is not cleared
    ''' first. The return value is the number of rows appended, so 0 means no rows, or -1 on
    ''' failure.
    ''' </summary>
    Friend Function vl_GetSqlScripts(ByVal UseFullQuery As Boolean, _
                                     ByVal DatabaseConnectionKey As Integer, _
                                     ByRef SqlScripts As ArrayList) As Integer

        Dim iReturn As Integer
        Dim oParams As ArrayList
        Dim oSql As StringBuilder
        Dim oData As SqlCeDataAccess
        Dim iCount As Integer = 0
        Dim oReader As SqlCeDataReader = Nothing
        Dim oKeyParam As QueryParameter
        Dim oScript As Structures.SMO.SqlScriptStructure

        oSql = New StringBuilder
        oParams = New ArrayList
        oData = New SqlCeDataAccess

        ' The two branches share their first four fragments and then diverge. Both must produce
        ' the four columns read in the loop below, or the column lookups will throw.
        If UseFullQuery Then
            oSql.Append(StringResolver.GetString(54070))
            oSql.Append(StringResolver.GetString(53422))
            oSql.Append(StringResolver.GetString(53489))
            oSql.Append(StringResolver.GetString(54872))
            oSql.Append(StringResolver.GetString(54052))
            oSql.Append(StringResolver.GetString(53780))
            oSql.Append(StringResolver.GetString(55197))
            oSql.Append(StringResolver.GetString(6585))
            oSql.Append(StringResolver.GetString(53333))
            oSql.Append(StringResolver.GetString(53645))
            oSql.Append(StringResolver.GetString(54902))
            oSql.Append(StringResolver.GetString(53623))
            oSql.Append(StringResolver.GetString(7970))
            oSql.Append(StringResolver.GetString(53696))
            oSql.Append(StringResolver.GetString(53385))
            oSql.Append(StringResolver.GetString(55032))
            oSql.Append(StringResolver.GetString(53296))
            oSql.Append(StringResolver.GetString(53736))
            oSql.Append(StringResolver.GetString(54922))
            oSql.Append(StringResolver.GetString(55241))
        Else
            oSql.Append(StringResolver.GetString(54070))
            oSql.Append(StringResolver.GetString(53422))
            oSql.Append(StringResolver.GetString(53489))
            oSql.Append(StringResolver.GetString(54872))
            oSql.Append(StringResolver.GetString(54159))
            oSql.Append(StringResolver.GetString(53780))
            oSql.Append(StringResolver.GetString(53736))
            oSql.Append(StringResolver.GetString(55215))
        End If

        oKeyParam = New QueryParameter
        oKeyParam.DataType = SqlDbType.Int
        oKeyParam.ParameterName = StringResolver.GetString(6978)
        oKeyParam.Value = DatabaseConnectionKey
        oParams.Add(oKeyParam)

        Try
            oReader = oData.QueryReaderWithParameters(Me._CurrentModuleName, oSql.ToString.Trim, oParams)

            ' Each column value is turned into a trimmed string and then converted. A null or
            ' non-numeric value makes the conversion throw, which sends control to the catch
            ' block.
            While oReader.Read
                oScript = New Structures.SMO.SqlScriptStructure
                ' Of the structure's fields, only RECORD_KEY, SQL_VERSION_NO, SQL_MODULE_NAME and
                ' SQL_CREATION_DATE are set here. SQL_SCRIPT and SQL_SCHEMA_NAME are left unset.
                oScript.RECORD_KEY = Convert.ToInt32(oReader(StringResolver.GetString(55043)).ToString.Trim)
                oScript.SQL_VERSION_NO = CInt(oReader(StringResolver.GetString(55164)).ToString.Trim)
                oScript.SQL_MODULE_NAME = oReader(StringResolver.GetString(55068)).ToString.Trim
                oScript.SQL_CREATION_DATE = CDate(oReader(StringResolver.GetString(55097)).ToString.Trim)
                ' Rows are added one at a time. If a later row throws, the rows already appended
                ' stay in SqlScripts even though the method returns -1.
                SqlScripts.Add(oScript)
                iCount += 1
            End While

            ' The reader is closed on the success path here and in the catch block on failure. The
            ' null check in the catch covers a throw from QueryReaderWithParameters before any
            ' reader was assigned.
            oReader.Close()
            oReader.Dispose()

            iReturn = iCount
        Catch ex As Exception
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader.Dispose()
            End If
            Me.vl_LogMessage(DatabaseConnectionKey, _
                             StringResolver.GetString(17747), _
                             StringResolver.GetString(54492), _
                             StringResolver.GetString(54123), _
                             StringResolver.GetString(54496), _
                             ex.Message, _
                             ex.StackTrace)
            iReturn = -1
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Looks up one script by connection key plus the RECORD_KEY already in SqlScriptStruct, and
    ''' writes the text into SqlScriptStruct.SQL_SCRIPT.
    ''' </summary>
    Friend Function vl_GetSqlScript(ByVal CMDatabaseConnectionKey As Integer, _
                                    ByRef SqlScriptStruct As Structures.SMO.SqlScriptStructure) As Integer

        Dim iReturn As Integer
        Dim oParams As ArrayList
        Dim oSql As StringBuilder
        Dim oData As SqlCeDataAccess
        Dim oKeyParam As QueryParameter
        Dim oRecordParam As QueryParameter
        Dim oReader As SqlCeDataReader = Nothing
        Dim sScript As String = ""

        oSql = New StringBuilder
        oParams = New ArrayList
        oData = New SqlCeDataAccess

        oSql.Append(StringResolver.GetString(54459))
        oSql.Append(StringResolver.GetString(54159))
        oSql.Append(StringResolver.GetString(53780))
        oSql.Append(StringResolver.GetString(54439))

        oKeyParam = New QueryParameter
        oKeyParam.DataType = SqlDbType.Int
        oKeyParam.ParameterName = StringResolver.GetString(6978)
        oKeyParam.Value = CMDatabaseConnectionKey
        oParams.Add(oKeyParam)

        oRecordParam = New QueryParameter
        oRecordParam.DataType = SqlDbType.Int
        oRecordParam.ParameterName = StringResolver.GetString(2181)
        ' The record key is read from the incoming structure, so RECORD_KEY must be set before
        ' this call, for example by vl_GetSqlScripts.
        oRecordParam.Value = SqlScriptStruct.RECORD_KEY
        oParams.Add(oRecordParam)

        Try
            oReader = oData.QueryReaderWithParameters(Me._CurrentModuleName, oSql.ToString.Trim, oParams)

            ' Only the first row is read. Exit While stops after it, so any further matching rows
            ' are ignored.
            While oReader.Read
                sScript = oReader(StringResolver.GetString(54392)).ToString.Trim
                Exit While
            End While

            ' When no row matches, sScript keeps its initial empty string. SQL_SCRIPT is then set
            ' to empty and the method still returns 0.
            SqlScriptStruct.SQL_SCRIPT = sScript

            oReader.Close()
            oReader.Dispose()

            ' Success returns here directly. iReturn is assigned only in the catch block, so the
            ' final Return iReturn is reached only with -1.
            Return (0)
        Catch ex As Exception
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader.Dispose()
            End If
            Me.vl_LogMessage(CMDatabaseConnectionKey, _
                             StringResolver.GetString(17747), _
                             StringResolver.GetString(54381), _
                             StringResolver.GetString(54123), _
                             StringResolver.GetString(54326), _
                             ex.Message, _
                             ex.StackTrace)
            iReturn = -1
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' For each structure, the method gets a version number, inserts a row with that version, then
    ''' runs either the deploy step or the module update. Every write goes through the caller's
    ''' ScriptingSqlConn and ScriptingSqlTrans, so what happens to them is left to the caller. It
    ''' returns the number of rows inserted, or -1 at the first failure of any step.
    ''' </summary>
    Friend Function vl_UpdateCMDatabaseSqlScriptsToMasterLibrary(ByVal SqlScripts As ArrayList, _
                                        ByVal ScriptingConn As Structures.DatabaseConnectionStructure, _
                                        ByRef ScriptingSqlConn As SqlCeConnection, _
                                        ByRef ScriptingSqlTrans As SqlCeTransaction) As Integer

        Dim iVersionNo As Integer = 0
        Dim iResult As Integer = 0
        Dim iCount As Integer = 0
        Dim oSql As New StringBuilder
        Dim oParams As New ArrayList
        Dim oWriter As New DatabaseWriter(Me._CurrentModuleName)
        Dim oKeyParam As QueryParameter
        Dim oSchemaParam As QueryParameter
        Dim oModuleParam As QueryParameter
        Dim oDateParam As QueryParameter
        Dim oVersionParam As QueryParameter
        Dim oScriptParam As QueryParameter

        ' The items in SqlScripts must be SqlScriptStructure values, or the For Each conversion
        ' throws. An empty list skips the loop and returns 0.
        For Each oScript As Structures.SMO.SqlScriptStructure In SqlScripts

            ' iVersionNo is filled ByRef by the runner, and the insert and the branch below both
            ' use that number. A negative result stops the whole loop before anything is written
            ' for this script.
            If Me.vl_GetNextVersionNumber(Me._DatabaseMaintenancePath, ScriptingConn, oScript, iVersionNo) < 0 Then
                Return (-1)
            End If

            ' The builder and parameter list are reused across iterations. Clearing both keeps the
            ' previous script's SQL and parameters out of this one.
            oSql.Clear()
            oSql.Append(StringResolver.GetString(54699))
            oSql.Append(StringResolver.GetString(3098))
            oSql.Append(StringResolver.GetString(54604))
            oSql.Append(StringResolver.GetString(54734))
            oSql.Append(StringResolver.GetString(54669))
            oSql.Append(StringResolver.GetString(54775))
            oSql.Append(StringResolver.GetString(54535))
            oSql.Append(StringResolver.GetString(56030))
            oSql.Append(StringResolver.GetString(3976))
            oSql.Append(StringResolver.GetString(3282))
            oSql.Append(StringResolver.GetString(3310))
            oSql.Append(StringResolver.GetString(9051))
            oSql.Append(StringResolver.GetString(8998))
            oSql.Append(StringResolver.GetString(55897))
            oSql.Append(StringResolver.GetString(55877))
            oSql.Append(StringResolver.GetString(56039))
            oSql.Append(StringResolver.GetString(55996))
            oSql.Append(StringResolver.GetString(9000))

            oParams.Clear()

            oKeyParam = New QueryParameter
            oKeyParam.DataType = SqlDbType.Int
            oKeyParam.ParameterName = StringResolver.GetString(6978)
            ' The key comes from ScriptingConn.KEY, not from a separate argument, so every
            ' inserted row is tied to the scripting connection.
            oKeyParam.Value = ScriptingConn.KEY
            oParams.Add(oKeyParam)

            oSchemaParam = New QueryParameter
            oSchemaParam.DataType = SqlDbType.NVarChar
            oSchemaParam.ParameterName = StringResolver.GetString(8832)
            oSchemaParam.Size = 200
            oSchemaParam.Value = oScript.SQL_SCHEMA_NAME
            oParams.Add(oSchemaParam)

            oModuleParam = New QueryParameter
            oModuleParam.DataType = SqlDbType.NVarChar
            oModuleParam.ParameterName = StringResolver.GetString(54222)
            oModuleParam.Size = 200
            oModuleParam.Value = oScript.SQL_MODULE_NAME
            oParams.Add(oModuleParam)

            oDateParam = New QueryParameter
            oDateParam.DataType = SqlDbType.DateTime
            oDateParam.ParameterName = StringResolver.GetString(54625)
            ' The creation date is the local time at insert. It is not the SQL_CREATION_DATE read
            ' from the source row.
            oDateParam.Value = DateTime.Now
            oParams.Add(oDateParam)

            oVersionParam = New QueryParameter
            oVersionParam.DataType = SqlDbType.Int
            oVersionParam.ParameterName = StringResolver.GetString(56005)
            oVersionParam.Value = iVersionNo
            oParams.Add(oVersionParam)

            oScriptParam = New QueryParameter
            oScriptParam.DataType = SqlDbType.NText
            oScriptParam.ParameterName = StringResolver.GetString(55830)
            ' SQL_SCRIPT is bound as NText. If vl_GetSqlScript was not called for this structure,
            ' the value bound is whatever the structure already holds.
            oScriptParam.Value = oScript.SQL_SCRIPT
            oParams.Add(oScriptParam)

            Try
                iResult = oWriter.ExecuteWithTransaction(oSql.ToString, oParams, ScriptingSqlConn, ScriptingSqlTrans)
                ' iCount is incremented before the deploy step runs. If that step then fails, the
                ' method still returns -1 rather than a partial count.
                iCount += 1
            Catch ex As Exception
                Me.vl_LogMessage(ScriptingConn.KEY, _
                                 StringResolver.GetString(17747), _
                                 StringResolver.GetString(55813), _
                                 StringResolver.GetString(54123), _
                                 StringResolver.GetString(56268), _
                                 ex.Message, _
                                 ex.StackTrace)
                Return (-1)
            End Try

            ' Worked case: a version number of 1 goes to vl_ExecuteModuleUpdate, and 2 or more
            ' goes to vl_ExecuteDeployScript. A value of 0 or below also takes the module-update
            ' branch.
            If iVersionNo > 1 Then
                If Me.vl_ExecuteDeployScript(Me._DatabaseMaintenancePath, ScriptingConn, oScript, iVersionNo, ScriptingSqlConn, ScriptingSqlTrans) < 0 Then
                    Return (-1)
                End If
            Else
                If Me.vl_ExecuteModuleUpdate(Me._DatabaseMaintenancePath, ScriptingConn, oScript, iVersionNo, ScriptingSqlConn, ScriptingSqlTrans) < 0 Then
                    Return (-1)
                End If
            End If

        Next

        ' Reached only when every script passed all three steps. For three scripts the result is
        ' 3.
        Return iCount
    End Function

    ''' <summary>
    ''' Runs one statement built from two resolved fragments, filtered by the connection key, inside
    ''' the caller's transaction. It returns the writer's result, or -1 after logging if the
    ''' statement throws.
    ''' </summary>
    Friend Function vl_UpdateSqlScriptVersionNumberInCMDatabase(ByVal CMDatabaseConnectionKey As Integer, _
                                                                ByRef ScriptingSqlConn As SqlCeConnection, _
                                                                ByRef ScriptingSqlTrans As SqlCeTransaction) As Integer

        Dim iReturn As Integer
        Dim oSql As StringBuilder
        Dim oParams As ArrayList
        Dim oKeyParam As QueryParameter
        Dim oWriter As DatabaseWriter
        Dim iResult As Integer = 0

        oSql = New StringBuilder
        oParams = New ArrayList
        oWriter = New DatabaseWriter(Me._CurrentModuleName)

        oSql.Append(StringResolver.GetString(56218))
        oSql.Append(StringResolver.GetString(53780))

        oKeyParam = New QueryParameter
        oKeyParam.DataType = SqlDbType.Int
        oKeyParam.ParameterName = StringResolver.GetString(6978)
        oKeyParam.Value = CMDatabaseConnectionKey
        oParams.Add(oKeyParam)

        Try
            ' The writer's result is returned as is. Callers that check for failure with "< 0"
            ' will treat any non-negative result, including 0, as success.
            iResult = oWriter.ExecuteWithTransaction(oSql.ToString.Trim, oParams, ScriptingSqlConn, ScriptingSqlTrans)
            iReturn = iResult
        Catch ex As Exception
            Me.vl_LogMessage(CMDatabaseConnectionKey, _
                             StringResolver.GetString(17747), _
                             StringResolver.GetString(56255), _
                             StringResolver.GetString(54123), _
                             StringResolver.GetString(56135), _
                             ex.Message, _
                             ex.StackTrace)
            iReturn = -1
        End Try

        Return iReturn
    End Function

#End Region

End Class
