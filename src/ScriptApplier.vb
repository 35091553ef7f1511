' Reads script records from a SQL Server Compact store located by the configuration file path, and
' records and applies new scripts. The constructor captures one option value and the path, and
' every later method reads them. The GET methods each run a query filtered by a connection key and
' hand results back through ByRef arguments. ExecuteScripts and ExecuteBatch take a connection and
' transaction that the caller has already opened. Neither commits nor rolls back, so finishing the
' transaction is left to the caller. Failures are written through Log_Error and reported as -1, so
' callers check the sign of the returned integer.
Imports System.Data.SqlServerCe
Imports System.Text
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures.SMO

''' <summary>
''' Instances keep no state besides the two strings fixed in the constructor, so one instance can
''' serve many calls in a row.
''' </summary>
Friend Class ScriptApplier

    ''' <summary>
    ''' Read once at construction and passed unchanged to every ScriptRunner2 call. A later change
    ''' to the stored option is not seen by an existing instance.
    ''' </summary>
    Private m_st_ScriptSetting As String = ""
    ''' <summary>
    ''' Passed to every data access, writer, runner and message log object created here, so all
    ''' reads, writes and error logging use the same store.
    ''' </summary>
    Private m_st_ConfigFilePath As String = ""

    Friend Sub New(ByVal argConfigFilePath As String)

        Dim lobj_Settings As SettingsStore

        lobj_Settings = New SettingsStore
        ' The option is looked up through a resolved key and converted with CStr, so a non-string
        ' option value is coerced to text here.
        m_st_ScriptSetting = CStr(lobj_Settings.Options(StringResolver.GetString(31532)))
        m_st_ConfigFilePath = argConfigFilePath

    End Sub

#Region "GET Methods"

    ''' <summary>
    ''' returns the creation date stored for the given module.
    ''' </summary>
    Friend Function GetModifiedDate(ByVal argConnectionKey As Integer, ByVal argst_ModuleName As String, ByRef argdt_CreationDate As Date) As Integer

        ' Return codes: 0 means the date was found and written to argdt_CreationDate. -2 means no
        ' usable value came back. -1 means an exception was logged.
        Dim li_Return_Code As Integer
        Dim larr_Parameters As ArrayList
        Dim lstb_SQLBuilder As StringBuilder
        Dim lds_DataSetResult As SqlCeDataAccess
        Dim lds_Parameter, lds_Parm2 As QueryParameter
        Dim lobj_Result As Object = Nothing

        'initialize some variables.
        lstb_SQLBuilder = New StringBuilder
        larr_Parameters = New ArrayList
        lds_DataSetResult = New SqlCeDataAccess

        ' The query text is joined from four resolved fragments. The parameter names set below
        ' must match the placeholders in that text, or the call fails and returns -1.
        lstb_SQLBuilder.Append(StringResolver.GetString(63758))
        lstb_SQLBuilder.Append(StringResolver.GetString(63813))
        lstb_SQLBuilder.Append(StringResolver.GetString(65256))
        lstb_SQLBuilder.Append(StringResolver.GetString(65184))

        'db connection parameter
        lds_Parameter = New QueryParameter
        ' Every query in this class filters on the connection key, bound as an Int parameter under
        ' the same resolved name.
        lds_Parameter.DataType = SqlDbType.Int
        lds_Parameter.ParameterName = StringResolver.GetString(6978)
        lds_Parameter.Value = argConnectionKey
        larr_Parameters.Add(lds_Parameter)

        lds_Parm2 = New QueryParameter
        lds_Parm2.DataType = SqlDbType.NVarChar
        lds_Parm2.ParameterName = StringResolver.GetString(65225)
        ' Module names are bound as NVarChar with a declared size of 200, the same size
        ' ExecuteScripts uses for the module name.
        lds_Parm2.Size = 200
        lds_Parm2.Value = argst_ModuleName
        larr_Parameters.Add(lds_Parm2)

        Try
            'do the database call
            lobj_Result = lds_DataSetResult.QueryScalarWithParameters(m_st_ConfigFilePath, lstb_SQLBuilder.ToString.Trim, larr_Parameters)

            ' Nothing covers the case where no row came back, and DBNull covers a null column.
            ' Either way the ByRef date keeps the caller's value and the code falls through to -2.
            If lobj_Result IsNot Nothing AndAlso lobj_Result.Equals(DBNull.Value) = False Then
                argdt_CreationDate = Convert.ToDateTime(lobj_Result)
                Return 0
            End If
            li_Return_Code = -2

        Catch ex As Exception

            ' The result of Log_Error is ignored, so a failed log write still yields -1 here.
            Log_Error(argConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(65042), StringResolver.GetString(65491), _
                      StringResolver.GetString(65522), ex.Message, ex.StackTrace)
            li_Return_Code = -1

        End Try

        Return li_Return_Code

    End Function

    ''' <summary>
    ''' Appends one SqlScriptStructure per row to the caller's list and returns how many were
    ''' appended, or -1. The list is not cleared first, so any entries already in it stay ahead of
    ''' the new ones.
    ''' </summary>
    Friend Function LoadScriptRecords(ByVal argbl_ReturnRecords As Boolean, ByVal argConnectionKey As Integer, _
                                      ByRef argarr_ReturnData As ArrayList) As Integer

        Dim li_Return_Code As Integer
        Dim larr_Parameters As ArrayList
        Dim lstb_SQLBuilder As StringBuilder
        Dim lds_DataSetResult As SqlCeDataAccess
        Dim lds_Parameter As QueryParameter
        Dim lobj_Result As SqlCeDataReader = Nothing
        Dim lstruct_ScriptStructure As SqlScriptStructure
        Dim li_ReturnValue As Integer = 0

        'initialize some variables.
        lstb_SQLBuilder = New StringBuilder
        larr_Parameters = New ArrayList
        lds_DataSetResult = New SqlCeDataAccess

        ' Both branches share their first four fragments and bind only the connection key. The
        ' flag selects which of the two query texts runs. Both read back the same four columns
        ' below.
        If argbl_ReturnRecords = True Then
            lstb_SQLBuilder.Append(StringResolver.GetString(65414))
            lstb_SQLBuilder.Append(StringResolver.GetString(65450))
            lstb_SQLBuilder.Append(StringResolver.GetString(33580))
            lstb_SQLBuilder.Append(StringResolver.GetString(64935))
            lstb_SQLBuilder.Append(StringResolver.GetString(33635))
            lstb_SQLBuilder.Append(StringResolver.GetString(65256))
            lstb_SQLBuilder.Append(StringResolver.GetString(33462))
            lstb_SQLBuilder.Append(StringResolver.GetString(33767))
            lstb_SQLBuilder.Append(StringResolver.GetString(64766))
            lstb_SQLBuilder.Append(StringResolver.GetString(64813))
            lstb_SQLBuilder.Append(StringResolver.GetString(64568))
            lstb_SQLBuilder.Append(StringResolver.GetString(65345))
            lstb_SQLBuilder.Append(StringResolver.GetString(32901))
            lstb_SQLBuilder.Append(StringResolver.GetString(33392))
            lstb_SQLBuilder.Append(StringResolver.GetString(33012))
            lstb_SQLBuilder.Append(StringResolver.GetString(33697))
            lstb_SQLBuilder.Append(StringResolver.GetString(64877))
            lstb_SQLBuilder.Append(StringResolver.GetString(33310))
            lstb_SQLBuilder.Append(StringResolver.GetString(64634))
            lstb_SQLBuilder.Append(StringResolver.GetString(33315))
        Else
            lstb_SQLBuilder.Append(StringResolver.GetString(65414))
            lstb_SQLBuilder.Append(StringResolver.GetString(65450))
            lstb_SQLBuilder.Append(StringResolver.GetString(33580))
            lstb_SQLBuilder.Append(StringResolver.GetString(64935))
            lstb_SQLBuilder.Append(StringResolver.GetString(63813))
            lstb_SQLBuilder.Append(StringResolver.GetString(65256))
            lstb_SQLBuilder.Append(StringResolver.GetString(33310))
            lstb_SQLBuilder.Append(StringResolver.GetString(32839))
        End If

        'db connection parameter
        lds_Parameter = New QueryParameter
        lds_Parameter.DataType = SqlDbType.Int
        lds_Parameter.ParameterName = StringResolver.GetString(6978)
        lds_Parameter.Value = argConnectionKey
        larr_Parameters.Add(lds_Parameter)

        Try
            'do the database call
            lobj_Result = lds_DataSetResult.QueryReaderWithParameters(m_st_ConfigFilePath, lstb_SQLBuilder.ToString.Trim, larr_Parameters)

            ' If the data access returns Nothing, Read throws a NullReferenceException, which is
            ' caught and turned into -1.
            While lobj_Result.Read
                lstruct_ScriptStructure = New SqlScriptStructure

                ' Each column goes through ToString.Trim before conversion. A DBNull becomes an
                ' empty string, and the Int or Date conversion then throws, ending the loop with
                ' -1. Rows appended before that stay in the caller's list.
                lstruct_ScriptStructure.RECORD_KEY = Convert.ToInt32(lobj_Result(StringResolver.GetString(32772)).ToString.Trim)
                lstruct_ScriptStructure.SQL_VERSION_NO = CInt(lobj_Result(StringResolver.GetString(33223)).ToString.Trim)
                lstruct_ScriptStructure.SQL_MODULE_NAME = lobj_Result(StringResolver.GetString(33175)).ToString.Trim
                lstruct_ScriptStructure.SQL_CREATION_DATE = CDate(lobj_Result(StringResolver.GetString(32816)).ToString.Trim)

                ' The list is supplied by the caller. If it is Nothing, Add throws and the method
                ' returns -1.
                argarr_ReturnData.Add(lstruct_ScriptStructure)
                ' The count equals the number of rows added in this call, not the list's total.
                ' For example, a list holding 2 items plus 3 rows read gives a return of 3 and a
                ' list of 5.
                li_ReturnValue = li_ReturnValue + 1
            End While

            lobj_Result.Close()
            lobj_Result.Dispose()

            li_Return_Code = li_ReturnValue

        Catch ex As Exception

            Log_Error(argConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(33194), StringResolver.GetString(65491), _
                      StringResolver.GetString(33130), ex.Message, ex.StackTrace)
            li_Return_Code = -1

        Finally
            If lobj_Result IsNot Nothing Then
                lobj_Result.Close()
                lobj_Result.Dispose()
            End If

        End Try

        Return li_Return_Code

    End Function

    ''' <summary>
    ''' Uses the structure both ways: its RECORD_KEY selects the row, and SQL_SCRIPT is filled from
    ''' the result. Returns 0 on success or -1 after logging.
    ''' </summary>
    Friend Function LoadScriptText(ByVal argConnectionKey As Integer, _
                                   ByRef argstruct_ReturnData As SqlScriptStructure) As Integer

        Dim li_Return_Code As Integer
        Dim larr_Parameters As ArrayList
        Dim lstb_SQLBuilder As StringBuilder
        Dim lds_DataSetResult As SqlCeDataAccess
        Dim lds_Parameter, lds_KeyParameter As QueryParameter
        Dim lobj_Result As SqlCeDataReader = Nothing
        Dim st_ReturnData As String = ""

        lstb_SQLBuilder = New StringBuilder
        larr_Parameters = New ArrayList
        lds_DataSetResult = New SqlCeDataAccess

        lstb_SQLBuilder.Append(StringResolver.GetString(33081))
        lstb_SQLBuilder.Append(StringResolver.GetString(63813))
        lstb_SQLBuilder.Append(StringResolver.GetString(65256))
        lstb_SQLBuilder.Append(StringResolver.GetString(34517))

        'db connection parameter
        lds_Parameter = New QueryParameter
        lds_Parameter.DataType = SqlDbType.Int
        lds_Parameter.ParameterName = StringResolver.GetString(6978)
        lds_Parameter.Value = argConnectionKey
        larr_Parameters.Add(lds_Parameter)

        lds_KeyParameter = New QueryParameter
        lds_KeyParameter.DataType = SqlDbType.Int
        lds_KeyParameter.ParameterName = StringResolver.GetString(2181)
        lds_KeyParameter.Value = argstruct_ReturnData.RECORD_KEY
        larr_Parameters.Add(lds_KeyParameter)

        Try
            lobj_Result = lds_DataSetResult.QueryReaderWithParameters(m_st_ConfigFilePath, lstb_SQLBuilder.ToString.Trim, larr_Parameters)
            ' Only the first row is read. If no row matches, SQL_SCRIPT is set to an empty string
            ' and the method still returns 0.
            While lobj_Result.Read
                st_ReturnData = lobj_Result(StringResolver.GetString(34540)).ToString.Trim
                Exit While
            End While

            argstruct_ReturnData.SQL_SCRIPT = st_ReturnData
            lobj_Result.Close()
            lobj_Result.Dispose()

            Return 0

        Catch ex As Exception
            ' There is no Finally here, so the reader is closed in the Catch block for the failure
            ' path and inline above for the success path.
            If lobj_Result IsNot Nothing Then
                lobj_Result.Close()
                lobj_Result.Dispose()
            End If

            Log_Error(argConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(34433), StringResolver.GetString(65491), _
                      StringResolver.GetString(34374), ex.Message, ex.StackTrace)
            li_Return_Code = -1

        End Try

        ' Reached only after an exception, so the value here is always -1.
        Return li_Return_Code

    End Function

#End Region

#Region "Insert Methods"

    ''' <summary>
    ''' stores the sql script information and applies each script.
    ''' </summary>
    ''' <returns>
    ''' number of scripts processed.
    ''' failure equals -1
    ''' </returns>
    Friend Function ExecuteScripts(ByVal argarry_Objects As ArrayList, ByVal argstruct_DbConnection As DatabaseConnectionStructure, _
                                   ByRef argSql_Cn As SqlCeConnection, ByRef oTrans As SqlCeTransaction) As Integer

        ' These six parameters are created anew for each script. The same instances are never
        ' reused across iterations.
        Dim larg_KeyParameter, larg_SchemaNameParameter, larg_NameParameter, larg_DateParameter, larg_VersionNoParameter, larg_ScriptParameter As QueryParameter
        Dim li_VersionNumber As Integer = 0
        Dim li_ProcessedCount As Integer
        Dim li_AffectedRows As Integer = 0

        li_ProcessedCount = 0
        Dim lstsb_Text As New StringBuilder
        Dim largobj_dbParameters As New ArrayList
        Dim lds_DataSetResult As New SqlCeDataAccess
        Dim lobj_Writer As New DatabaseWriter(m_st_ConfigFilePath)

        ' The For Each sits outside any Try. An element that is not a SqlScriptStructure throws
        ' InvalidCastException straight to the caller, without logging.
        For Each lstruct_Script As SqlScriptStructure In argarry_Objects

            ' The version number is fixed before the insert, because the inserted row and the
            ' later deploy or update step both use it. On failure the method stops at once. Rows
            ' inserted for earlier scripts remain in the caller's open transaction.
            If GetNextVersionNumber(m_st_ScriptSetting, argstruct_DbConnection, lstruct_Script, li_VersionNumber) < 0 Then
                Return -1
            End If

            ' One builder is reused for every script, so it must be cleared before the insert text
            ' is rebuilt.
            lstsb_Text.Clear()
            lstsb_Text.Append(StringResolver.GetString(33806))
            lstsb_Text.Append(StringResolver.GetString(3098))
            lstsb_Text.Append(StringResolver.GetString(34269))
            lstsb_Text.Append(StringResolver.GetString(34035))
            lstsb_Text.Append(StringResolver.GetString(33950))
            lstsb_Text.Append(StringResolver.GetString(33972))
            lstsb_Text.Append(StringResolver.GetString(34314))
            lstsb_Text.Append(StringResolver.GetString(34781))
            lstsb_Text.Append(StringResolver.GetString(3976))
            lstsb_Text.Append(StringResolver.GetString(3282))
            lstsb_Text.Append(StringResolver.GetString(3310))
            lstsb_Text.Append(StringResolver.GetString(9051))
            lstsb_Text.Append(StringResolver.GetString(8998))
            lstsb_Text.Append(StringResolver.GetString(34744))
            lstsb_Text.Append(StringResolver.GetString(34646))
            lstsb_Text.Append(StringResolver.GetString(34589))
            lstsb_Text.Append(StringResolver.GetString(34596))
            lstsb_Text.Append(StringResolver.GetString(9000))

            'every time this sql text gets reset the parameters have to be rebuilt.
            largobj_dbParameters.Clear()

            larg_KeyParameter = New QueryParameter
            larg_KeyParameter.DataType = SqlDbType.Int
            larg_KeyParameter.ParameterName = StringResolver.GetString(6978)
            larg_KeyParameter.Value = argstruct_DbConnection.KEY
            largobj_dbParameters.Add(larg_KeyParameter)

            larg_SchemaNameParameter = New QueryParameter
            larg_SchemaNameParameter.DataType = SqlDbType.NVarChar
            larg_SchemaNameParameter.ParameterName = StringResolver.GetString(8832)
            larg_SchemaNameParameter.Size = 200
            larg_SchemaNameParameter.Value = lstruct_Script.SQL_SCHEMA_NAME
            largobj_dbParameters.Add(larg_SchemaNameParameter)

            larg_NameParameter = New QueryParameter
            larg_NameParameter.DataType = SqlDbType.NVarChar
            larg_NameParameter.ParameterName = StringResolver.GetString(65225)
            larg_NameParameter.Size = 200
            larg_NameParameter.Value = lstruct_Script.SQL_MODULE_NAME
            largobj_dbParameters.Add(larg_NameParameter)

            larg_DateParameter = New QueryParameter
            larg_DateParameter.DataType = SqlDbType.DateTime
            larg_DateParameter.ParameterName = StringResolver.GetString(34792)
            ' Date.Now is taken per script, so scripts in one call can get slightly different
            ' timestamps.
            larg_DateParameter.Value = Date.Now
            largobj_dbParameters.Add(larg_DateParameter)

            larg_VersionNoParameter = New QueryParameter
            larg_VersionNoParameter.DataType = SqlDbType.Int
            larg_VersionNoParameter.ParameterName = StringResolver.GetString(33906)
            larg_VersionNoParameter.Value = li_VersionNumber
            largobj_dbParameters.Add(larg_VersionNoParameter)

            larg_ScriptParameter = New QueryParameter
            ' The script body is bound as NText with no size, so its length is not capped by the
            ' parameter definition.
            larg_ScriptParameter.DataType = SqlDbType.NText
            larg_ScriptParameter.ParameterName = StringResolver.GetString(34292)
            larg_ScriptParameter.Value = lstruct_Script.SQL_SCRIPT
            largobj_dbParameters.Add(larg_ScriptParameter)

            Try
                ' The counter rises before the write. Since any failure returns -1, the count is
                ' only ever returned when every script succeeded.
                li_ProcessedCount += 1
                ' The affected-row count is not checked, so an insert touching 0 rows still counts
                ' as processed.
                li_AffectedRows = lobj_Writer.ExecuteWithTransaction(lstsb_Text.ToString, largobj_dbParameters, argSql_Cn, oTrans)

            Catch ex As Exception

                Log_Error(argstruct_DbConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(34197), StringResolver.GetString(65491), _
                          StringResolver.GetString(34121), ex.Message, ex.StackTrace)
                Return -1

            End Try

            ' The version number chooses the next step. For example, version 1 or lower runs
            ' ExecuteModuleUpdate, while version 2 or higher runs ExecuteDeployScript. Both run in
            ' the same connection and transaction as the insert.
            If li_VersionNumber > 1 Then
                If ExecuteDeployScript(m_st_ScriptSetting, argstruct_DbConnection, lstruct_Script, li_VersionNumber, argSql_Cn, oTrans) < 0 Then
                    Return -1
                End If
            Else
                If ExecuteModuleUpdate(m_st_ScriptSetting, argstruct_DbConnection, lstruct_Script, li_VersionNumber, argSql_Cn, oTrans) < 0 Then
                    Return -1
                End If
            End If

        Next

        ' For example, three scripts that all succeed return 3. An empty list returns 0 without
        ' touching the database.
        Return li_ProcessedCount

    End Function

    ''' <summary>
    ''' Runs one statement, filtered only by the connection key, inside the caller's transaction.
    ''' Returns the writer's affected-row count, which may be 0, or -1 after logging.
    ''' </summary>
    Friend Function ExecuteBatch(ByVal argConnectionKey As Integer, ByRef argSql_Cn As SqlCeConnection, ByRef oTrans As SqlCeTransaction) As Integer

        Dim li_Return_Code As Integer
        Dim lstb_SQLBuilder As StringBuilder
        Dim larr_Parameters As ArrayList
        Dim lds_Parameter As QueryParameter
        Dim lobj_Writer As DatabaseWriter
        Dim lds_DataSetResult As SqlCeDataAccess
        Dim li_AffectedRows As Integer = 0

        lstb_SQLBuilder = New StringBuilder
        larr_Parameters = New ArrayList
        lds_DataSetResult = New SqlCeDataAccess
        lobj_Writer = New DatabaseWriter(m_st_ConfigFilePath)

        ' The statement is joined from two resolved fragments and binds a single parameter, the
        ' connection key.
        lstb_SQLBuilder.Append(StringResolver.GetString(34064))
        lstb_SQLBuilder.Append(StringResolver.GetString(65256))

        'db connection parameter
        lds_Parameter = New QueryParameter
        lds_Parameter.DataType = SqlDbType.Int
        lds_Parameter.ParameterName = StringResolver.GetString(6978)
        lds_Parameter.Value = argConnectionKey
        larr_Parameters.Add(lds_Parameter)

        Try
            li_AffectedRows = lobj_Writer.ExecuteWithTransaction(lstb_SQLBuilder.ToString.Trim, larr_Parameters, argSql_Cn, oTrans)
            li_Return_Code = li_AffectedRows

        Catch ex As Exception

            Log_Error(argConnectionKey, StringResolver.GetString(17747), StringResolver.GetString(34087), StringResolver.GetString(65491), _
                      StringResolver.GetString(35483), ex.Message, ex.StackTrace)
            li_Return_Code = -1

        End Try

        Return li_Return_Code

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Each of the three wrappers below creates a new ScriptRunner2 per call, so ExecuteScripts
    ''' builds two runners for every script. The ByRef version number is how the value computed by
    ''' the runner reaches ExecuteScripts.
    ''' </summary>
    Private Function GetNextVersionNumber(ByVal argst_Setting As String, ByVal argstruct_DbConnection As DatabaseConnectionStructure, _
                                          ByVal argstruct_Script As SqlScriptStructure, ByRef argi_VersionNumber As Integer) As Integer

        Dim lobj_Runner As New ScriptRunner2(m_st_ConfigFilePath)
        Return lobj_Runner.GetNextVersionNumber(argst_Setting, argstruct_DbConnection, argstruct_Script, argi_VersionNumber)

    End Function

    ''' <summary>
    ''' Runs in the same connection and transaction as the insert in ExecuteScripts. A negative
    ''' result makes ExecuteScripts return -1.
    ''' </summary>
    Private Function ExecuteModuleUpdate(ByVal argst_Setting As String, ByVal argstruct_DbConnection As DatabaseConnectionStructure, _
                                         ByVal argstruct_Script As SqlScriptStructure, ByVal argi_VersionNumber As Integer, _
                                         ByRef argSql_Cn As SqlCeConnection, ByRef oTrans As SqlCeTransaction) As Integer

        Dim lobj_Runner As New ScriptRunner2(m_st_ConfigFilePath)
        Return lobj_Runner.ExecuteModuleUpdate(argst_Setting, argstruct_DbConnection, argstruct_Script, argi_VersionNumber, argSql_Cn, oTrans)

    End Function

    ''' <summary>
    ''' Used by ExecuteScripts only for version numbers above 1. It shares the caller's connection
    ''' and transaction, and a negative result aborts the remaining scripts.
    ''' </summary>
    Private Function ExecuteDeployScript(ByVal argst_Setting As String, ByVal argstruct_DbConnection As DatabaseConnectionStructure, _
                                         ByVal argstruct_Script As SqlScriptStructure, ByVal argi_VersionNumber As Integer, _
                                         ByRef argSql_Cn As SqlCeConnection, ByRef oTrans As SqlCeTransaction) As Integer

        Dim lobj_Runner As New ScriptRunner2(m_st_ConfigFilePath)
        Return lobj_Runner.ExecuteDeployScript(argst_Setting, argstruct_DbConnection, argstruct_Script, argi_VersionNumber, argSql_Cn, oTrans)

    End Function

    ''' <summary>
    ''' Packs the error details into a MessageLogStruct and returns 0 when InsertMessage reports
    ''' success, otherwise -1. Every caller in this class discards this result.
    ''' </summary>
    Private Function Log_Error(ByVal argi_ConnectionKey As Integer, ByVal argst_MessageTypeCode As String, ByVal argst_GenericMessage As String, _
                               ByVal argst_ModuleName As String, ByVal argst_ModuleMethod As String, ByVal argst_ErrorMessage As String, _
                               ByVal argst_StackTrace As String) As Integer

        Dim lstruct_Message As MessageLogStruct
        ' The log repository is created from the same configuration path as the data access, so
        ' errors are recorded in the store this class reads and writes.
        Dim lobj_MessageLog As New MessageLogRepository2(m_st_ConfigFilePath)

        lstruct_Message = New MessageLogStruct
        lstruct_Message.DATABASE_CONNECTION_KEY = argi_ConnectionKey
        lstruct_Message.MESSAGE_TYPE_CODE = argst_MessageTypeCode
        lstruct_Message.GENERIC_MESSAGE = argst_GenericMessage
        lstruct_Message.MODULE_NAME = argst_ModuleName
        lstruct_Message.MODULE_METHOD = argst_ModuleMethod
        lstruct_Message.ERROR_EXCEPTION_MESSAGE = argst_ErrorMessage
        lstruct_Message.ERROR_EXCEPTION_STACK_TRACE = argst_StackTrace

        If lobj_MessageLog.InsertMessage(lstruct_Message) Then
            Return 0
        Else
            Return -1
        End If

    End Function

#End Region

End Class
