' Reads and writes repository definitions in a SQL Server Compact database whose path comes from
' one connection string held for the object's lifetime. Every SQL statement, column name and log
' text is built from StringResolver entries looked up by number, so no statement text appears in
' this class. Reads go through SqlCeDataAccess readers and scalars. Writes that need several
' statements go through a DatabaseWriter, which carries one connection and transaction across
' calls until CommitAndClose. Each public method returns 0 on success and -1 on failure, logging
' any caught exception through LogError instead of rethrowing it.
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports System.Text

''' <summary>
''' Apart from the connection string the class keeps no state, so each call creates its own
''' data-access objects, readers and parameter lists.
''' </summary>
Friend Class RepositoryStore
#Region " Private Members "
	''there can be 1 or more repositories but only one connection string to the CE database
	''that is why i am using a common connection string here for the CE database path
	Private _connectionString As String = ""
#End Region

#Region " Contructors "
	''' <summary>
	''' The string is stored as given; InitializeTable trims it before use, while the other methods
	''' pass it on unchanged.
	''' </summary>
	Friend Sub New(ByVal connectionString As String)
		Me._connectionString = connectionString
	End Sub
#End Region

	''' <summary>
	''' Fills the ByRef structure from the first row the query returns and gives 0; with no rows the
	''' caller receives a freshly constructed structure with default field values. On any exception
	''' the argument is left as passed in and -1 is returned.
	''' </summary>
	Friend Function LoadRepository(ByRef repository As RepositoryDefinitionStructure) As Int32
		Dim sql As System.Text.StringBuilder
		Dim arrayList As ArrayList
		Dim selectRepository As SqlCeDataAccess
		Dim repositoryDefinition As RepositoryDefinitionStructure
		Dim sqlCoreReader As SqlCeDataReader = Nothing

		sql = New StringBuilder
		arrayList = New ArrayList
		selectRepository = New SqlCeDataAccess
		repositoryDefinition = New RepositoryDefinitionStructure
		' The nine fragments are joined in this order to form one query, and the joined text is
		' trimmed before it runs.
		sql.Append(StringResolver.GetString(2228))
		sql.Append(StringResolver.GetString(2162))
		sql.Append(StringResolver.GetString(2841))
		sql.Append(StringResolver.GetString(2864))
		sql.Append(StringResolver.GetString(2273))
		sql.Append(StringResolver.GetString(2893))
		sql.Append(StringResolver.GetString(2136))
		sql.Append(StringResolver.GetString(4877))
		sql.Append(StringResolver.GetString(4328))
		Try
			sqlCoreReader = selectRepository.QueryReader(Me._connectionString, sql.ToString().Trim())
			While (sqlCoreReader.Read())
				' Column text is trimmed before conversion, so " 7 " becomes 7; text that is not
				' an integer makes Convert.ToInt32 throw, which goes to the Catch and returns -1.
				repositoryDefinition.KEY = Convert.ToInt32(sqlCoreReader(StringResolver.GetString(2066)).ToString().Trim())
				repositoryDefinition.REPOSITORY_NAME = sqlCoreReader(StringResolver.GetString(2097)).ToString().Trim()
				repositoryDefinition.REPOSITORY_DESCRIPTION = sqlCoreReader(StringResolver.GetString(2058)).ToString().Trim()
				repositoryDefinition.REPOSITORY_DIRECTORY_PATH = sqlCoreReader(StringResolver.GetString(2509)).ToString().Trim()
				repositoryDefinition.REPOSITORY_PASSWORD = sqlCoreReader(StringResolver.GetString(2085)).ToString().Trim()
				repositoryDefinition.REPOSITORY_CONNECTION_STRING = sqlCoreReader(StringResolver.GetString(2543)).ToString().Trim()
				' Only the first row is used; any further rows are ignored.
				Exit While
			End While
			repository = repositoryDefinition
		Catch ex As Exception
			' The fourth argument is what LogError records as moduleMethod; entries 17747 and 4110
			' are passed as the first and third arguments by every LogError call in the class.
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(4162), StringResolver.GetString(4110), StringResolver.GetString(4155), ex.Message, ex.StackTrace)
			Return -1
		Finally
			' The Finally closes and disposes the reader on both the success and failure paths;
			' the reader is Nothing here only if QueryReader threw or returned Nothing.
			If sqlCoreReader IsNot Nothing Then
				sqlCoreReader.Close()
				sqlCoreReader.Dispose()
			End If
		End Try
		Return 0
	End Function

	''' <summary>
	''' Returns every row of its query as TextPair items, with the first column in Primary and the
	''' second in Secondary, in reader order. The ByRef list is replaced only on success, and an
	''' empty result gives an empty list and 0.
	''' </summary>
	Friend Function LoadRepositories(ByRef repositoryDefinitions As ArrayList) As Int32
		Dim sql As System.Text.StringBuilder
		Dim definitionList As ArrayList
		Dim arrayList As ArrayList
		Dim dataAccess As SqlCeDataAccess
		Dim repositoryDefinition As TextPair
		Dim sqlCoreReader As SqlCeDataReader = Nothing
		Dim tableState As Int32

		sql = New StringBuilder
		definitionList = New ArrayList
		arrayList = New ArrayList
		dataAccess = New SqlCeDataAccess
		repositoryDefinition = New TextPair
		' VerifyTable runs first and may insert a seed row; if it fails, the select is never
		' attempted.
		tableState = Me.VerifyTable()
		If tableState < 0 Then
			Return -1
		End If
		sql.Append(StringResolver.GetString(4554))
		sql.Append(StringResolver.GetString(4595))
		sql.Append(StringResolver.GetString(4504))
		Try
			sqlCoreReader = dataAccess.QueryReader(Me._connectionString, sql.ToString().Trim())
			While (sqlCoreReader.Read())
				repositoryDefinition = New TextPair
				repositoryDefinition.Primary = sqlCoreReader(StringResolver.GetString(4481)).ToString().Trim()
				repositoryDefinition.Secondary = sqlCoreReader(StringResolver.GetString(4534)).ToString().Trim()
				arrayList.Add(repositoryDefinition)
			End While
			' Clone makes a shallow copy, so the caller gets a separate ArrayList that holds the
			' same TextPair items.
			repositoryDefinitions = CType(arrayList.Clone(), ArrayList)
			sqlCoreReader.Close()
			sqlCoreReader.Dispose()
		Catch exception As Exception
			' With no Finally block, the reader is closed here on the failure path and after the
			' loop on the success path.
			If sqlCoreReader IsNot Nothing Then
				sqlCoreReader.Close()
				sqlCoreReader.Dispose()
			End If
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(4516), StringResolver.GetString(4110), StringResolver.GetString(4448), exception.Message, exception.StackTrace)
			Return -1
		End Try
		Return 0
	End Function

	''' <summary>
	''' Runs two statements through one DatabaseWriter: a fixed statement with no parameters, then a
	''' ten-fragment statement with two NVarChar parameters. Only the final CommitAndClose commits
	''' the work, and a failure in either statement returns -1 without reaching it.
	''' </summary>
	Friend Function SaveRepository(ByVal repository As RepositoryDefinitionStructure) As Int32
		Dim sqlValue As System.Text.StringBuilder
		Dim arrayList As ArrayList
		Dim dataAccess As SqlCeDataAccess
		Dim sqlCeConnection As SqlCeConnection
		Dim sqlCeTransaction As SqlCeTransaction
		Dim databaseWriter As DatabaseWriter
		Dim sqlCeParameter As QueryParameter
		Dim sqlCeParameter2 As QueryParameter
		Dim recordsAffected As Int32 = 0
		Dim records As Int32 = 0

		sqlValue = New System.Text.StringBuilder
		arrayList = New ArrayList
		dataAccess = New SqlCeDataAccess
		sqlCeConnection = New SqlCeConnection
		sqlCeTransaction = Nothing
		' The same connection and transaction variables go to each ExecuteWithTransaction call and
		' then to CommitAndClose, so every step must keep using this pair.
		databaseWriter = New DatabaseWriter(Me._connectionString)
		sqlValue.Append(StringResolver.GetString(4403))
		sqlValue.Append(StringResolver.GetString(5850))
		Try
			' The parameter list is still empty here; it is filled only for the second statement.
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5863), StringResolver.GetString(4110), StringResolver.GetString(5794), exception.Message, exception.StackTrace)
			Return -1
		End Try

		' Setting Length to 0 empties the builder so it can be reused. The resulting text and
		' parameter names match the seed insert in InitializeTable, but here the first value comes
		' from entry 6141 instead of 31102.
		sqlValue.Length = 0
		sqlValue.Append(StringResolver.GetString(6090))
		sqlValue.Append(StringResolver.GetString(6030))
		sqlValue.Append(StringResolver.GetString(5632))
		sqlValue.Append(StringResolver.GetString(5666))
		sqlValue.Append(StringResolver.GetString(5672))
		sqlValue.Append(StringResolver.GetString(6120))
		sqlValue.Append(StringResolver.GetString(5962))
		sqlValue.Append(StringResolver.GetString(5740))
		sqlValue.Append(StringResolver.GetString(6016))
		sqlValue.Append(StringResolver.GetString(5756))

		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6041)
		sqlCeParameter.Size = 50
		sqlCeParameter.Value = StringResolver.GetString(6141)
		arrayList.Add(sqlCeParameter)

		sqlCeParameter2 = New QueryParameter
		sqlCeParameter2.DataType = SqlDbType.NVarChar
		sqlCeParameter2.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter2.Size = 200
		' KEY is sent as text, for example 12 becomes "12", in a parameter declared with size 200.
		sqlCeParameter2.Value = repository.KEY.ToString().Trim()
		arrayList.Add(sqlCeParameter2)

		Try
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5863), StringResolver.GetString(4110), StringResolver.GetString(5794), exception.Message, exception.StackTrace)
			Return -1
		End Try

		' A negative result from CommitAndClose is reported as -1; any other value counts as
		' success.
		records = databaseWriter.CommitAndClose(sqlCeConnection, sqlCeTransaction)
		If records < 0 Then
			Return -1
		End If
		Return 0
	End Function

	''' <summary>
	''' Runs four statements in one transaction. They share their first two fragments, differ in the
	''' third, and each takes one NVarChar(200) parameter under the same name: description,
	''' password, directory path and connection string, in that order. Each value is trimmed outside
	''' its Try, so an exception from Trim on a Nothing argument reaches the caller instead of the
	''' log.
	''' </summary>
	Friend Function CreateRepository(ByVal repositoryDescription As String, ByVal repositoryPassword As String, ByVal repositoryDirectoryPath As String, ByVal repositoryConnectionString As String) As Int32
		Dim sqlValue As System.Text.StringBuilder
		Dim arrayList As ArrayList
		Dim dataAccess As SqlCeDataAccess
		Dim sqlCeConnection As SqlCeConnection
		Dim sqlCeParameter As QueryParameter
		Dim sqlCeTransaction As SqlCeTransaction
		Dim databaseWriter As DatabaseWriter
		Dim recordsAffected As Int32
		Dim records As Int32 = 0

		recordsAffected = 0
		sqlValue = New System.Text.StringBuilder
		arrayList = New ArrayList
		dataAccess = New SqlCeDataAccess
		sqlCeConnection = New SqlCeConnection
		sqlCeTransaction = Nothing
		databaseWriter = New DatabaseWriter(Me._connectionString)

		sqlValue.Length = 0
		sqlValue.Append(StringResolver.GetString(6010))
		sqlValue.Append(StringResolver.GetString(5889))
		sqlValue.Append(StringResolver.GetString(5997))
		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter.Size = 200
		sqlCeParameter.Value = repositoryDescription.Trim()
		arrayList.Add(sqlCeParameter)
		Try
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5331), StringResolver.GetString(4110), StringResolver.GetString(5349), exception.Message, exception.StackTrace)
			Return -1
		End Try

		sqlValue.Length = 0
		sqlValue.Append(StringResolver.GetString(6010))
		sqlValue.Append(StringResolver.GetString(5889))
		sqlValue.Append(StringResolver.GetString(5306))
		' Clearing drops the previous statement's parameter so that each statement carries exactly
		' one.
		arrayList.Clear()
		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter.Size = 200
		sqlCeParameter.Value = repositoryPassword.Trim()
		arrayList.Add(sqlCeParameter)
		Try
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5205), StringResolver.GetString(4110), StringResolver.GetString(5349), exception.Message, exception.StackTrace)
			Return -1
		End Try

		sqlValue.Length = 0
		sqlValue.Append(StringResolver.GetString(6010))
		sqlValue.Append(StringResolver.GetString(5889))
		sqlValue.Append(StringResolver.GetString(5151))
		arrayList.Clear()
		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter.Size = 200
		sqlCeParameter.Value = repositoryDirectoryPath.Trim()
		arrayList.Add(sqlCeParameter)
		Try
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5588), StringResolver.GetString(4110), StringResolver.GetString(5349), exception.Message, exception.StackTrace)
			Return -1
		End Try

		sqlValue.Length = 0
		sqlValue.Append(StringResolver.GetString(6010))
		sqlValue.Append(StringResolver.GetString(5889))
		sqlValue.Append(StringResolver.GetString(5521))
		arrayList.Clear()
		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter.Size = 200
		sqlCeParameter.Value = repositoryConnectionString.Trim()
		arrayList.Add(sqlCeParameter)
		Try
			recordsAffected = databaseWriter.ExecuteWithTransaction(sqlValue.ToString(), arrayList, sqlCeConnection, sqlCeTransaction)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5449), StringResolver.GetString(4110), StringResolver.GetString(5349), exception.Message, exception.StackTrace)
			Return -1
		End Try

		' The transaction is committed only after all four statements succeed; any earlier -1
		' return skips this call.
		records = databaseWriter.CommitAndClose(sqlCeConnection, sqlCeTransaction)
		If records < 0 Then
			Return -1
		End If
		Return 0
	End Function

	''' <summary>
	''' Runs the same two fragments as SaveRepository's first statement, but directly through
	''' SqlCeDataAccess, with no parameters and outside any transaction. The affected-row count is
	''' not examined, so only an exception produces -1.
	''' </summary>
	Friend Function ExecuteUpdate() As Int32
		Dim sql As System.Text.StringBuilder
		Dim dataAccess As SqlCeDataAccess
		Dim recordsAffected As Int32 = 0

		sql = New StringBuilder
		dataAccess = New SqlCeDataAccess
		sql.Append(StringResolver.GetString(4403))
		sql.Append(StringResolver.GetString(5850))
		Try
			recordsAffected = dataAccess.ExecuteWithParameters(Me._connectionString, sql.ToString(), Nothing)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(5386), StringResolver.GetString(4110), StringResolver.GetString(6872), exception.Message, exception.StackTrace)
			Return -1
		End Try
		Return 0
	End Function

	''' <summary>
	''' Wraps InitializeTable, turning any negative result into -1 and everything else into 0.
	''' </summary>
	Friend Function VerifyTable() As Int32
		If Me.InitializeTable() < 0 Then
			Return -1
		End If
		Return 0
	End Function

	''' <summary>
	''' Counts rows with a scalar query and inserts one row with two fixed parameter values only
	''' when the count is zero. A non-zero count, say 3, returns 0 at once without writing.
	''' </summary>
	Private Function InitializeTable() As Int32
		Dim result As Int32
		Dim objects As Object
		Dim countSql As System.Text.StringBuilder
		Dim sql As System.Text.StringBuilder
		Dim sqlCeParameters As ArrayList
		Dim dataAccess As SqlCeDataAccess
		Dim sqlCeParameter As QueryParameter
		Dim sqlCeParameter2 As QueryParameter
		Dim records As Int32 = 0

		result = 0
		objects = Nothing
		countSql = New StringBuilder
		sql = New StringBuilder
		sqlCeParameters = New ArrayList
		dataAccess = New SqlCeDataAccess
		countSql.Append(StringResolver.GetString(6909))
		countSql.Append(StringResolver.GetString(4504))
		countSql.Append(StringResolver.GetString(6893))
		Try
			' If the scalar comes back as Nothing, ToString throws; that case and a non-numeric
			' result both go to the Catch and give -1.
			objects = dataAccess.QueryScalarWithParameters(Me._connectionString.Trim(), countSql.ToString().Trim(), Nothing)
			records = Convert.ToInt32(objects.ToString().Trim())
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(6827), StringResolver.GetString(4110), StringResolver.GetString(6769), exception.Message, exception.StackTrace)
			Return -1
		End Try
		If records <> 0 Then
			Return 0
		End If

		sql.Length = 0
		sql.Append(StringResolver.GetString(6090))
		sql.Append(StringResolver.GetString(6030))
		sql.Append(StringResolver.GetString(5632))
		sql.Append(StringResolver.GetString(5666))
		sql.Append(StringResolver.GetString(5672))
		sql.Append(StringResolver.GetString(6120))
		sql.Append(StringResolver.GetString(5962))
		sql.Append(StringResolver.GetString(5740))
		sql.Append(StringResolver.GetString(6016))
		sql.Append(StringResolver.GetString(5756))

		' Parameter names and sizes mirror SaveRepository's second statement, which is built from
		' the same SQL fragments.
		sqlCeParameter = New QueryParameter
		sqlCeParameter.DataType = SqlDbType.NVarChar
		sqlCeParameter.ParameterName = StringResolver.GetString(6041)
		sqlCeParameter.Size = 50
		sqlCeParameter.Value = StringResolver.GetString(31102)
		sqlCeParameters.Add(sqlCeParameter)

		sqlCeParameter2 = New QueryParameter
		sqlCeParameter2.DataType = SqlDbType.NVarChar
		sqlCeParameter2.ParameterName = StringResolver.GetString(6052)
		sqlCeParameter2.Size = 200
		sqlCeParameter2.Value = StringResolver.GetString(29644)
		sqlCeParameters.Add(sqlCeParameter2)

		Try
			' The returned row count is stored but not checked; only an exception yields -1.
			result = dataAccess.ExecuteWithParameters(Me._connectionString.Trim(), sql.ToString(), sqlCeParameters)
		Catch exception As Exception
			Call Me.LogError(StringResolver.GetString(17747), StringResolver.GetString(6666), StringResolver.GetString(4110), StringResolver.GetString(6769), exception.Message, exception.StackTrace)
			Return -1
		End Try
		Return 0
	End Function

	''' <summary>
	''' Copies its six arguments into a log structure and writes it through a MessageLogRepository
	''' on the same connection string, returning 0 when InsertLogEntry reports True and -1
	''' otherwise. Every caller in the class discards this result, so a failed log write never
	''' changes the calling method's own return value.
	''' </summary>
	Private Function LogError(ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal errorExceptionMessage As String, ByVal errorExceptionStackTrace As String) As Int32
		Dim messageLogStruct As MessageLog.MessageLogStruct
		Dim messageLog As MessageLogRepository = New MessageLogRepository(Me._connectionString)

		messageLogStruct = New MessageLog.MessageLogStruct
		messageLogStruct.MESSAGE_TYPE_CODE = messageTypeCode
		messageLogStruct.GENERIC_MESSAGE = genericMessage
		messageLogStruct.MODULE_NAME = moduleName
		messageLogStruct.MODULE_METHOD = moduleMethod
		messageLogStruct.ERROR_EXCEPTION_MESSAGE = errorExceptionMessage
		messageLogStruct.ERROR_EXCEPTION_STACK_TRACE = errorExceptionStackTrace
		If messageLog.InsertLogEntry(messageLogStruct) Then
			Return 0
		End If
		Return -1
	End Function

End Class
