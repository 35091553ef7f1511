' Stores and reads SQL scripts and their version history in a SQL Server Compact database, and
' hands each new script on to ScriptRunner2 to be applied. Each statement is built from
' StringResolver fragments and bound to a QueryParameter list. Reads go through SqlCeDataAccess
' and writes through DatabaseWriter. The constructor captures the repository connection string and
' an option value once, and later calls reuse them, passing both on to ScriptRunner2. The Friend
' methods return integers where -1 signals failure, and caught exceptions are first written to the
' message log through LogError.
Imports System.Text
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

''' <summary>
''' SQL Script class.
''' </summary>
''' <remarks></remarks>
Friend Class ScriptRunner

	''' <summary>
	''' Option value read once at construction and passed unchanged to every ScriptRunner2 call made
	''' from ExecuteScripts.
	''' </summary>
	Private mstrOptionValue As String = ""
	''' <summary>
	''' Repository connection string used for every read, for the DatabaseWriter and ScriptRunner2
	''' instances, and for the message log.
	''' </summary>
	Private mstrConnectionString As String = ""

#Region "Class constructor"

	''' <summary>
	''' Constructor for class
	''' </summary>
	''' <remarks></remarks>
	Friend Sub New(ByVal vstrConnectionString As String)

		' A new SettingsStore is created here and used only for this single lookup, so later
		' changes to the setting are not seen by an existing ScriptRunner.
		Dim lclsSettings As New SettingsStore
		mstrOptionValue = CStr(lclsSettings.Options(StringResolver.GetString(31506)))

		mstrConnectionString = vstrConnectionString

	End Sub


#End Region

#Region "Internal Methods for SQL Server Script"

	''' <summary>
	''' Retrieve a date for a version.
	''' </summary>
	''' <remarks></remarks>
	Friend Function GetServerDate(ByVal vintConnectionKey As Integer, _
	  ByVal vstrVersion As String, _
	  ByRef vdatVersionDate As Date _
	  ) As Integer

		' Returns 0 and sets vdatVersionDate when a stored date is found, -2 when the query yields
		' Nothing or DBNull, and -1 after logging an exception. On -2 and -1 the caller's date
		' variable is left untouched.
		Dim larrParams As ArrayList
		Dim lstrSQLStatement As StringBuilder
		Dim lclsDataAccess As SqlCeDataAccess
		Dim lstrParamKey As QueryParameter
		Dim lstrParam As QueryParameter
		Dim lobjReturn As Object = Nothing

		' Setup SQL Statement 
		lstrSQLStatement = New StringBuilder
		larrParams = New ArrayList
		lclsDataAccess = New SqlCeDataAccess()
		' The four fragments are concatenated with no separators, so any spacing between clauses
		' must already be part of the resolved strings; the whole text is trimmed before
		' execution.
		lstrSQLStatement.Append(StringResolver.GetString(16055))
		lstrSQLStatement.Append(StringResolver.GetString(16090))
		lstrSQLStatement.Append(StringResolver.GetString(14691))
		lstrSQLStatement.Append(StringResolver.GetString(16096))

		' set up connection key parameter
		lstrParamKey = New QueryParameter
		' The connection key is bound under the same parameter name used by every other query in
		' this class.
		lstrParamKey.DataType = SqlDbType.Int
		lstrParamKey.ParameterName = StringResolver.GetString(6978)
		lstrParamKey.Value = vintConnectionKey
		larrParams.Add(lstrParamKey)

		' set up version number string
		lstrParam = New QueryParameter
		lstrParam.DataType = SqlDbType.NVarChar
		' This parameter name is the same one ExecuteScripts binds to the module name, and the
		' version argument is trimmed before binding, so " v2 " and "v2" match the same row.
		lstrParam.ParameterName = StringResolver.GetString(16114)
		lstrParam.Size = 200
		lstrParam.Value = vstrVersion.Trim
		larrParams.Add(lstrParam)

		Try

			' Get object
			lobjReturn = lclsDataAccess.QueryScalarWithParameters(mstrConnectionString, lstrSQLStatement.ToString.Trim, larrParams)

			' Success returns 0, no stored date (Nothing or DBNull) returns -2, and any exception
			' returns -1.
			If lobjReturn IsNot Nothing AndAlso Not lobjReturn.Equals(DBNull.Value) Then
				' return from database
				vdatVersionDate = Convert.ToDateTime(lobjReturn)
			Else
				' did not find what you asked for
				Return -2
			End If

		Catch lexError As Exception

			Me.LogError(vintConnectionKey, _
			 StringResolver.GetString(17747), _
			 StringResolver.GetString(15940), _
			 StringResolver.GetString(15886), _
			 StringResolver.GetString(15922), lexError.Message, lexError.StackTrace)

			Return -1

		End Try

		Return 0

	End Function

	''' <summary>
	''' Retrieve Version List.
	''' </summary>
	''' <remarks></remarks>
	Friend Function LoadScriptList(ByVal vblnDeleted As Boolean, _
	  ByVal vintConnectionKey As Integer, _
	  ByRef rarrVersions As ArrayList _
	  ) As Integer

		' Appends one SqlScriptStructure per returned row to rarrVersions without clearing it
		' first, and returns the number of rows added or -1 on error. For example, a list already
		' holding 2 items and a query returning 3 rows leaves 5 items and returns 3.
		Dim larrParams As ArrayList
		Dim lstrSQLStatement As StringBuilder
		Dim lclsDataAccess As SqlCeDataAccess
		Dim lstrParam As QueryParameter
		Dim lreaReader As SqlCeDataReader = Nothing
		Dim lintCounter As Integer = 0

		' Setup SQL Statement 
		lstrSQLStatement = New StringBuilder
		larrParams = New ArrayList
		lclsDataAccess = New SqlCeDataAccess()

		' The two branches build different statements but share the same single connection-key
		' parameter, so both statements must reference only that parameter.
		If vblnDeleted Then
			lstrSQLStatement.Append(StringResolver.GetString(16331))
			lstrSQLStatement.Append(StringResolver.GetString(49877))
			lstrSQLStatement.Append(StringResolver.GetString(15446))
			lstrSQLStatement.Append(StringResolver.GetString(16382))
			lstrSQLStatement.Append(StringResolver.GetString(16228))
			lstrSQLStatement.Append(StringResolver.GetString(14691))
			lstrSQLStatement.Append(StringResolver.GetString(15363))
			lstrSQLStatement.Append(StringResolver.GetString(15777))
			lstrSQLStatement.Append(StringResolver.GetString(49736))
			lstrSQLStatement.Append(StringResolver.GetString(15864))
			lstrSQLStatement.Append(StringResolver.GetString(16266))
			lstrSQLStatement.Append(StringResolver.GetString(15566))
			lstrSQLStatement.Append(StringResolver.GetString(15621))
			lstrSQLStatement.Append(StringResolver.GetString(15827))
			lstrSQLStatement.Append(StringResolver.GetString(15468))
			lstrSQLStatement.Append(StringResolver.GetString(49848))
			lstrSQLStatement.Append(StringResolver.GetString(49707))
			lstrSQLStatement.Append(StringResolver.GetString(16183))
			lstrSQLStatement.Append(StringResolver.GetString(15729))
			lstrSQLStatement.Append(StringResolver.GetString(49910))
		Else
			lstrSQLStatement.Append(StringResolver.GetString(16331))
			lstrSQLStatement.Append(StringResolver.GetString(49877))
			lstrSQLStatement.Append(StringResolver.GetString(15446))
			lstrSQLStatement.Append(StringResolver.GetString(16382))
			lstrSQLStatement.Append(StringResolver.GetString(16090))
			lstrSQLStatement.Append(StringResolver.GetString(14691))
			lstrSQLStatement.Append(StringResolver.GetString(16183))
			lstrSQLStatement.Append(StringResolver.GetString(50169))
		End If

		' set up connection key parameter
		lstrParam = New QueryParameter
		lstrParam.DataType = SqlDbType.Int
		lstrParam.ParameterName = StringResolver.GetString(6978)
		lstrParam.Value = vintConnectionKey
		larrParams.Add(lstrParam)

		Try

			lreaReader = lclsDataAccess.QueryReaderWithParameters(mstrConnectionString, lstrSQLStatement.ToString.Trim, larrParams)
			' Each column is read as trimmed text and then converted. A null column becomes an
			' empty string, which makes the integer or date conversion throw and sends control to
			' the Catch block.
			While lreaReader.Read = True
				Dim lstrSQLVersion As SqlScriptStructure
				lstrSQLVersion = New SqlScriptStructure

				lstrSQLVersion.RECORD_KEY = Convert.ToInt32(lreaReader.Item(StringResolver.GetString(49991)).ToString.Trim)
				lstrSQLVersion.SQL_VERSION_NO = CInt(lreaReader.Item(StringResolver.GetString(50060)).ToString.Trim)
				lstrSQLVersion.SQL_MODULE_NAME = lreaReader.Item(StringResolver.GetString(50034)).ToString.Trim
				lstrSQLVersion.SQL_CREATION_DATE = CDate(lreaReader.Item(StringResolver.GetString(50082)).ToString.Trim)

				' Rows added before a failure stay in the caller's list even though the method
				' then returns -1.
				rarrVersions.Add(lstrSQLVersion)

				lintCounter += 1
			End While
			lreaReader.Close()
			lreaReader.Dispose()

			Return lintCounter

		Catch lexError As Exception

			' The reader is closed here because an exception can occur after it was opened, for
			' example during a row conversion.
			If lreaReader IsNot Nothing Then
				lreaReader.Close()
				lreaReader.Dispose()
			End If

			Me.LogError(vintConnectionKey, _
			 StringResolver.GetString(17747), _
			 StringResolver.GetString(50023), _
			 StringResolver.GetString(15886), _
			 StringResolver.GetString(49960), lexError.Message, lexError.StackTrace)
			Return -1

		End Try
	End Function

	''' <summary>
	''' Retrieve the script text for a specific record.
	''' </summary>
	''' <remarks></remarks>
	Friend Function LoadScriptText(ByVal vintConnectionKey As Integer, _
	  ByRef rstrSQLScript As SqlScriptStructure _
	  ) As Integer

		' Reads RECORD_KEY from the passed structure and writes the script text back into its
		' SQL_SCRIPT member. Returns 0 on success, including when no row matches, and -1 after
		' logging an exception.
		Dim larrParams As ArrayList
		Dim lstrSQLStatement As StringBuilder
		Dim lclsDataAccess As SqlCeDataAccess
		Dim lstrParamKey As QueryParameter
		Dim lstrParam As QueryParameter
		Dim lreaReader As SqlCeDataReader = Nothing
		Dim lstrSQLScript As String = ""

		' Setup SQL Statement 
		lstrSQLStatement = New StringBuilder
		larrParams = New ArrayList
		lclsDataAccess = New SqlCeDataAccess
		lstrSQLStatement.Append(StringResolver.GetString(49306))
		lstrSQLStatement.Append(StringResolver.GetString(16090))
		lstrSQLStatement.Append(StringResolver.GetString(14691))
		lstrSQLStatement.Append(StringResolver.GetString(49344))

		' create connection key parameter
		lstrParamKey = New QueryParameter
		lstrParamKey.DataType = SqlDbType.Int
		lstrParamKey.ParameterName = StringResolver.GetString(6978)
		lstrParamKey.Value = vintConnectionKey
		larrParams.Add(lstrParamKey)

		' create record key parameter
		lstrParam = New QueryParameter
		' The record key comes from the caller's structure, so RECORD_KEY must be set, typically
		' from an entry filled by LoadScriptList, before calling.
		lstrParam.DataType = SqlDbType.Int
		lstrParam.ParameterName = StringResolver.GetString(2181)
		lstrParam.Value = rstrSQLScript.RECORD_KEY
		larrParams.Add(lstrParam)

		Try

			lreaReader = lclsDataAccess.QueryReaderWithParameters(mstrConnectionString, lstrSQLStatement.ToString.Trim, larrParams)
			' Only the first row is used; Exit While stops after it, so any further matching rows
			' are ignored.
			While lreaReader.Read = True
				'setting script back as string
				lstrSQLScript = lreaReader.Item(StringResolver.GetString(49284)).ToString.Trim
				Exit While
			End While
			' When the query returns no rows, SQL_SCRIPT is overwritten with an empty string
			' rather than left unchanged.
			rstrSQLScript.SQL_SCRIPT = lstrSQLScript
			lreaReader.Close()
			lreaReader.Dispose()

		Catch lexError As Exception
			If lreaReader IsNot Nothing Then
				lreaReader.Close()
				lreaReader.Dispose()
			End If

			Me.LogError(vintConnectionKey, _
			 StringResolver.GetString(17747), _
			 StringResolver.GetString(49327), _
			 StringResolver.GetString(15886), _
			 StringResolver.GetString(49265), lexError.Message, lexError.StackTrace)

			Return -1

		End Try

		Return 0

	End Function

	''' <summary>
	''' Store and run each script.
	''' </summary>
	''' <remarks></remarks>
	Friend Function ExecuteScripts(ByVal varrScripts As ArrayList, _
	  ByVal vstrDatabaseConnectionString As DatabaseConnectionStructure, _
	  ByRef vclsCurrentSqlConnection As SqlCeConnection, _
	  ByRef vclsCurrentSqlTransaction As SqlCeTransaction _
	) As Integer

		' For each script in order, the method gets the next version number, inserts a row
		' recording the script under that version, then applies it. Returns the number of scripts
		' inserted, or -1 at the first failure. All writes use the caller's connection and
		' transaction, which this method neither commits nor rolls back, so earlier scripts in the
		' list stay written inside that transaction when a later one fails.
		Dim lstrParamKey As QueryParameter
		Dim lstrParamSchema As QueryParameter
		Dim lstrParamModule As QueryParameter
		Dim lstrParamDate As QueryParameter
		Dim lstrParamVersion As QueryParameter
		Dim lstrParamScript As QueryParameter
		Dim lintVersion As Integer = 0
		Dim lintResult As Integer = 0
		Dim lintCounter As Integer = 0
		Dim lstrSQLStatement As StringBuilder = New StringBuilder
		Dim larrParams As New ArrayList
		Dim lclsDataAccess As New SqlCeDataAccess
		Dim lclsDatabaseWriter As New DatabaseWriter(mstrConnectionString)

		' An empty list skips the loop and returns 0.
		For Each lstrScript As SqlScriptStructure In varrScripts

			' get next version
			If Me.GetNextVersion(mstrOptionValue, vstrDatabaseConnectionString, lstrScript, lintVersion) < 0 Then
				Return -1
			End If

			'create the SQL statement
			lstrSQLStatement.Clear()
			lstrSQLStatement.Append(StringResolver.GetString(49430))
			lstrSQLStatement.Append(StringResolver.GetString(3098))
			lstrSQLStatement.Append(StringResolver.GetString(49448))
			lstrSQLStatement.Append(StringResolver.GetString(50882))
			lstrSQLStatement.Append(StringResolver.GetString(50920))
			lstrSQLStatement.Append(StringResolver.GetString(50836))
			lstrSQLStatement.Append(StringResolver.GetString(49166))
			lstrSQLStatement.Append(StringResolver.GetString(49191))
			lstrSQLStatement.Append(StringResolver.GetString(3976))
			lstrSQLStatement.Append(StringResolver.GetString(3282))
			lstrSQLStatement.Append(StringResolver.GetString(3310))
			lstrSQLStatement.Append(StringResolver.GetString(9051))
			lstrSQLStatement.Append(StringResolver.GetString(8998))
			lstrSQLStatement.Append(StringResolver.GetString(49592))
			lstrSQLStatement.Append(StringResolver.GetString(49573))
			lstrSQLStatement.Append(StringResolver.GetString(49600))
			lstrSQLStatement.Append(StringResolver.GetString(49566))
			lstrSQLStatement.Append(StringResolver.GetString(9000))

			larrParams.Clear()

			' create connection key parameter
			lstrParamKey = New QueryParameter
			lstrParamKey.DataType = SqlDbType.Int
			lstrParamKey.ParameterName = StringResolver.GetString(6978)
			lstrParamKey.Value = vstrDatabaseConnectionString.KEY
			larrParams.Add(lstrParamKey)

			' create schema parameter
			lstrParamSchema = New QueryParameter
			lstrParamSchema.DataType = SqlDbType.NVarChar
			lstrParamSchema.ParameterName = StringResolver.GetString(8832)
			lstrParamSchema.Size = 200
			lstrParamSchema.Value = lstrScript.SQL_SCHEMA_NAME
			larrParams.Add(lstrParamSchema)

			' create module name parameter
			lstrParamModule = New QueryParameter
			lstrParamModule.DataType = SqlDbType.NVarChar
			lstrParamModule.ParameterName = StringResolver.GetString(16114)
			lstrParamModule.Size = 200
			lstrParamModule.Value = lstrScript.SQL_MODULE_NAME
			larrParams.Add(lstrParamModule)

			' set up creation date parameter
			lstrParamDate = New QueryParameter
			lstrParamDate.DataType = SqlDbType.DateTime
			lstrParamDate.ParameterName = StringResolver.GetString(50848)
			' The creation date is the local time at which each script's row is written, so
			' scripts in one run can get slightly different timestamps.
			lstrParamDate.Value = Now
			larrParams.Add(lstrParamDate)

			' create version number parameter
			lstrParamVersion = New QueryParameter
			lstrParamVersion.DataType = SqlDbType.Int
			lstrParamVersion.ParameterName = StringResolver.GetString(49527)
			lstrParamVersion.Value = lintVersion
			larrParams.Add(lstrParamVersion)

			' create script parameter
			lstrParamScript = New QueryParameter
			' NText is used with no Size so scripts of any length can be bound, unlike the
			' 200-character name parameters.
			lstrParamScript.DataType = SqlDbType.NText
			lstrParamScript.ParameterName = StringResolver.GetString(50759)
			lstrParamScript.Value = lstrScript.SQL_SCRIPT
			larrParams.Add(lstrParamScript)

			Try
				'execute SQL insert
				lintResult = lclsDatabaseWriter.ExecuteWithTransaction(lstrSQLStatement.ToString, larrParams, vclsCurrentSqlConnection, vclsCurrentSqlTransaction)
				' The counter increases only after a successful insert, so the return value counts
				' stored scripts and not applied ones.
				lintCounter += 1

			Catch lexError As Exception

				Me.LogError(vstrDatabaseConnectionString.KEY, _
				 StringResolver.GetString(17747), _
				 StringResolver.GetString(50795), _
				 StringResolver.GetString(15886), _
				 StringResolver.GetString(50739), lexError.Message, lexError.StackTrace)

				Return -1

			End Try

			' The version chooses the path. For example, version 1 goes to RunModuleUpdate, while
			' version 3 goes to RunDeployScript. Any value of 1 or less takes the module-update
			' branch.
			If lintVersion > 1 Then
				If Me.RunDeployScript(mstrOptionValue, vstrDatabaseConnectionString, lstrScript, lintVersion, vclsCurrentSqlConnection, vclsCurrentSqlTransaction) < 0 Then
					Return -1
				End If
			Else
				If Me.RunModuleUpdate(mstrOptionValue, vstrDatabaseConnectionString, lstrScript, lintVersion, vclsCurrentSqlConnection, vclsCurrentSqlTransaction) < 0 Then
					Return -1
				End If
			End If

		Next

		Return lintCounter

	End Function

	'''<summary>
	'''Record an execution for a connection.
	'''</summary>
	''' <remarks></remarks>
	Friend Function RecordExecution(ByVal vintConnectionKey As Integer, _
	  ByRef vclsCurrentSqlConnection As SqlCeConnection, _
	  ByRef vclsCurrentSqlTransaction As SqlCeTransaction) As Integer

		' Runs one write for the connection key inside the caller's transaction. It returns
		' whatever ExecuteWithTransaction returns, or -1 after logging an exception.
		Dim lstrSQLStatement As StringBuilder
		Dim larrParams As ArrayList
		Dim lstrParamKey As QueryParameter
		Dim lclsDatabaseWriter As DatabaseWriter
		Dim lclsDataAccess As SqlCeDataAccess
		Dim lintResult As Integer = 0

		'create the SQL statement
		lstrSQLStatement = New StringBuilder
		larrParams = New ArrayList
		lclsDataAccess = New SqlCeDataAccess
		lclsDatabaseWriter = New DatabaseWriter(mstrConnectionString)
		lstrSQLStatement.Append(StringResolver.GetString(51150))
		lstrSQLStatement.Append(StringResolver.GetString(14691))

		' create connection key parameter
		lstrParamKey = New QueryParameter
		lstrParamKey.DataType = SqlDbType.Int
		lstrParamKey.ParameterName = StringResolver.GetString(6978)
		lstrParamKey.Value = vintConnectionKey
		larrParams.Add(lstrParamKey)

		Try
			'execute SQL statement
			lintResult = lclsDatabaseWriter.ExecuteWithTransaction(lstrSQLStatement.ToString.Trim, larrParams, vclsCurrentSqlConnection, vclsCurrentSqlTransaction)
			Return lintResult

		Catch lexError As Exception

			Me.LogError(vintConnectionKey, _
			 StringResolver.GetString(17747), _
			 StringResolver.GetString(51168), _
			 StringResolver.GetString(15886), _
			 StringResolver.GetString(51113), lexError.Message, lexError.StackTrace)

			Return -1

		End Try

	End Function

#End Region

#Region "Private Functions"

	'''<summary>
	'''Get the next version number for a script
	'''</summary>
	''' <remarks></remarks>
	Private Function GetNextVersion(ByVal vstrOptionValue As String, _
	  ByVal vstrDatabaseConnectionString As DatabaseConnectionStructure, _
	  ByVal vSqlScriptStructure As SqlScriptStructure, _
	  ByRef rintVersion As Integer) As Integer

		' Each helper call creates a new ScriptRunner2 on the same repository connection string,
		' so no state is carried between calls.
		Dim lclsScriptRunner As New ScriptRunner2(mstrConnectionString)
		' rintVersion is filled by ScriptRunner2 and read by ExecuteScripts for both the insert
		' and the branch choice.
		Return lclsScriptRunner.GetNextVersionNumber(vstrOptionValue, vstrDatabaseConnectionString, vSqlScriptStructure, rintVersion)

	End Function

	'''<summary>
	'''Run a module update
	'''</summary>
	''' <remarks></remarks>
	Private Function RunModuleUpdate(ByVal vstrOptionValue As String, _
	  ByVal vstrDatabaseConnectionString As DatabaseConnectionStructure, _
	  ByVal vSqlScriptStructure As SqlScriptStructure, _
	  ByVal vintVersion As Integer, _
	  ByRef vclsCurrentSqlConnection As SqlCeConnection, _
	  ByRef vclsCurrentSqlTransaction As SqlCeTransaction) As Integer

		Dim lclsScriptRunner As New ScriptRunner2(mstrConnectionString)
		' Used for versions of 1 or less, receiving the same option value, script and transaction
		' as the preceding insert.
		Return lclsScriptRunner.ExecuteModuleUpdate(vstrOptionValue, vstrDatabaseConnectionString, vSqlScriptStructure, vintVersion, vclsCurrentSqlConnection, vclsCurrentSqlTransaction)

	End Function

	'''<summary>
	'''Run a deploy script
	'''</summary>
	''' <remarks></remarks>
	Private Function RunDeployScript(ByVal vstrOptionValue As String, _
	  ByVal vstrDatabaseConnectionString As DatabaseConnectionStructure, _
	  ByVal vSqlScriptStructure As SqlScriptStructure, _
	  ByVal vintVersion As Integer, _
	  ByRef vclsCurrentSqlConnection As SqlCeConnection, _
	  ByRef vclsCurrentSqlTransaction As SqlCeTransaction) As Integer

		Dim lclsScriptRunner As New ScriptRunner2(mstrConnectionString)
		' Used for versions above 1, with the same arguments as RunModuleUpdate, so only the
		' target method differs.
		Return lclsScriptRunner.ExecuteDeployScript(vstrOptionValue, vstrDatabaseConnectionString, vSqlScriptStructure, vintVersion, vclsCurrentSqlConnection, vclsCurrentSqlTransaction)

	End Function

	'''<summary>
	'''Write an error to the message log
	'''</summary>
	''' <remarks></remarks>
	Private Function LogError(ByVal vintConnectionKey As Integer, _
	  ByVal vstrMessageTypeCode As String, _
	  ByVal vstrGenericMessage As String, _
	  ByVal vstrModuleName As String, _
	  ByVal vstrModuleMethod As String, _
	  ByVal vstrErrorMessage As String, _
	  ByVal vstrStackTrace As String) As Integer

		' Copies each argument into a MessageLogStruct and inserts it through
		' MessageLogRepository2. Returns -1 if InsertMessage reports false and 0 otherwise. Every
		' caller ignores this result, and an exception raised here, inside a caller's Catch block,
		' propagates to that caller's caller.
		Dim lstrMessageLog As MessageLogStruct
		Dim lclsMessageLog As New MessageLogRepository2(mstrConnectionString)

		lstrMessageLog = New MessageLogStruct
		lstrMessageLog.DATABASE_CONNECTION_KEY = vintConnectionKey
		lstrMessageLog.MESSAGE_TYPE_CODE = vstrMessageTypeCode
		lstrMessageLog.GENERIC_MESSAGE = vstrGenericMessage
		lstrMessageLog.MODULE_NAME = vstrModuleName
		lstrMessageLog.MODULE_METHOD = vstrModuleMethod
		lstrMessageLog.ERROR_EXCEPTION_MESSAGE = vstrErrorMessage
		lstrMessageLog.ERROR_EXCEPTION_STACK_TRACE = vstrStackTrace

		' The insert uses its own repository instance on mstrConnectionString rather than the
		' caller's transaction.
		If Not lclsMessageLog.InsertMessage(lstrMessageLog) Then
			Return -1
		End If

		Return 0

	End Function

#End Region

End Class
