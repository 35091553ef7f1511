' Records SQL module scripts in a local SQL Server Compact history store and reads them back.
' SaveScripts is the write path: for each script it asks ScriptRunner2 for a version number, runs
' one parameterised statement, then hands the script to one of two ScriptRunner2 methods, all
' inside a connection and transaction that the caller opens and later commits or rolls back. The
' read methods (TryGetModifiedDate, LoadScriptList, LoadScriptText) run their own queries against
' the data path. Every method catches its exceptions, logs them through WriteComment and returns
' -1 instead of throwing.
Imports System.Data.SqlServerCe
Imports System.Text
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures.SMO

''' <summary>
''' Both paths are fixed at construction and shared by every method: mDataPath goes to every
''' SqlCeDataAccess query, DatabaseWriter, ScriptRunner2 and the message log, and
''' mHistoryRepositoryPath goes to the ScriptRunner2 calls made from SaveScripts.
''' </summary>
Friend Class ScriptDeployer
#Region " Constructor "
    ''' <summary>
    ''' Constructor for the Script Deployer class.
    ''' </summary>
    Sub New(ByVal dataPath As String)
        Dim vSettings As SettingsStore

        ' The history path comes from a settings lookup on each construction, so a changed setting
        ' takes effect only for deployers created after the change.
        mDataPath = ""
        vSettings = New SettingsStore
        ' CStr turns a missing (Nothing) option into an empty string, but a value that cannot be
        ' converted throws here and escapes the constructor, because nothing catches it.
        mHistoryRepositoryPath = CStr(vSettings.Options(StringResolver.GetString(30914)))
        mDataPath = dataPath
    End Sub

#End Region

#Region " Data Declarations "
    ''' <summary>
    ''' Stores the History Repository Path.
    ''' </summary>
    Private mHistoryRepositoryPath As String = ""
    ''' <summary>
    ''' Stores the MsAppData Path.
    ''' </summary>
    Private mDataPath As String
#End Region

#Region " Local Methods "
#Region " SaveScripts - Copy the scripts to the history database "
    ''' <summary>
    ''' Returns the number of scripts written, or -1 at the first failure. The caller owns the
    ''' transaction, so statements already run for earlier scripts remain pending in it, and the
    ''' caller must roll back on -1. For example, with three scripts where the second fails, the
    ''' result is -1, not 1.
    ''' </summary>
    Public Function SaveScripts(ByVal pDatabase As ArrayList, ByVal pDatabaseConnectionDetails As DatabaseConnectionStructure,
                                ByRef pHistoryDatabaseConnection As SqlCeConnection,
                                ByRef pHistoryDatabaseTransaction As SqlCeTransaction) As Integer
        Dim vClass As DatabaseWriter
        Dim vDataAccess As SqlCeDataAccess
        Dim vSourceVersionNumber As Integer = 0
        Dim vRows, vCount As Integer
        Dim vParamArray As ArrayList
        Dim vParameter As QueryParameter
        Dim vSQL As System.Text.StringBuilder
        Dim vSqlServerDataPathObject As SqlScriptStructure
        Dim vCompareVersionNumber As Integer = 0

        vRows = 0
        vCount = 0

        vSQL = New System.Text.StringBuilder
        vParamArray = New ArrayList
        vDataAccess = New SqlCeDataAccess
        vClass = New DatabaseWriter(Me.mDataPath)

        ' Each element of pDatabase must be a SqlScriptStructure, or the For Each cast throws.
        ' That cast is outside the Try, so the exception reaches the caller without being logged.
        For Each vSqlServerDataPathObject In pDatabase

            ' The version number comes back through the ByRef argument, and the return value only
            ' signals failure. Its value is carried over from the previous script unless the call
            ' sets it again.
            vCompareVersionNumber = Me.GetVersionNumber(Me.mHistoryRepositoryPath, pDatabaseConnectionDetails, vSqlServerDataPathObject, vSourceVersionNumber)

            Select Case vCompareVersionNumber
                ' Any negative result stops the whole batch. Zero and any positive result both
                ' continue.
                Case < 0
                    Return -1
                Case Else
                    ' The builder and the parameter list are reused across iterations, so both are
                    ' cleared before each script to keep the previous script's text and parameters
                    ' out.
                    vSQL.Clear()
                    vSQL.Append(StringResolver.GetString(8880))
                    vSQL.Append(StringResolver.GetString(3098))
                    vSQL.Append(StringResolver.GetString(8779))
                    vSQL.Append(StringResolver.GetString(9210))
                    vSQL.Append(StringResolver.GetString(9187))
                    vSQL.Append(StringResolver.GetString(9103))
                    vSQL.Append(StringResolver.GetString(8812))
                    vSQL.Append(StringResolver.GetString(8709))
                    vSQL.Append(StringResolver.GetString(3976))
                    vSQL.Append(StringResolver.GetString(3282))
                    vSQL.Append(StringResolver.GetString(3310))
                    vSQL.Append(StringResolver.GetString(9051))
                    vSQL.Append(StringResolver.GetString(8998))
                    vSQL.Append(StringResolver.GetString(8397))
                    vSQL.Append(StringResolver.GetString(8431))
                    vSQL.Append(StringResolver.GetString(9074))
                    vSQL.Append(StringResolver.GetString(8969))
                    vSQL.Append(StringResolver.GetString(9000))

                    vParamArray.Clear()
                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.Int
                    vParameter.ParameterName = StringResolver.GetString(6978)
                    vParameter.Value = pDatabaseConnectionDetails.KEY
                    vParamArray.Add(vParameter)

                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.NVarChar
                    vParameter.ParameterName = StringResolver.GetString(8832)
                    vParameter.Size = 200
                    vParameter.Value = vSqlServerDataPathObject.SQL_SCHEMA_NAME
                    vParamArray.Add(vParameter)

                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.NVarChar
                    vParameter.ParameterName = StringResolver.GetString(7051)
                    vParameter.Size = 200
                    vParameter.Value = vSqlServerDataPathObject.SQL_MODULE_NAME
                    vParamArray.Add(vParameter)

                    ' The timestamp is taken from the local clock once per script, so scripts in
                    ' one batch can get slightly different times.
                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.DateTime
                    vParameter.ParameterName = StringResolver.GetString(8742)
                    vParameter.Value = Date.Now
                    vParamArray.Add(vParameter)

                    ' The version number from GetVersionNumber is stored with the row and also
                    ' chooses the branch below.
                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.Int
                    vParameter.ParameterName = StringResolver.GetString(8928)
                    vParameter.Value = vSourceVersionNumber
                    vParamArray.Add(vParameter)

                    vParameter = New QueryParameter
                    vParameter.DataType = SqlDbType.NText
                    vParameter.ParameterName = StringResolver.GetString(8382)
                    vParameter.Value = vSqlServerDataPathObject.SQL_SCRIPT
                    vParamArray.Add(vParameter)

                    ' Only the statement itself is guarded here. Failures in UpdateHistoryData or
                    ' InsertHistoryData are reported through their return values.
                    Try
                        vRows = vClass.ExecuteWithTransaction(vSQL.ToString(), vParamArray, pHistoryDatabaseConnection, pHistoryDatabaseTransaction)
                        ' The count goes up as soon as the statement succeeds, before the
                        ' follow-up call. Because any later failure returns -1, the final count is
                        ' reached only when every step of every script succeeded.
                        vCount += 1

                    Catch vException As Exception
                        Me.WriteComment(pDatabaseConnectionDetails.KEY,
                                        StringResolver.GetString(17747),
                                        StringResolver.GetString(8355),
                                        StringResolver.GetString(6303),
                                        StringResolver.GetString(8296),
                                        vException.Message, vException.StackTrace)
                        Return -1

                    End Try

                    ' Version 2 or higher goes to UpdateHistoryData (ExecuteDeployScript). Version
                    ' 1, 0 or any other lower value goes to InsertHistoryData
                    ' (ExecuteModuleUpdate). For example, a script given version 3 takes the first
                    ' branch, and a new script given version 1 takes the second.
                    If vSourceVersionNumber > 1 Then
                        'Update the SQL Server table
                        If Me.UpdateHistoryData(Me.mHistoryRepositoryPath, pDatabaseConnectionDetails, vSqlServerDataPathObject, vSourceVersionNumber,
                                                pHistoryDatabaseConnection, pHistoryDatabaseTransaction) < 0 Then
                            Return -1
                        End If
                    Else
                        'Insert the SQL Server table
                        If Me.InsertHistoryData(Me.mHistoryRepositoryPath, pDatabaseConnectionDetails, vSqlServerDataPathObject, vSourceVersionNumber,
                                                pHistoryDatabaseConnection, pHistoryDatabaseTransaction) < 0 Then
                            Return -1
                        End If
                    End If

            End Select

        Next

        ' An empty pDatabase returns 0 without touching the database.
        Return vCount
    End Function
#End Region

#Region " SaveVersionHistory "
    ''' <summary>
    ''' Runs one statement keyed only by the configuration key, inside the caller's transaction. It
    ''' returns the affected row count that DatabaseWriter reports, or -1 after logging.
    ''' </summary>
    Friend Function SaveVersionHistory(ByVal pConfigurationKey As Integer,
                                       ByRef pHistoryDatabaseConnection As SqlCeConnection,
                                       ByRef pHistoryDatabaseTransaction As SqlCeTransaction) As Integer

        Dim vSQL As System.Text.StringBuilder
        Dim vParamArray As ArrayList
        Dim vParameter As QueryParameter
        Dim vDataAccess As SqlCeDataAccess
        Dim vClass As DatabaseWriter
        Dim vRows As Integer = 0

        vSQL = New System.Text.StringBuilder
        vParamArray = New ArrayList
        vDataAccess = New SqlCeDataAccess
        vClass = New DatabaseWriter(Me.mDataPath)

        vSQL.Append(StringResolver.GetString(8196))
        vSQL.Append(StringResolver.GetString(7121))

        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.Int
        vParameter.ParameterName = StringResolver.GetString(6978)
        vParameter.Value = pConfigurationKey
        vParamArray.Add(vParameter)

        Try
            ' Unlike SaveScripts, the SQL text is trimmed before it is run.
            vRows = vClass.ExecuteWithTransaction(vSQL.ToString().Trim, vParamArray, pHistoryDatabaseConnection, pHistoryDatabaseTransaction)
            Return vRows

        Catch vException As Exception

            Me.WriteComment(pConfigurationKey,
                            StringResolver.GetString(17747),
                            StringResolver.GetString(8671),
                            StringResolver.GetString(6303),
                            StringResolver.GetString(8677),
                            vException.Message, vException.StackTrace)

            Return -1

        End Try

    End Function
#End Region

#Region " TryGetModifiedDate "

    ''' <summary>
    ''' The TryGetModifiedDate function gets the stored creation date.
    ''' </summary>
    ''' <param name="pConfigurationKey">The key of the configured database.</param>
    ''' <param name="pDatabase">The name to look up.</param>
    ''' <param name="pCreationDate">Variable to hold the creation date.</param>
    ''' <returns>Zero if the date was found, -2 if there is no date,
    ''' and -1 if there is an error.</returns>
    Friend Function TryGetModifiedDate(ByVal pConfigurationKey As Integer,
                                       ByVal pDatabase As String,
                                       ByRef pCreationDate As Date) As Integer
        Dim vParamArray As ArrayList
        Dim vParameter As QueryParameter
        Dim vClass As SqlCeDataAccess
        Dim vSQL As System.Text.StringBuilder
        Dim vResult As Object = Nothing

        vSQL = New System.Text.StringBuilder
        vParamArray = New ArrayList
        vClass = New SqlCeDataAccess

        ' A scalar query keyed by the configuration key and a name. It runs through
        ' SqlCeDataAccess on the data path, outside any caller transaction.
        vSQL.Append(StringResolver.GetString(6919))
        vSQL.Append(StringResolver.GetString(7022))
        vSQL.Append(StringResolver.GetString(7121))
        vSQL.Append(StringResolver.GetString(7102))

        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.Int
        vParameter.ParameterName = StringResolver.GetString(6978)
        vParameter.Value = pConfigurationKey
        vParamArray.Add(vParameter)

        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.NVarChar
        vParameter.ParameterName = StringResolver.GetString(7051)
        vParameter.Size = 200
        ' The name is trimmed before it is matched, so trailing spaces from the caller do not
        ' cause a miss.
        vParameter.Value = pDatabase.Trim
        vParamArray.Add(vParameter)

        Try
            vResult = vClass.QueryScalarWithParameters(Me.mDataPath, vSQL.ToString().Trim, vParamArray)

            ' A missing row (Nothing) and a NULL column (DBNull) are both treated as no date. In
            ' that case pCreationDate keeps whatever value the caller passed in.
            If vResult IsNot Nothing AndAlso Not vResult.Equals(DBNull.Value) Then
                pCreationDate = Convert.ToDateTime(vResult)
                Return 0
            End If

            ' -2 tells the caller that there is no stored date, as opposed to -1 for a failed
            ' query.
            Return -2

        Catch vException As Exception
            Me.WriteComment(pConfigurationKey,
                            StringResolver.GetString(17747),
                            StringResolver.GetString(6356),
                            StringResolver.GetString(6303),
                            StringResolver.GetString(6272),
                            vException.Message, vException.StackTrace)
            Return -1

        End Try

    End Function
#End Region

#Region " LoadScriptList "

    ''' <summary>
    ''' Appends to the caller's list without clearing it, so pSqlServerDataArray must already exist.
    ''' The return value counts only the rows added by this call. SQL_SCRIPT is left empty here;
    ''' LoadScriptText fills it for one record at a time.
    ''' </summary>
    Friend Function LoadScriptList(ByVal pClassSelector As Boolean,
                                   ByVal pConfigurationKey As Integer,
                                   ByRef pSqlServerDataArray As ArrayList) As Integer

        Dim vSQL As System.Text.StringBuilder
        Dim vParamArray As ArrayList
        Dim vParameter As QueryParameter
        Dim vClass As SqlCeDataAccess
        Dim vSqlServerDataReader As SqlCeDataReader = Nothing
        Dim vSqlServerDataObject As SqlScriptStructure
        Dim vFileCount As Integer = 0

        vSQL = New System.Text.StringBuilder
        vParamArray = New ArrayList
        vClass = New SqlCeDataAccess

        ' The flag chooses between two query texts. Both use only the configuration-key parameter
        ' and must return the four columns read below.
        If pClassSelector = True Then
            vSQL.Append(StringResolver.GetString(6238))
            vSQL.Append(StringResolver.GetString(8022))
            vSQL.Append(StringResolver.GetString(7762))
            vSQL.Append(StringResolver.GetString(7958))
            vSQL.Append(StringResolver.GetString(7298))
            vSQL.Append(StringResolver.GetString(7121))
            vSQL.Append(StringResolver.GetString(7810))
            vSQL.Append(StringResolver.GetString(6585))
            vSQL.Append(StringResolver.GetString(6433))
            vSQL.Append(StringResolver.GetString(6220))
            vSQL.Append(StringResolver.GetString(7784))
            vSQL.Append(StringResolver.GetString(6196))
            vSQL.Append(StringResolver.GetString(7970))
            vSQL.Append(StringResolver.GetString(8110))
            vSQL.Append(StringResolver.GetString(8051))
            vSQL.Append(StringResolver.GetString(8094))
            vSQL.Append(StringResolver.GetString(7420))
            vSQL.Append(StringResolver.GetString(8135))
            vSQL.Append(StringResolver.GetString(6429))
            vSQL.Append(StringResolver.GetString(6475))
        Else
            vSQL.Append(StringResolver.GetString(6238))
            vSQL.Append(StringResolver.GetString(8022))
            vSQL.Append(StringResolver.GetString(7762))
            vSQL.Append(StringResolver.GetString(7958))
            vSQL.Append(StringResolver.GetString(7022))
            vSQL.Append(StringResolver.GetString(7121))
            vSQL.Append(StringResolver.GetString(8135))
            vSQL.Append(StringResolver.GetString(7261))
        End If

        ' A single parameter serves whichever query text was chosen.
        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.Int
        vParameter.ParameterName = StringResolver.GetString(6978)
        vParameter.Value = pConfigurationKey
        vParamArray.Add(vParameter)

        Try

            vSqlServerDataReader = vClass.QueryReaderWithParameters(Me.mDataPath, vSQL.ToString().Trim, vParamArray)

            While vSqlServerDataReader.Read

                vSqlServerDataObject = New SqlScriptStructure

                ' Each column is turned into a trimmed string and then parsed. A NULL or
                ' non-numeric value throws, which ends the loop in the Catch.
                vSqlServerDataObject.RECORD_KEY = Convert.ToInt32(vSqlServerDataReader(StringResolver.GetString(7628)).ToString().Trim())
                vSqlServerDataObject.SQL_VERSION_NO = CType(vSqlServerDataReader(StringResolver.GetString(7189)).ToString().Trim(), Integer)
                vSqlServerDataObject.SQL_MODULE_NAME = vSqlServerDataReader(StringResolver.GetString(7264)).ToString().Trim()
                ' CType parses the text as a date using the current culture. A value that cannot
                ' be parsed throws, just like a bad number.
                vSqlServerDataObject.SQL_CREATION_DATE = CType(vSqlServerDataReader(StringResolver.GetString(7211)).ToString().Trim(), Date)

                ' Rows are added one at a time, so after a failure part-way through, the items
                ' read before it stay in the caller's list even though -1 is returned.
                pSqlServerDataArray.Add(vSqlServerDataObject)
                vFileCount += 1

            End While

            ' The reader is closed before the count is returned, so the connection it holds is
            ' released on success.
            vSqlServerDataReader.Close()
            vSqlServerDataReader.Dispose()

            Return vFileCount

        Catch vException As Exception
            ' The reader may still be Nothing if the query itself failed, so it is disposed only
            ' when it exists.
            If vSqlServerDataReader IsNot Nothing Then vSqlServerDataReader.Dispose()
            Me.WriteComment(pConfigurationKey,
                            StringResolver.GetString(17747),
                            StringResolver.GetString(7674),
                            StringResolver.GetString(6303),
                            StringResolver.GetString(7564),
                            vException.Message, vException.StackTrace)
            Return -1

        End Try

    End Function

#End Region

#Region " LoadScriptText - Get the SQL Server data "
    ''' <summary>
    ''' Looks up the script text for one record, using the configuration key and the RECORD_KEY. The
    ''' result is written into the caller's structure through ByRef, so it reaches the caller's
    ''' variable even when the type is a structure.
    ''' </summary>
    Friend Function LoadScriptText(ByVal pConfigurationKey As Integer, ByRef pSqlServerDataObject As SqlScriptStructure) As Integer
        Dim vParamArray As ArrayList
        Dim vParameter As QueryParameter
        Dim vClass As SqlCeDataAccess
        Dim vSqlServerDataReader As SqlCeDataReader
        Dim vSQL As System.Text.StringBuilder
        Dim vSqlServerData As String = ""

        vSQL = New System.Text.StringBuilder
        vParamArray = New ArrayList
        vClass = New SqlCeDataAccess

        vSQL.Append(StringResolver.GetString(7550))
        vSQL.Append(StringResolver.GetString(7022))
        vSQL.Append(StringResolver.GetString(7121))
        vSQL.Append(StringResolver.GetString(7589))

        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.Int
        vParameter.ParameterName = StringResolver.GetString(6978)
        vParameter.Value = pConfigurationKey
        vParamArray.Add(vParameter)

        vParameter = New QueryParameter
        vParameter.DataType = SqlDbType.Int
        vParameter.ParameterName = StringResolver.GetString(2181)
        vParameter.Value = pSqlServerDataObject.RECORD_KEY
        vParamArray.Add(vParameter)

        Try

            vSqlServerDataReader = vClass.QueryReaderWithParameters _
                                    (Me.mDataPath, vSQL.ToString().Trim, vParamArray)

            ' Only the first row is read, and Exit While ignores any further matching rows.
            While vSqlServerDataReader.Read

                vSqlServerData = vSqlServerDataReader(StringResolver.GetString(7448)).ToString().Trim()
                Exit While
            End While

            ' If no row matched, SQL_SCRIPT is set to an empty string and the method still returns
            ' 0. Callers therefore cannot tell a missing record from an empty script by the return
            ' value.
            pSqlServerDataObject.SQL_SCRIPT = vSqlServerData

            vSqlServerDataReader.Close()
            vSqlServerDataReader.Dispose()

        Catch vException As Exception
            Me.WriteComment(pConfigurationKey,
                            StringResolver.GetString(17747),
                            StringResolver.GetString(7427),
                            StringResolver.GetString(6303),
                            StringResolver.GetString(8906),
                            vException.Message, vException.StackTrace)
            Return -1

        End Try

        ' This point is reached only after the reader has been closed; every exception leaves
        ' earlier with -1.
        Return 0

    End Function
#End Region

#Region " GetVersionNumber - Compare Datapath and Database Version "

    ''' <summary>
    ''' Creates a new ScriptRunner2 on every call. Here pDataPath carries the history repository
    ''' path, while the runner itself is built with the data path. SaveScripts treats a negative
    ''' return as failure and reads the version number through pVersionNumber.
    ''' </summary>
    Private Function GetVersionNumber(ByVal pDataPath As String,
                                      ByVal pDatabaseConnectionDetails As DatabaseConnectionStructure,
                                      ByVal pSourceData As SqlScriptStructure,
                                      ByRef pVersionNumber As Integer) As Integer
        Dim vFactory As New ScriptRunner2(Me.mDataPath)
        Return vFactory.GetNextVersionNumber(pDataPath, pDatabaseConnectionDetails, pSourceData, pVersionNumber)
    End Function

#End Region

#Region " InsertHistoryData "
    ''' <summary>
    ''' Sends the script to ScriptRunner2.ExecuteModuleUpdate inside the caller's transaction.
    ''' SaveScripts uses this branch for version numbers of 1 or lower and treats a negative result
    ''' as failure.
    ''' </summary>
    Private Function InsertHistoryData(ByVal pHistoryRepositoryPath As String, ByVal pDatabaseConnectionDetails As DatabaseConnectionStructure, ByVal pSourceData As SqlScriptStructure,
                                       ByVal pHistoryVersionNo As Integer, ByRef pHistoryDatabaseConnection As SqlCeConnection,
                                       ByRef pHistoryDatabaseTransaction As SqlCeTransaction) As Integer
        Dim vFactory As New ScriptRunner2(Me.mDataPath)
        Return vFactory.ExecuteModuleUpdate(pHistoryRepositoryPath, pDatabaseConnectionDetails, pSourceData, pHistoryVersionNo, pHistoryDatabaseConnection, pHistoryDatabaseTransaction)

    End Function
#End Region

#Region " UpdateHistoryData "
    ''' <summary>
    ''' Sends the script to ScriptRunner2.ExecuteDeployScript inside the caller's transaction.
    ''' SaveScripts uses this branch for version numbers above 1 and treats a negative result as
    ''' failure.
    ''' </summary>
    Private Function UpdateHistoryData(ByVal pHistoryRepositoryPath As String, ByVal pDatabaseConnectionDetails As DatabaseConnectionStructure, ByVal pSourceData As SqlScriptStructure,
                                       ByVal pHistoryVersionNo As Integer, ByRef pHistoryDatabaseConnection As SqlCeConnection,
                                       ByRef pHistoryDatabaseTransaction As SqlCeTransaction) As Integer
        Dim vFactory As New ScriptRunner2(Me.mDataPath)
        Return vFactory.ExecuteDeployScript(pHistoryRepositoryPath, pDatabaseConnectionDetails, pSourceData, pHistoryVersionNo, pHistoryDatabaseConnection, pHistoryDatabaseTransaction)

    End Function
#End Region

#Region " WriteComment (String) "

    Private Function WriteComment(ByVal pConfigurationKey As Integer, ByVal pMessageType As String,
                                  ByVal pGenericMessage As String, ByVal pModuleName As String,
                                  ByVal pModuleMethod As String, ByVal pExceptionMessage As String,
                                  ByVal pExceptionStackTrace As String) As Integer
        ' ----------------------------------------------------------------------------------------
        ' Purpose: The WriteComment method takes the given parameters and writes the information
        ' to the message log.
        ' ----------------------------------------------------------------------------------------
        Dim vMessageLogObject As New MessageLogRepository2(Me.mDataPath)
        Dim vMessageLogStruct As MessageLogStruct

        ' Assigning Nothing resets every field to its default, so any log field not set below is
        ' stored empty rather than left over.
        vMessageLogStruct = Nothing

        vMessageLogStruct.DATABASE_CONNECTION_KEY = pConfigurationKey
        vMessageLogStruct.MESSAGE_TYPE_CODE = pMessageType
        vMessageLogStruct.GENERIC_MESSAGE = pGenericMessage
        vMessageLogStruct.MODULE_NAME = pModuleName
        vMessageLogStruct.MODULE_METHOD = pModuleMethod
        vMessageLogStruct.ERROR_EXCEPTION_MESSAGE = pExceptionMessage
        vMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = pExceptionStackTrace

        ' Returns 0 when the log insert succeeds and -1 otherwise. Every caller in this class
        ' ignores the result and returns its own -1, so a failed log write never hides the
        ' original error code.
        If vMessageLogObject.InsertMessage(vMessageLogStruct) = True Then
            Return 0
        End If

        Return -1

    End Function
#End Region

#End Region

End Class
