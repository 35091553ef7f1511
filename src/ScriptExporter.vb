' Counts and scripts the DML triggers of one SQL Server database whose definitions have changed
' since a stored timestamp, using SMO to read the triggers and a passive store for those
' timestamps. Both public-facing functions follow the same path: test the connection, open an SMO
' Server with Windows or SQL login, walk the non-system tables and their non-system triggers, then
' ask GetDateLastModified for each trigger's recorded date. The passive connection string given to
' the constructor is shared by the connection tester, the timestamp lookup and the error logger.
' Errors are logged through LogMessage and reported as -1.
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports Microsoft.SqlServer.Management.Smo

Friend Class ScriptExporter

	''' <summary>
	''' Connection string to the passive store. Every helper built in this class reads it, so it
	''' must be set through the constructor before any call.
	''' </summary>
	Private SC_PASSIVE_CONNECTION_STRING As String = ""

	''' <summary>
	'''		Constructor for the class
	''' </summary>
	''' <param name="strPassiveConnectionString">String: Holds the connection string to the passive server that will hold all the data of the application</param>
	Public Sub New(strPassiveConnectionString As String)

		SC_PASSIVE_CONNECTION_STRING = strPassiveConnectionString

	End Sub

	''' <summary>
	''' Returns how many triggers would be exported, and also writes that count to refActionCounter.
	''' For example, three triggers where one has no stored date (-2), one was altered after its
	''' stored date and one was not, give 2.
	''' </summary>
	Friend Function CountModifiedTriggers(DatabaseConnectionStructure As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef refActionCounter As Int32) As Int32

		Dim intFuncResult As Integer = 0
		Dim SQL_SERVER_INSTANCE_CONNECTION_STRING As String = ""
		Dim WINDOWS_AUTHENTICATION As Char
		Dim KEY As Int32 = 0
		Dim SERVER_OBJECT As Server
		Dim TABLE_OBJECT As Table
		Dim TRIGGER_OBJECT As Trigger
		Dim TABLES_OBJECT As TableCollection
		Dim TRIGGERS_OBJECT As TriggerCollection
		Dim TriggerCounter As Int32 = 0
		Dim TStmpDateTime As Date = Nothing

		Dim dalDatabaseConnectionMaintenance As New ServerConnectionTester(SC_PASSIVE_CONNECTION_STRING)

		Dim SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER As New Scripter

		Try

			' A negative result from the connection test stops the work at once with -1, before
			' any SMO object is built.
			Select Case dalDatabaseConnectionMaintenance.TestConnection(DatabaseConnectionStructure)

				Case Is < 0

					Return -1

				Case Else

					' SMO is given a "SERVER\INSTANCE" name, so a default instance still gets a
					' trailing backslash plus whatever SQL_SERVER_INSTANCE holds.
					SQL_SERVER_INSTANCE_CONNECTION_STRING = DatabaseConnectionStructure.SERVER & "\" & DatabaseConnectionStructure.SQL_SERVER_INSTANCE

			End Select

			KEY = DatabaseConnectionStructure.KEY

			SERVER_OBJECT = New Server(SQL_SERVER_INSTANCE_CONNECTION_STRING)

			WINDOWS_AUTHENTICATION = DatabaseConnectionStructure.WINDOWS_AUTHENTICATION

			' "Y" signs in with the Windows identity of the running process. Any other value signs
			' in with the stored user ID and password.
			If Not WINDOWS_AUTHENTICATION.Equals(Convert.ToChar("Y")) Then

				SERVER_OBJECT.ConnectionContext.LoginSecure = False
				SERVER_OBJECT.ConnectionContext.Login = DatabaseConnectionStructure.USER_ID
				SERVER_OBJECT.ConnectionContext.Password = DatabaseConnectionStructure.PASSWORD

			Else

				SERVER_OBJECT.ConnectionContext.LoginSecure = True

			End If

			SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER = New Scripter(SERVER_OBJECT)

			With SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER

				' These options do not affect the count, because this function never calls Script.
				.Options.ScriptDrops = False
				.Options.WithDependencies = True
				.Options.Indexes = True
				.Options.DriAllConstraints = True

			End With

			TABLES_OBJECT = SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER.Server.Databases(DatabaseConnectionStructure.DATABASE).Tables

			' Iterating the SMO collection loads table and trigger metadata from the server, so
			' network or permission errors surface here and reach the Catch.
			For Each TABLE_OBJECT In TABLES_OBJECT

				If TABLE_OBJECT.IsSystemObject = False Then

					TRIGGERS_OBJECT = TABLE_OBJECT.Triggers

					For Each TRIGGER_OBJECT In TRIGGERS_OBJECT

						If TRIGGER_OBJECT.IsSystemObject = False Then

							' TStmpDateTime receives the stored date by reference. -1 from the
							' lookup aborts the whole count.
							intFuncResult = GetDateLastModified(KEY, TRIGGER_OBJECT.Name, TStmpDateTime)

							Select Case intFuncResult

								Case -1

									Return -1

							End Select

							' A result of -2 always counts the trigger. Otherwise the comparison
							' is strict, so a trigger whose server date equals the stored date is
							' not counted.
							If intFuncResult = -2 Or (TRIGGER_OBJECT.DateLastModified > TStmpDateTime) Then

								TriggerCounter += 1

							End If

						End If

					Next

				End If

			Next

			' Reached only when every trigger was checked. On any early return or exception the
			' caller's counter is left unchanged.
			refActionCounter = TriggerCounter

			Return TriggerCounter

		Catch ex As Exception

			' The log entry is keyed by the connection KEY, so failures can be traced to a
			' database connection. Its result is ignored and -1 is returned either way.
			Call LogMessage(DatabaseConnectionStructure.KEY,
							"[ERROR]",
							"[END_ERROR_MESSAGE]",
							"ScriptExporter",
							"CountModifiedTriggers",
							ex.Message,
							ex.StackTrace)

			Return -1

		End Try

	End Function

	''' <summary>
	''' Builds one SqlScriptStructure per changed trigger and hands the list back through
	''' refReturnReference. Returns -1 on failure and 0 on success, since Nothing converts to 0 for
	''' Int32.
	''' </summary>
	Friend Function ExportTableScripts(DatabaseConnectionStructure As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
									   ByRef refReturnReference As ArrayList) As Int32

		Dim SQL_SERVER_INSTANCE_CONNECTION_STRING As String = ""

		Dim SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER As Server

		Dim WINDOWS_AUTHENTICATION As Char

		Dim SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER As New Scripter

		Dim OBJECT_COLLECTION As TableCollection
		Dim [OBJECT] As Table
		Dim OBJECT_CHILDREN_COLLECTION As TriggerCollection
		Dim OBJECT_CHILDREN As Trigger

		Dim OBJECT_KEY As Int32 = 0

		Dim OBJECT_DATE_LAST_MODIFIED_ID As Int32 = 0
		Dim OBJECT_LAST_MODIFIED_DATE As Date = Nothing

		Dim StmpCollection As Collections.Specialized.StringCollection
		Dim chrStmp As Collections.Specialized.StringEnumerator
		Dim strStmp As String = ""

		Dim dalDatabaseConnectionMaintenance As New ServerConnectionTester(SC_PASSIVE_CONNECTION_STRING)

		Dim ReturnCollection As New ArrayList
		Dim ReturnStructure As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure

		Dim ReturnStringCollection As New Text.StringBuilder

		Try

			Select Case dalDatabaseConnectionMaintenance.TestConnection(DatabaseConnectionStructure)

				Case Is < 0

					Return -1

				Case Else

					SQL_SERVER_INSTANCE_CONNECTION_STRING = DatabaseConnectionStructure.SERVER & "\" & DatabaseConnectionStructure.SQL_SERVER_INSTANCE

			End Select

			OBJECT_KEY = DatabaseConnectionStructure.KEY

			SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER = New Server(SQL_SERVER_INSTANCE_CONNECTION_STRING)

			WINDOWS_AUTHENTICATION = DatabaseConnectionStructure.WINDOWS_AUTHENTICATION

			If Not WINDOWS_AUTHENTICATION.Equals(Convert.ToChar("Y")) Then

				SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER.ConnectionContext.LoginSecure = False
				SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER.ConnectionContext.Login = DatabaseConnectionStructure.USER_ID
				SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER.ConnectionContext.Password = DatabaseConnectionStructure.PASSWORD

			Else

				SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER.ConnectionContext.LoginSecure = True

			End If

			SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER = New Scripter(SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SERVER)

			With SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER

				.Options.ScriptDrops = False
				' With dependencies, indexes and constraints turned off, each Script call yields
				' only the CREATE TRIGGER text and not its parent table.
				.Options.WithDependencies = False
				.Options.Indexes = False
				.Options.DriAllConstraints = False

			End With

			OBJECT_COLLECTION = SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER.Server.Databases(DatabaseConnectionStructure.DATABASE).Tables

			For Each [OBJECT] In OBJECT_COLLECTION

				If [OBJECT].IsSystemObject = True Then
				Else

					OBJECT_CHILDREN_COLLECTION = [OBJECT].Triggers

					For Each OBJECT_CHILDREN In OBJECT_CHILDREN_COLLECTION

						If OBJECT_CHILDREN.IsSystemObject = True Then
						Else

							StmpCollection = New Collections.Specialized.StringCollection

							' Every non-system trigger is scripted before its date is checked, so
							' unchanged triggers still cost a round trip.
							StmpCollection = SQL_SERVER_INSTANCE_LOGIN_CONNECTION_TESTER_SCRIPTER.Script(New Urn() {OBJECT_CHILDREN.Urn})

							ReturnStringCollection.Clear()

							chrStmp = StmpCollection.GetEnumerator()

							While chrStmp.MoveNext()

								strStmp = chrStmp.Current
								' The script batches are joined with a single space rather than a
								' line break. The trailing space is removed by Trim when the
								' structure is filled.
								ReturnStringCollection.Append(strStmp & Space(1))

							End While

							OBJECT_DATE_LAST_MODIFIED_ID = GetDateLastModified(OBJECT_KEY, OBJECT_CHILDREN.Name, OBJECT_LAST_MODIFIED_DATE)

							Select Case OBJECT_DATE_LAST_MODIFIED_ID

								Case -1

									Return -1

							End Select

							' Uses the same selection rule as CountModifiedTriggers, so the number
							' of exported items matches the count for an unchanged database.
							If OBJECT_DATE_LAST_MODIFIED_ID = -2 Or (OBJECT_CHILDREN.DateLastModified > OBJECT_LAST_MODIFIED_DATE) Then

								' Clears the fields left over from the previous trigger before
								' they are filled again.
								ReturnStructure = Nothing

								With ReturnStructure

									.SQL_SCHEMA_NAME = [OBJECT].Schema.ToString.Trim()
									.SQL_TABLE_NAME = [OBJECT].Name.ToString.Trim()
									.SQL_MODULE_NAME = OBJECT_CHILDREN.Name.ToString.Trim()
									.SQL_MODULE_TYPE = "TRIGGER"
									.SQL_SCRIPT = ReturnStringCollection.ToString.Trim()

								End With

								ReturnCollection.Add(ReturnStructure)

							End If

						End If

					Next

				End If

			Next

			' The list is handed over only after the full walk. On a -1 return the caller keeps
			' the list it passed in.
			refReturnReference = ReturnCollection

		Catch ex As Exception

			Call LogMessage(DatabaseConnectionStructure.KEY,
							"[ERROR]",
							"[END_ERROR_MESSAGE]",
							"ScriptExporter",
							"ExportTableScripts",
							ex.Message,
							ex.StackTrace)

			Return -1

		End Try

		' Returns 0 to signal success.
		Return Nothing

	End Function

	''' <summary>
	''' Opens a new data-access object on the passive store for each lookup and passes its status
	''' code straight through. Callers treat -1 as fatal and -2 as "always export".
	''' </summary>
	Private Function GetDateLastModified(Key As Int32,
										 strModuleMethod As String,
										 ByRef refDateLastModified As DateTime) As Int32

		Dim objDataAccessLayer As New SourceControlDataAccess("spDataAccessLayer", SC_PASSIVE_CONNECTION_STRING)

		Return objDataAccessLayer.GetLastUpdateTime(Key, strModuleMethod, refDateLastModified)

	End Function

	''' <summary>
	''' Writes one row to the message log on the passive store. Returns -1 when the insert reports
	''' failure and 0 otherwise.
	''' </summary>
	Private Function LogMessage(Key As Int32,
								strMessageType As String,
								strGenericMessage As String,
								strModuleName As String,
								strModuleMethod As String,
								strErrorMessage As String,
								strStackTrace As String) As Int32

		Dim MessageLogStructure As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

		Dim MessageLogService As MessageLogRepository2
		MessageLogService = New MessageLogRepository2(SC_PASSIVE_CONNECTION_STRING)

		MessageLogStructure = Nothing

		With MessageLogStructure

			.DATABASE_CONNECTION_KEY = Key
			.MESSAGE_TYPE_CODE = strMessageType
			.GENERIC_MESSAGE = strGenericMessage
			.MODULE_NAME = strModuleName
			.MODULE_METHOD = strModuleMethod
			.ERROR_EXCEPTION_MESSAGE = strErrorMessage
			.ERROR_EXCEPTION_STACK_TRACE = strStackTrace

		End With

		' An empty Then branch means only a False result from InsertMessage returns -1. An
		' exception from the insert is not caught here.
		If MessageLogService.InsertMessage(MessageLogStructure) Then Else Return -1
		Return Nothing

	End Function

End Class
