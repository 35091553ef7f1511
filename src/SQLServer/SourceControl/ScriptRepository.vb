' Stores versioned SQL scripts in a SQL Server Compact database, located by the application path
' given to the constructor, and drives their application to a target database. Read methods build
' a statement from resolved text fragments, bind typed parameters and run it through
' SqlCeDataAccess. Write methods go through DatabaseWriter on a connection and transaction that
' the caller supplies, so committing or rolling back stays with the caller. ApplyScripts works
' through a list of scripts: for each one it fetches a version number, stores the script, and then
' runs either a deploy script or a module update through ScriptRunner2. It stops at the first
' failure. Exceptions caught here are written to the message log, and the method then returns -1
' instead of rethrowing.
Imports System.Data.SqlServerCe

Namespace SQLServer.SourceControl

	Friend Class ScriptRepository

		#Region " Private Value(s) "

		''' <summary>
		''' Read once in the constructor and passed unchanged to every ScriptRunner2 call, so later
		''' changes to the settings are not seen by an existing instance.
		''' </summary>
		Private mstrOptionValue As String = ""
		''' <summary>
		''' Passed to every data access, writer, runner and message log object this class creates,
		''' so all of them work against the same store.
		''' </summary>
		Private mstrApplicationPath As String = ""

		#End Region

		#Region " Constructor(s) "

		Friend Sub New(ByVal pstrApplicationPath As String)

			Dim lclsSettings As SettingsStore

			'*	Read the configured option value
			lclsSettings = New SettingsStore
			' CStr converts the stored option to text; the settings store is consulted only here,
			' not on each call.
			mstrOptionValue = CStr(lclsSettings.Options(StringResolver.GetString(30958)))
			mstrApplicationPath = pstrApplicationPath

		End Sub

		#End Region

		#Region " Friend Method(s) "

		''' <summary>
		''' Returns 0 and sets pdteLastUpdateDate when the scalar query yields a value, returns -2
		''' when it yields nothing, and returns -1 after logging when an exception occurs. On -2 and
		''' -1 the ByRef date is left exactly as the caller passed it.
		''' </summary>
		Friend Function GetLastUpdateDate(ByVal pintDatabaseKey As Integer, ByVal pstrModuleName As String, ByRef pdteLastUpdateDate As DateTime) As Integer

			Dim lintReturnValue As Integer
			Dim larParameters As ArrayList
			Dim lstrSQLStatement As System.Text.StringBuilder
			Dim lclsDataAccess As SqlCeDataAccess
			Dim lprmDatabaseKey As QueryParameter
			Dim lprmModuleName As QueryParameter
			Dim lobjLastUpdateDate As Object = Nothing

			' Fragments are appended with no separator added between them, so each fragment must
			' carry its own spacing; ToString.Trim removes only leading and trailing whitespace
			' before the statement is run.
			lstrSQLStatement = New System.Text.StringBuilder
			larParameters = New ArrayList
			lclsDataAccess = New SqlCeDataAccess

			'*	Define the SQL Statement
			lstrSQLStatement.Append(StringResolver.GetString(50344))
			lstrSQLStatement.Append(StringResolver.GetString(51043))
			lstrSQLStatement.Append(StringResolver.GetString(50994))
			lstrSQLStatement.Append(StringResolver.GetString(50421))

			'*	Define the Database key parameter
			lprmDatabaseKey = New QueryParameter
			lprmDatabaseKey.DataType = SqlDbType.Int
			lprmDatabaseKey.ParameterName = StringResolver.GetString(6978)
			' Bound as a typed parameter rather than concatenated into the statement text.
			lprmDatabaseKey.Value = pintDatabaseKey
			larParameters.Add(lprmDatabaseKey)

			'*	Define the Module name parameter
			lprmModuleName = New QueryParameter
			lprmModuleName.DataType = SqlDbType.NVarChar
			lprmModuleName.ParameterName = StringResolver.GetString(51013)
			lprmModuleName.Size = 200
			lprmModuleName.Value = pstrModuleName
			larParameters.Add(lprmModuleName)

			Try

				'*	Get the last update date
				lobjLastUpdateDate = lclsDataAccess.QueryScalarWithParameters(mstrApplicationPath, lstrSQLStatement.ToString.Trim, larParameters)
				' A missing row (Nothing) and a row holding a null value (DBNull) both fall
				' through to -2. A value that Convert.ToDateTime cannot convert throws and ends in
				' the catch block, which returns -1 instead.
				If lobjLastUpdateDate IsNot Nothing AndAlso Not lobjLastUpdateDate.Equals(DBNull.Value) Then
					pdteLastUpdateDate = Convert.ToDateTime(lobjLastUpdateDate)
					Return 0
				End If

				'*	No date was found
				lintReturnValue = -2

			Catch ex As Exception

				'*	Log Error
				LogModuleError(pintDatabaseKey, _
					StringResolver.GetString(17747), _
					StringResolver.GetString(50289), _
					StringResolver.GetString(50226), _
					StringResolver.GetString(50649), _
					ex.Message, _
					ex.StackTrace)

				lintReturnValue = -1

			End Try

			Return lintReturnValue

		End Function

		''' <summary>
		''' Appends to the caller's list without clearing it, so repeated calls accumulate entries.
		''' Returns the number of rows added by this call, where 0 means none matched, or -1 on
		''' error. Rows added before an error stay in the list, so a -1 result can still leave a
		''' partly filled list. A Nothing list fails on the first Add inside the Try block and
		''' therefore also gives -1.
		''' </summary>
		Friend Function LoadScriptList(ByVal pblnExtendedSelection As Boolean, ByVal pintDatabaseKey As Integer, ByRef parScripts As ArrayList) As Integer

			Dim lintReturnValue As Integer
			Dim larParameters As ArrayList
			Dim lstrSQLStatement As System.Text.StringBuilder
			Dim lclsDataAccess As SqlCeDataAccess
			' Starts as Nothing so the catch block can tell whether the reader was ever opened
			' before it closes the reader.
			Dim lrdrScripts As SqlCeDataReader = Nothing
			Dim lprmDatabaseKey As QueryParameter
			Dim lstrucScript As Structures.SMO.SqlScriptStructure
			Dim lintRecordCount As Integer = 0

			lstrSQLStatement = New System.Text.StringBuilder
			larParameters = New ArrayList
			lclsDataAccess = New SqlCeDataAccess

			'*	Define the SQL Statement
			If pblnExtendedSelection Then

				' The extended form shares its first four fragments with the basic form, then
				' builds a longer statement from a different set of fragments.
				lstrSQLStatement.Append(StringResolver.GetString(50665))
				lstrSQLStatement.Append(StringResolver.GetString(52010))
				lstrSQLStatement.Append(StringResolver.GetString(51407))
				lstrSQLStatement.Append(StringResolver.GetString(50598))
				lstrSQLStatement.Append(StringResolver.GetString(50588))
				lstrSQLStatement.Append(StringResolver.GetString(50994))
				lstrSQLStatement.Append(StringResolver.GetString(52051))
				lstrSQLStatement.Append(StringResolver.GetString(6585))
				lstrSQLStatement.Append(StringResolver.GetString(51888))
				lstrSQLStatement.Append(StringResolver.GetString(51357))
				lstrSQLStatement.Append(StringResolver.GetString(50484))
				lstrSQLStatement.Append(StringResolver.GetString(51207))
				lstrSQLStatement.Append(StringResolver.GetString(7970))
				lstrSQLStatement.Append(StringResolver.GetString(51733))
				lstrSQLStatement.Append(StringResolver.GetString(52100))
				lstrSQLStatement.Append(StringResolver.GetString(51327))
				lstrSQLStatement.Append(StringResolver.GetString(52222))
				lstrSQLStatement.Append(StringResolver.GetString(51995))
				lstrSQLStatement.Append(StringResolver.GetString(51762))
				lstrSQLStatement.Append(StringResolver.GetString(50538))

			Else

				' The basic form reuses the fragment that GetLastUpdateDate and LoadScriptText
				' place in the same position.
				lstrSQLStatement.Append(StringResolver.GetString(50665))
				lstrSQLStatement.Append(StringResolver.GetString(52010))
				lstrSQLStatement.Append(StringResolver.GetString(51407))
				lstrSQLStatement.Append(StringResolver.GetString(50598))
				lstrSQLStatement.Append(StringResolver.GetString(51043))
				lstrSQLStatement.Append(StringResolver.GetString(50994))
				lstrSQLStatement.Append(StringResolver.GetString(51995))
				lstrSQLStatement.Append(StringResolver.GetString(51593))

			End If

			'*	Define the Database key parameter
			lprmDatabaseKey = New QueryParameter
			lprmDatabaseKey.DataType = SqlDbType.Int
			lprmDatabaseKey.ParameterName = StringResolver.GetString(6978)
			lprmDatabaseKey.Value = pintDatabaseKey
			larParameters.Add(lprmDatabaseKey)

			Try

				'*	Open the Result set
				lrdrScripts = lclsDataAccess.QueryReaderWithParameters(mstrApplicationPath, lstrSQLStatement.ToString.Trim, larParameters)

				'*	Loop through the result set
				While lrdrScripts.Read

					lstrucScript = New Structures.SMO.SqlScriptStructure

					'*	Parse the script record fields
					lstrucScript.RECORD_KEY = Convert.ToInt32(lrdrScripts(StringResolver.GetString(51540)).ToString.Trim)
					lstrucScript.SQL_MODULE_NAME = lrdrScripts(StringResolver.GetString(51523)).ToString.Trim
					lstrucScript.SQL_VERSION_NO = CInt(lrdrScripts(StringResolver.GetString(51564)).ToString.Trim)
					lstrucScript.SQL_CREATION_DATE = CDate(lrdrScripts(StringResolver.GetString(51514)).ToString.Trim)

					'*	Add the script to the structure array
					parScripts.Add(lstrucScript)

					'*	Increment the count
					lintRecordCount += 1

				End While

				' The success path closes the reader here; the catch block does the same when an
				' exception interrupts the loop.
				lrdrScripts.Close()
				lrdrScripts.Dispose()

				lintReturnValue = lintRecordCount

			Catch ex As Exception

				'*	Close the result set if it was opened
				If lrdrScripts IsNot Nothing Then
					lrdrScripts.Close()
					lrdrScripts.Dispose()
				End If

				'*	Log Error
				LogModuleError(pintDatabaseKey, _
					StringResolver.GetString(17747), _
					StringResolver.GetString(52951), _
					StringResolver.GetString(50226), _
					StringResolver.GetString(52883), _
					ex.Message, _
					ex.StackTrace)

				lintReturnValue = -1

			End Try

			Return lintReturnValue

		End Function

		''' <summary>
		''' Looks up the script by the RECORD_KEY already set on pstrucScript. It writes SQL_SCRIPT
		''' back through the ByRef structure and returns 0, or returns -1 after logging an error.
		''' </summary>
		Friend Function LoadScriptText(ByVal pintDatabaseKey As Integer, ByRef pstrucScript As Structures.SMO.SqlScriptStructure) As Integer

			Dim lintReturnValue As Integer
			Dim larParameters As ArrayList
			Dim lstrSQLStatement As System.Text.StringBuilder
			Dim lclsDataAccess As SqlCeDataAccess
			Dim lprmDatabaseKey As QueryParameter
			Dim lprmScriptKey As QueryParameter
			Dim lrdrScript As SqlCeDataReader = Nothing
			Dim lstrScriptText As String = ""

			lstrSQLStatement = New System.Text.StringBuilder
			larParameters = New ArrayList
			lclsDataAccess = New SqlCeDataAccess

			'*	Define the SQL Statement
			lstrSQLStatement.Append(StringResolver.GetString(52804))
			lstrSQLStatement.Append(StringResolver.GetString(51043))
			lstrSQLStatement.Append(StringResolver.GetString(50994))
			lstrSQLStatement.Append(StringResolver.GetString(52898))

			'*	Define the Database key parameter
			lprmDatabaseKey = New QueryParameter
			lprmDatabaseKey.DataType = SqlDbType.Int
			lprmDatabaseKey.ParameterName = StringResolver.GetString(6978)
			lprmDatabaseKey.Value = pintDatabaseKey
			larParameters.Add(lprmDatabaseKey)

			'*	Define the Script key parameter
			lprmScriptKey = New QueryParameter
			lprmScriptKey.DataType = SqlDbType.Int
			lprmScriptKey.ParameterName = StringResolver.GetString(2181)
			lprmScriptKey.Value = pstrucScript.RECORD_KEY
			larParameters.Add(lprmScriptKey)

			Try

				'*	Open the Result set
				lrdrScript = lclsDataAccess.QueryReaderWithParameters(mstrApplicationPath, lstrSQLStatement.ToString.Trim, larParameters)

				'*	Read the script text
				While lrdrScript.Read
					lstrScriptText = lrdrScript(StringResolver.GetString(52766)).ToString.Trim
					' Only the first row is used; any further rows are ignored.
					Exit While
				End While

				' Assigned even when no row was read, in which case SQL_SCRIPT becomes the empty
				' string the variable started with.
				pstrucScript.SQL_SCRIPT = lstrScriptText

				lrdrScript.Close()
				lrdrScript.Dispose()

				Return 0

			Catch ex As Exception
				If lrdrScript IsNot Nothing Then
					lrdrScript.Close()
					lrdrScript.Dispose()
				End If

				'*	Log Error
				LogModuleError(pintDatabaseKey, _
					StringResolver.GetString(17747), _
					StringResolver.GetString(52793), _
					StringResolver.GetString(50226), _
					StringResolver.GetString(53242), _
					ex.Message, _
					ex.StackTrace)

				lintReturnValue = -1

			End Try

			Return lintReturnValue

		End Function

		''' <summary>
		''' Runs every step on the caller's connection and transaction and never commits or rolls
		''' back itself. When it returns -1, earlier writes made in this call are still pending in
		''' that transaction for the caller to handle. For example, three scripts that all succeed
		''' return 3, while a failure on the second returns -1.
		''' </summary>
		Friend Function ApplyScripts( _
			ByVal parScripts As ArrayList, _
			ByVal pODBC As Structures.DatabaseConnectionStructure, _
			ByRef pcnnConnection As SqlCeConnection, _
			ByRef ptrnTransaction As SqlCeTransaction) As Integer

			Dim lprmDatabaseKey As QueryParameter
			Dim lprmScriptName As QueryParameter
			Dim lprmModuleName As QueryParameter
			Dim lprmCreationDate As QueryParameter
			Dim lprmVersionNo As QueryParameter
			Dim lprmScript As QueryParameter
			Dim lintVersionNo As Integer = 0
			Dim lintExecuteResult As Integer = 0
			Dim lintScriptCount As Integer = 0
			Dim lstrSQLStatement As New System.Text.StringBuilder
			Dim larParameters As New ArrayList
			Dim lclsDataAccess As New SqlCeDataAccess
			Dim lclsDatabaseWriter As New DatabaseWriter(mstrApplicationPath)

			' Each element is cast to SqlScriptStructure by the loop itself, outside any Try
			' block, so an element of another type raises an exception to the caller instead of
			' returning -1.
			For Each lstrucScript As Structures.SMO.SqlScriptStructure In parScripts

				'*	Get the version number for the script
				If GetScriptVersionNumber(mstrOptionValue, pODBC, lstrucScript, lintVersionNo) < 0 Then
					Return -1
				End If

				'*	Define the SQL Statement
				lstrSQLStatement.Clear()
				' The builder and, just below, the parameter list are reused for every script and
				' cleared first. Without the clearing, each pass would append a second copy of the
				' statement and its parameters.
				lstrSQLStatement.Append(StringResolver.GetString(53015))
				lstrSQLStatement.Append(StringResolver.GetString(3098))
				lstrSQLStatement.Append(StringResolver.GetString(53024))
				lstrSQLStatement.Append(StringResolver.GetString(52348))
				lstrSQLStatement.Append(StringResolver.GetString(52250))
				lstrSQLStatement.Append(StringResolver.GetString(52286))
				lstrSQLStatement.Append(StringResolver.GetString(53165))
				lstrSQLStatement.Append(StringResolver.GetString(53106))
				lstrSQLStatement.Append(StringResolver.GetString(3976))
				lstrSQLStatement.Append(StringResolver.GetString(3282))
				lstrSQLStatement.Append(StringResolver.GetString(3310))
				lstrSQLStatement.Append(StringResolver.GetString(9051))
				lstrSQLStatement.Append(StringResolver.GetString(8998))
				lstrSQLStatement.Append(StringResolver.GetString(52474))
				lstrSQLStatement.Append(StringResolver.GetString(52383))
				lstrSQLStatement.Append(StringResolver.GetString(52674))
				lstrSQLStatement.Append(StringResolver.GetString(52624))
				lstrSQLStatement.Append(StringResolver.GetString(9000))

				'*	Define the parameters
				larParameters.Clear()

				lprmDatabaseKey = New QueryParameter
				lprmDatabaseKey.DataType = SqlDbType.Int
				lprmDatabaseKey.ParameterName = StringResolver.GetString(6978)
				' The database key comes from the connection structure, not from the script, so
				' all scripts in the list are recorded against one database.
				lprmDatabaseKey.Value = pODBC.KEY
				larParameters.Add(lprmDatabaseKey)

				lprmScriptName = New QueryParameter
				lprmScriptName.DataType = SqlDbType.NVarChar
				lprmScriptName.ParameterName = StringResolver.GetString(8832)
				lprmScriptName.Size = 200
				lprmScriptName.Value = lstrucScript.SQL_MODULE_NAME
				larParameters.Add(lprmScriptName)

				lprmModuleName = New QueryParameter
				lprmModuleName.DataType = SqlDbType.NVarChar
				lprmModuleName.ParameterName = StringResolver.GetString(51013)
				lprmModuleName.Size = 200
				lprmModuleName.Value = lstrucScript.SQL_MODULE_NAME
				larParameters.Add(lprmModuleName)

				lprmCreationDate = New QueryParameter
				lprmCreationDate.DataType = SqlDbType.DateTime
				lprmCreationDate.ParameterName = StringResolver.GetString(52385)
				' The stored creation date is the local time at the moment of storing, not the
				' script's own SQL_CREATION_DATE.
				lprmCreationDate.Value = DateTime.Now
				larParameters.Add(lprmCreationDate)

				lprmVersionNo = New QueryParameter
				lprmVersionNo.DataType = SqlDbType.Int
				lprmVersionNo.ParameterName = StringResolver.GetString(53130)
				' This is the number filled in by GetScriptVersionNumber for this script earlier
				' in the same pass.
				lprmVersionNo.Value = lintVersionNo
				larParameters.Add(lprmVersionNo)

				lprmScript = New QueryParameter
				' NText is given no Size, unlike the NVarChar parameters above, which are set to
				' 200.
				lprmScript.DataType = SqlDbType.NText
				lprmScript.ParameterName = StringResolver.GetString(52650)
				lprmScript.Value = lstrucScript.SQL_SCRIPT
				larParameters.Add(lprmScript)

				Try

					'*	Store the script
					lintScriptCount += 1
					' The counter is increased before the write. The result of the write is not
					' checked; only an exception counts as a failure here.
					lintExecuteResult = lclsDatabaseWriter.ExecuteWithTransaction(lstrSQLStatement.ToString, larParameters, pcnnConnection, ptrnTransaction)

				Catch ex As Exception

					'*	Log Error
					LogModuleError(pODBC.KEY, _
						StringResolver.GetString(17747), _
						StringResolver.GetString(52566), _
						StringResolver.GetString(50226), _
						StringResolver.GetString(52502), _
						ex.Message, _
						ex.StackTrace)

					Return -1

				End Try

				'*	Run the script against the target database
				If lintVersionNo > 1 Then

					' The script is stored first and then run in the same transaction. A version
					' number above 1 takes the deploy path, so 3 goes to RunDeployScript, while 1
					' or less goes to RunModuleUpdate. A negative result from either ends the loop
					' with -1.
					If RunDeployScript(mstrOptionValue, pODBC, lstrucScript, lintVersionNo, pcnnConnection, ptrnTransaction) < 0 Then
						Return -1
					End If

				Else

					If RunModuleUpdate(mstrOptionValue, pODBC, lstrucScript, lintVersionNo, pcnnConnection, ptrnTransaction) < 0 Then
						Return -1
					End If

				End If

			Next

			' Equals the number of scripts in the list, because every failure above returns early.
			Return lintScriptCount

		End Function

		''' <summary>
		''' Returns whatever ExecuteWithTransaction returns, unchanged, or -1 after logging when it
		''' throws. Like ApplyScripts, it uses the caller's transaction and leaves committing to the
		''' caller.
		''' </summary>
		Friend Function RegisterDatabaseVersion(ByVal pintDatabaseKey As Integer, ByRef pcnnConnection As SqlCeConnection, ByRef ptrnTransaction As SqlCeTransaction) As Integer

			Dim lintReturnValue As Integer
			Dim lstrSQLStatement As System.Text.StringBuilder
			Dim larParameters As ArrayList
			Dim lprmDatabaseKey As QueryParameter
			Dim lclsDatabaseWriter As DatabaseWriter
			Dim lclsDataAccess As SqlCeDataAccess
			Dim lintResult As Integer = 0

			lstrSQLStatement = New System.Text.StringBuilder
			larParameters = New ArrayList
			lclsDataAccess = New SqlCeDataAccess
			lclsDatabaseWriter = New DatabaseWriter(mstrApplicationPath)

			'*	Define the SQL Statement
			lstrSQLStatement.Append(StringResolver.GetString(52517))
			lstrSQLStatement.Append(StringResolver.GetString(50994))

			'*	Define the Database key parameter
			lprmDatabaseKey = New QueryParameter
			lprmDatabaseKey.DataType = SqlDbType.Int
			lprmDatabaseKey.ParameterName = StringResolver.GetString(6978)
			lprmDatabaseKey.Value = pintDatabaseKey
			larParameters.Add(lprmDatabaseKey)

			Try

				' Unlike the read methods, this statement is executed through DatabaseWriter so
				' that it joins the caller's open transaction.
				lintResult = lclsDatabaseWriter.ExecuteWithTransaction(lstrSQLStatement.ToString.Trim, larParameters, pcnnConnection, ptrnTransaction)
				lintReturnValue = lintResult

			Catch ex As Exception

				'*	Log Error
				LogModuleError(pintDatabaseKey, _
					StringResolver.GetString(17747), _
					StringResolver.GetString(54006), _
					StringResolver.GetString(50226), _
					StringResolver.GetString(53942), _
					ex.Message, _
					ex.StackTrace)

				lintReturnValue = -1

			End Try

			Return lintReturnValue

		End Function

		#End Region

		#Region " Private Function(s) "

		''' <summary>
		''' Creates a new ScriptRunner2 for each call and passes its result straight through.
		''' ApplyScripts treats any negative value as failure and otherwise uses the number written
		''' to pintVersionNo.
		''' </summary>
		Private Function GetScriptVersionNumber( _
			ByVal pstrOptionValue As String, _
			ByVal pODBC As Structures.DatabaseConnectionStructure, _
			ByVal pstrucScript As Structures.SMO.SqlScriptStructure, _
			ByRef pintVersionNo As Integer) As Integer

			Dim lclsScriptRunner As New ScriptRunner2(mstrApplicationPath)

			Return lclsScriptRunner.GetNextVersionNumber(pstrOptionValue, pODBC, pstrucScript, pintVersionNo)

		End Function

		''' <summary>
		''' Thin wrapper that hands the caller's connection and transaction to ScriptRunner2, so the
		''' module update belongs to the same unit of work as the stored script.
		''' </summary>
		Private Function RunModuleUpdate( _
			ByVal pstrOptionValue As String, _
			ByVal pODBC As Structures.DatabaseConnectionStructure, _
			ByVal pstrucScript As Structures.SMO.SqlScriptStructure, _
			ByVal pintVersionNo As Integer, _
			ByRef pcnnConnection As SqlCeConnection, _
			ByRef ptrnTransaction As SqlCeTransaction) As Integer

			Dim lclsScriptRunner As New ScriptRunner2(mstrApplicationPath)

			Return lclsScriptRunner.ExecuteModuleUpdate(pstrOptionValue, pODBC, pstrucScript, pintVersionNo, pcnnConnection, ptrnTransaction)

		End Function

		''' <summary>
		''' Same pattern as RunModuleUpdate, but calls ExecuteDeployScript, which ApplyScripts
		''' chooses for version numbers above 1.
		''' </summary>
		Private Function RunDeployScript( _
			ByVal pstrOptionValue As String, _
			ByVal pODBC As Structures.DatabaseConnectionStructure, _
			ByVal pstrucScript As Structures.SMO.SqlScriptStructure, _
			ByVal pintVersionNo As Integer, _
			ByRef pcnnConnection As SqlCeConnection, _
			ByRef ptrnTransaction As SqlCeTransaction) As Integer

			Dim lclsScriptRunner As New ScriptRunner2(mstrApplicationPath)

			Return lclsScriptRunner.ExecuteDeployScript(pstrOptionValue, pODBC, pstrucScript, pintVersionNo, pcnnConnection, ptrnTransaction)

		End Function

		''' <summary>
		''' Fills one message record from the arguments and inserts it, returning 0 on success or -1
		''' when InsertMessage reports failure. Every caller in this class ignores that result, so a
		''' failed log write never changes the caller's own return value. Each caller passes the
		''' same resolved strings for the type code and module name, and its own strings for the
		''' generic message and method.
		''' </summary>
		Private Function LogModuleError( _
			ByVal pintDatabaseKey As Integer, _
			ByVal pstrMessageTypeCode As String, _
			ByVal pstrGenericMessage As String, _
			ByVal pstrModuleName As String, _
			ByVal pstrModuleMethod As String, _
			ByVal pstrErrorMessage As String, _
			ByVal pstrStackTrace As String) As Integer

			Dim lstrucMessage As Structures.MessageLog.MessageLogStruct
			Dim lclsMessageLog As New MessageLogRepository2(mstrApplicationPath)

			'*	Fill the message record
			lstrucMessage = New Structures.MessageLog.MessageLogStruct
			lstrucMessage.DATABASE_CONNECTION_KEY = pintDatabaseKey
			lstrucMessage.MESSAGE_TYPE_CODE = pstrMessageTypeCode
			lstrucMessage.GENERIC_MESSAGE = pstrGenericMessage
			lstrucMessage.MODULE_NAME = pstrModuleName
			lstrucMessage.MODULE_METHOD = pstrModuleMethod
			lstrucMessage.ERROR_EXCEPTION_MESSAGE = pstrErrorMessage
			lstrucMessage.ERROR_EXCEPTION_STACK_TRACE = pstrStackTrace

			'*	Write the message to the log
			If Not lclsMessageLog.InsertMessage(lstrucMessage) Then
				Return -1
			End If

			Return 0

		End Function

		#End Region

	End Class

End Namespace
