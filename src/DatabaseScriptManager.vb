' Routes catalog, repository and script operations to one handler class per object kind, so
' callers work through a single object instead of twelve handler classes. The constructor stores
' one path, chosen by a kind string. Each method then builds a fresh handler around that path,
' makes one call and returns the handler's integer result, and the dispatch methods treat a
' negative result as failure. Object kinds are matched by comparing an item-type string with
' values read from SettingsStore.Options. The same twelve kinds map to the same twelve handlers,
' in the same order, in CollectObjectScripts, BuildObjectScript and SyncDatabaseObjects.
' SyncDatabaseObjects shares a caller-supplied SqlCeConnection and SqlCeTransaction across all its
' steps and commits only after every selected step has succeeded.
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO

''' <summary>
''' Holds no state beyond the two paths, and nothing here caches a handler or a result between
''' calls, so each method call works on a newly built handler.
''' </summary>
Friend Class DatabaseScriptManager
	''' <summary>
	''' Path handed to every RepositoryDatabase built here. It stays empty unless the constructor
	''' matched the first kind string.
	''' </summary>
	Private _repositoryPath As String = ""
	''' <summary>
	''' Path handed to ConnectionRepository and to every script handler. The constructor sets it to
	''' empty and replaces it only when the second kind string matches.
	''' </summary>
	Private _connectionPath As String

	''' <summary>
	''' The kind is upper-cased and trimmed before comparison, so surrounding spaces never stop a
	''' match, and a Nothing kind throws NullReferenceException. At most one of the two paths is
	''' set. An unmatched kind leaves both paths empty, so every later handler gets an empty path,
	''' and an instance built for one kind passes an empty path to the other kind's classes.
	''' </summary>
	Public Sub New(databaseKind As String, databasePath As String)
		_connectionPath = ""
		Select Case databaseKind.ToUpper.Trim
			Case StringResolver.GetString(18610)
				_repositoryPath = databasePath
			Case StringResolver.GetString(19666)
				_connectionPath = databasePath
		End Select
	End Sub

	'/////////////////////////////////////////////////////////////////////////////////////
	'Repository
	'---------------------------------------
	Friend Function PrepareRepository(ByRef definition As RepositoryDefinitionStructure, ByRef message As String) As Integer
		' Builds a RepositoryDatabase over _repositoryPath and returns its result unchanged.
		' Definition and message are ByRef, so PrepareRepository can write back into the caller's
		' variables.
		Dim repository As New RepositoryDatabase(_repositoryPath)
		Return repository.PrepareRepository(definition, message)
	End Function

	Friend Function CompactDatabase(connectionString As String, ByRef definition As RepositoryDefinitionStructure, ByRef message As String) As Integer
		' The connection string is passed separately from _repositoryPath, so the caller, not the
		' constructor, supplies it to CompactDatabase.
		Dim repository As New RepositoryDatabase(_repositoryPath)
		Return repository.CompactDatabase(connectionString, definition, message)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Connections
	'---------------------------------------
	Friend Function ListCatalogEntries(ByRef entries As ArrayList) As Integer
		' Every catalog read goes through a new ConnectionRepository over _connectionPath. The
		' ArrayList is ByRef, so the repository can fill the caller's list or assign a different
		' list that the caller then sees.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.GetEntryList(entries)
	End Function

	Friend Function ListCatalogNames(ByRef names As ArrayList) As Integer
		' Same pattern as ListCatalogEntries, but calls GetNameList, and the result code passes
		' through untouched.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.GetNameList(names)
	End Function

	Friend Function ListCatalogEntriesByName(filter As String, ByRef entries As ArrayList) As Integer
		' Delegates to GetNamesByFilter with a single filter, whereas ListCatalogEntriesFiltered
		' calls GetEntriesByFilter with two filters. What lands in the list is decided by those
		' repository methods.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.GetNamesByFilter(filter, entries)
	End Function

	Friend Function ListCatalogEntriesFiltered(filter1 As String, filter2 As String, ByRef entries As ArrayList) As Integer
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.GetEntriesByFilter(filter1, filter2, entries)
	End Function

	Friend Function ListCatalogItems(name As String, ByRef items As ArrayList) As Integer
		' Looks items up by name through GetItemsByName, and the list comes back through the ByRef
		' argument.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.GetItemsByName(name, items)
	End Function

	Friend Function ReadDatabaseConnection(ByRef connection As DatabaseConnectionStructure) As Integer
		' ByRef lets LoadConnectionSettings write the loaded settings back into the caller's
		' variable rather than into a local copy.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.LoadConnectionSettings(connection)
	End Function

	Friend Function ReadSchemaObjects(ByRef fields As IntegerFields, ByRef entries As ArrayList) As Integer
		' Uses ScriptRunner2, the same handler class that SyncDatabaseObjects drives for its batch
		' pass, and returns its LoadSortedEntries result unchanged.
		Dim runner As New ScriptRunner2(_connectionPath)
		Return runner.LoadSortedEntries(fields, entries)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Change dates
	'---------------------------------------
	Friend Function GetTableChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		' Each change-date getter builds a different handler and returns the date through the
		' ByRef changed argument. The pairings are: Table uses ScriptExecutor, View ScriptRunner3,
		' Procedure ScriptRepository, Function ScriptDeployer3, Trigger ScriptApplier, Index
		' ScriptRepository2, User ScriptRunner, Role ScriptDeployer2, Schema ScriptDeployer,
		' Sequence DatabaseDeployer and Synonym SchemaUpdater.
		Dim handler As New ScriptExecutor(_connectionPath)
		Return handler.TryGetLastModified(key, name, changed)
	End Function

	Friend Function GetViewChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptRunner3(_connectionPath)
		Return handler.GetLastRunDate(key, name, changed)
	End Function

	Friend Function GetProcedureChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptRepository(_connectionPath)
		Return handler.GetLastUpdateDate(key, name, changed)
	End Function

	Friend Function GetFunctionChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptDeployer3(_connectionPath)
		Return handler.ReadLastChangeDate(key, name, changed)
	End Function

	Friend Function GetTriggerChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptApplier(_connectionPath)
		Return handler.GetModifiedDate(key, name, changed)
	End Function

	Friend Function GetChangeRevision(key As Integer, name As String, ByRef revision As Integer, ByRef value As String) As Integer
		' Revision and author both read through DatabaseUpgrader with the same key and name. This
		' call returns both a revision number and a string value through ByRef.
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.LookupScriptVersion(key, name, revision, value)
	End Function

	Friend Function GetChangeAuthor(key As Integer, name As String, ByRef value As String) As Integer
		' Returns only the string value, through GetScalarValue, and not the revision number that
		' GetChangeRevision also fills.
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.GetScalarValue(key, name, value)
	End Function

	Friend Function GetIndexChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		' From Index onward, the handler a getter reads is not the handler its Apply method of the
		' same name writes to. ApplyIndexChanges calls DatabaseUpgrader while this getter reads
		' ScriptRepository2, the pairs stay one handler apart through ApplySynonymChanges, and
		' ApplyAssemblyChanges takes SchemaUpdater. Check both lists before adding or moving a
		' kind.
		Dim handler As New ScriptRepository2(_connectionPath)
		Return handler.QueryLastDate(key, name, changed)
	End Function

	Friend Function GetUserChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptRunner(_connectionPath)
		Return handler.GetServerDate(key, name, changed)
	End Function

	Friend Function GetRoleChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptDeployer2(_connectionPath)
		' ScriptDeployer2 exposes its list, text, date, apply and completion operations under vl_
		' method names, which are called here as they stand.
		Return handler.vl_UpdateMasterLibrarySqlModule(key, name, changed)
	End Function

	Friend Function GetSchemaChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New ScriptDeployer(_connectionPath)
		Return handler.TryGetModifiedDate(key, name, changed)
	End Function

	Friend Function GetSequenceChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New DatabaseDeployer(_connectionPath)
		Return handler.LoadLastRunDate(key, name, changed)
	End Function

	Friend Function GetSynonymChangesSince(key As Integer, name As String, ByRef changed As DateTime) As Integer
		Dim handler As New SchemaUpdater(_connectionPath)
		Return handler.QueryScalarDate(key, name, changed)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Scripts by object type
	'---------------------------------------
	Friend Function CollectObjectScripts(itemType As String, allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		' A new SettingsStore is read on every call. Each Case value is an Options entry looked up
		' by a resolved key, so which item-type string selects which handler depends on the stored
		' options, not on constants in this class. Because the item type is upper-cased and
		' trimmed first, whether it matches also depends on how the stored option values are
		' cased.
		Dim settings As New SettingsStore
		Select Case itemType.ToUpper.Trim
			' Select Case takes the first matching branch. If two options hold the same string,
			' the later kind can never be reached from here.
			Case settings.Options(StringResolver.GetString(31544))
				' Any handler result of -1 or below jumps to Quit. Zero and every positive result
				' collapse into the 0 returned after the Select.
				If LoadScriptExecutorList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30838))
				If LoadScriptRunner3List(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30958))
				If LoadScriptRepositoryList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30730))
				If LoadScriptDeployer3List(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(31532))
				If LoadScriptApplierList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30940))
				If LoadDatabaseUpgraderList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30820))
				If LoadScriptRepository2List(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(31506))
				If LoadScriptRunnerList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30910))
				If LoadScriptDeployer2List(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30914))
				If LoadScriptDeployerList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30886))
				If LoadDatabaseDeployerList(allScripts, key, scripts) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30858))
				If LoadSchemaUpdaterList(allScripts, key, scripts) <= -1 Then GoTo Quit
			' An item type that matches no option returns -1 without touching scripts, so a caller
			' cannot tell an unknown kind from a handler failure by the return value alone.
			Case Else
				GoTo Quit
		End Select

		'Call Done
		'---------------------------------------
		Return 0
' Single failure exit for the Select: every branch that fails, and the unmatched case, lands here
' and returns -1.
Quit:
		Return -1
	End Function

	''' <summary>
	''' Mirrors CollectObjectScripts case for case, but fetches one script's text by id instead of a
	''' list. Adding a kind means adding it to both Selects and, in the same position, to both
	''' passes of SyncDatabaseObjects.
	''' </summary>
	Friend Function BuildObjectScript(itemType As String, id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim settings As New SettingsStore
		Select Case itemType.ToUpper.Trim
			Case settings.Options(StringResolver.GetString(31544))
				' Script is ByRef, so the handler fills the caller's structure. The same -1
				' threshold and the same 0 or -1 result apply as in CollectObjectScripts.
				If LoadScriptExecutorText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30838))
				If LoadScriptRunner3Text(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30958))
				If LoadScriptRepositoryText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30730))
				If LoadScriptDeployer3Text(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(31532))
				If LoadScriptApplierText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30940))
				If LoadDatabaseUpgraderText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30820))
				If LoadScriptRepository2Text(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(31506))
				If LoadScriptRunnerText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30910))
				If LoadScriptDeployer2Text(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30914))
				If LoadScriptDeployerText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30886))
				If LoadDatabaseDeployerText(id, script) <= -1 Then GoTo Quit
			Case settings.Options(StringResolver.GetString(30858))
				If LoadSchemaUpdaterText(id, script) <= -1 Then GoTo Quit
			' An unknown item type returns -1 and leaves script as the caller passed it.
			Case Else
				GoTo Quit
		End Select

		'Call Done
		'---------------------------------------
		Return 0
Quit:
		Return -1
	End Function

	Friend Function SaveRepositoryDefinition(definition As RepositoryDefinitionStructure, ByRef message As String) As Integer
		' Creates the repository through CreateRepository on _repositoryPath. Message is ByRef, so
		' the repository can report text back.
		Dim repository As New RepositoryDatabase(_repositoryPath)
		Return repository.CreateRepository(definition, message)
	End Function

	Friend Function OpenDatabaseConnection(connection As DatabaseConnectionStructure) As Integer
		' Writes through ConnectionRepository.SaveConnection. CloseDatabaseConnection calls
		' InsertConnection instead, and that is the only difference between the two.
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.SaveConnection(connection)
	End Function

	Friend Function CloseDatabaseConnection(connection As DatabaseConnectionStructure) As Integer
		Dim connections As New ConnectionRepository(_connectionPath)
		Return connections.InsertConnection(connection)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Apply changes
	'---------------------------------------
	Friend Function ApplyTableChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Each Apply method hands the whole script list, plus the caller's SqlCeConnection and
		' transaction, to one handler. Con and tran are ByRef at every level, so if a handler
		' assigns a new object to either, the caller receives it. Nothing in these methods
		' commits; that is left to the caller.
		Dim handler As New ScriptExecutor(_connectionPath)
		Return handler.ExecuteScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyViewChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRunner3(_connectionPath)
		Return handler.ExecuteScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyProcedureChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRepository(_connectionPath)
		Return handler.ApplyScripts(scripts, connection, con, tran)
	End Function

	''' <summary>
	''' Declared Public, unlike the neighbouring methods, but inside a Friend class it is still
	''' reachable only from this assembly.
	''' </summary>
	Public Function ApplyFunctionChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer3(_connectionPath)
		Return handler.ApplyScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyTriggerChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptApplier(_connectionPath)
		Return handler.ExecuteScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyIndexChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Index changes go to DatabaseUpgrader, the handler that GetChangeRevision and
		' GetChangeAuthor read from.
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.ApplyScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyUserChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRepository2(_connectionPath)
		Return handler.SaveScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyRoleChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRunner(_connectionPath)
		Return handler.ExecuteScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplySchemaChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer2(_connectionPath)
		' Schema changes are applied through ScriptDeployer2's vl_ method, while
		' GetSchemaChangesSince reads from ScriptDeployer.
		Return handler.vl_UpdateCMDatabaseSqlScriptsToMasterLibrary(scripts, connection, con, tran)
	End Function

	Friend Function ApplySequenceChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer(_connectionPath)
		Return handler.SaveScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplySynonymChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New DatabaseDeployer(_connectionPath)
		Return handler.DeployScripts(scripts, connection, con, tran)
	End Function

	Friend Function ApplyAssemblyChanges(scripts As ArrayList, connection As DatabaseConnectionStructure, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Assembly changes use SchemaUpdater, the handler GetSynonymChangesSince reads. This class
		' has no assembly-specific date getter.
		Dim handler As New SchemaUpdater(_connectionPath)
		Return handler.ApplyScripts(scripts, connection, con, tran)
	End Function

	Friend Function GetRepositoryVersion(path As String, name As String, ByRef message As String) As Integer
		Dim repository As New RepositoryDatabase(_repositoryPath)
		' Returns the result of ResetDatabaseFile. The RepositoryDatabase is built over the
		' constructor's _repositoryPath, and path and name are passed through alongside it.
		Return repository.ResetDatabaseFile(path, name, message)
	End Function

	Friend Function RemoveCatalogEntry(id As Integer) As Integer
		Dim connections As New ConnectionRepository(_connectionPath)
		' Removes a catalog entry by integer id. The result for an id that does not exist is
		' whatever RemoveConnection returns.
		Return connections.RemoveConnection(id)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Synchronise the selected object kinds
	'---------------------------------------
	Friend Function SyncDatabaseObjects(connection As DatabaseConnectionStructure, selection As String, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Writer is used only for the final CommitAndClose, which receives the same con and tran
		' that every step before it used.
		Dim writer As New DatabaseWriter(_connectionPath)
		' One SettingsStore serves every option lookup in the batch pass below.
		Dim settings As New SettingsStore
		' Selection is read by position. Split always returns at least one element, so parts(0)
		' exists. In selective mode, fewer than thirteen fields make a parts(n) access throw
		' IndexOutOfRangeException partway through, after earlier steps have already run on the
		' transaction.
		Dim parts() As String = selection.Split(";"c)

		' All-kinds mode: every completion step runs in the fixed order below. The first negative
		' result returns -1 at once, which skips the remaining steps and CommitAndClose and leaves
		' the transaction uncommitted for the caller.
		If parts(0).Equals(StringResolver.GetString(23736)) Then
			If CompleteScriptExecutor(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptRunner3(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptRepository(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptDeployer3(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptApplier(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteDatabaseUpgrader(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptRepository2(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptRunner(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptDeployer2(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteScriptDeployer(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteDatabaseDeployer(connection.KEY, con, tran) < 0 Then Return -1
			If CompleteSchemaUpdater(connection.KEY, con, tran) < 0 Then Return -1
		End If

		' Selective mode: field n, from 1 to 12, switches on the nth kind in CollectObjectScripts
		' order when it equals the flag string resolved from 23736. Example: with parts(0)
		' selecting this mode and only parts(3) set to the flag, CompleteScriptRepository runs
		' here, the batch for the option under key 30958 runs in the second pass, and then the
		' commit happens.
		If parts(0).Equals(StringResolver.GetString(18568)) Then
			' AndAlso short-circuits, so a kind whose field is not the flag is skipped without its
			' handler being built.
			If parts(1).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptExecutor(connection.KEY, con, tran) < 0 Then Return -1
			If parts(2).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptRunner3(connection.KEY, con, tran) < 0 Then Return -1
			If parts(3).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptRepository(connection.KEY, con, tran) < 0 Then Return -1
			If parts(4).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptDeployer3(connection.KEY, con, tran) < 0 Then Return -1
			If parts(5).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptApplier(connection.KEY, con, tran) < 0 Then Return -1
			If parts(6).Equals(StringResolver.GetString(23736)) AndAlso CompleteDatabaseUpgrader(connection.KEY, con, tran) < 0 Then Return -1
			If parts(7).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptRepository2(connection.KEY, con, tran) < 0 Then Return -1
			If parts(8).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptRunner(connection.KEY, con, tran) < 0 Then Return -1
			If parts(9).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptDeployer2(connection.KEY, con, tran) < 0 Then Return -1
			If parts(10).Equals(StringResolver.GetString(23736)) AndAlso CompleteScriptDeployer(connection.KEY, con, tran) < 0 Then Return -1
			If parts(11).Equals(StringResolver.GetString(23736)) AndAlso CompleteDatabaseDeployer(connection.KEY, con, tran) < 0 Then Return -1
			If parts(12).Equals(StringResolver.GetString(23736)) AndAlso CompleteSchemaUpdater(connection.KEY, con, tran) < 0 Then Return -1
		End If

		' The batch pass starts only after every completion step has succeeded, because any
		' earlier failure has already returned. Each call passes one kind's option value,
		' converted with CStr, as ScriptRunner2's item type.
		If parts(0).Equals(StringResolver.GetString(23736)) Then
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31544))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30838))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30958))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30730))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31532))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30940))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30820))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31506))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30910))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30914))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30886))), connection.KEY, con, tran) < 0 Then Return -1
			If RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30858))), connection.KEY, con, tran) < 0 Then Return -1
		End If

		' Uses the same positions as the selective completion block, so each kind is handled in
		' both passes or in neither.
		If parts(0).Equals(StringResolver.GetString(18568)) Then
			If parts(1).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31544))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(2).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30838))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(3).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30958))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(4).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30730))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(5).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31532))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(6).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30940))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(7).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30820))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(8).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(31506))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(9).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30910))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(10).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30914))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(11).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30886))), connection.KEY, con, tran) < 0 Then Return -1
			If parts(12).Equals(StringResolver.GetString(23736)) AndAlso RunScriptRunner2Batch(CStr(settings.Options(StringResolver.GetString(30858))), connection.KEY, con, tran) < 0 Then Return -1
		End If

		'Commit tran
		'---------------------------------------
		If writer.CommitAndClose(con, tran) < 0 Then Return -1

		' Reached only after CommitAndClose has succeeded. If parts(0) matches neither mode, no
		' step runs, yet the commit is still made and 0 is returned.
		Return 0
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Script lists
	'---------------------------------------
	Private Function LoadScriptExecutorList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		' Each private list or text wrapper builds one handler. The handlers name their list
		' methods differently (ReadScriptStructures, LoadScriptRecords, LoadScriptStructures,
		' vl_GetSqlScripts), and these wrappers give CollectObjectScripts and BuildObjectScript
		' one uniform call shape.
		Dim handler As New ScriptExecutor(_connectionPath)
		Return handler.ReadScriptStructures(allScripts, key, scripts)
	End Function

	Private Function LoadScriptExecutorText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptExecutor(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptRunner3List(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptRunner3(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadScriptRunner3Text(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptRunner3(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptRepositoryList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptRepository(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadScriptRepositoryText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptRepository(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptDeployer3List(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptDeployer3(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadScriptDeployer3Text(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptDeployer3(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptApplierList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptApplier(_connectionPath)
		' ScriptApplier's list method is LoadScriptRecords rather than LoadScriptList. It still
		' fills the same ByRef list.
		Return handler.LoadScriptRecords(allScripts, key, scripts)
	End Function

	Private Function LoadScriptApplierText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptApplier(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadDatabaseUpgraderList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadDatabaseUpgraderText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptRepository2List(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptRepository2(_connectionPath)
		Return handler.LoadScriptStructures(allScripts, key, scripts)
	End Function

	Private Function LoadScriptRepository2Text(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptRepository2(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptRunnerList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptRunner(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadScriptRunnerText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptRunner(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadScriptDeployer2List(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptDeployer2(_connectionPath)
		' The list is read through ScriptDeployer2's vl_GetSqlScripts, using the same allScripts
		' flag and key as the other list wrappers.
		Return handler.vl_GetSqlScripts(allScripts, key, scripts)
	End Function

	Private Function LoadScriptDeployer2Text(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptDeployer2(_connectionPath)
		Return handler.vl_GetSqlScript(id, script)
	End Function

	Private Function LoadScriptDeployerList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New ScriptDeployer(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadScriptDeployerText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New ScriptDeployer(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadDatabaseDeployerList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New DatabaseDeployer(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadDatabaseDeployerText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New DatabaseDeployer(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	Private Function LoadSchemaUpdaterList(allScripts As Boolean, key As Integer, ByRef scripts As ArrayList) As Integer
		Dim handler As New SchemaUpdater(_connectionPath)
		Return handler.LoadScriptList(allScripts, key, scripts)
	End Function

	Private Function LoadSchemaUpdaterText(id As Integer, ByRef script As SqlScriptStructure) As Integer
		Dim handler As New SchemaUpdater(_connectionPath)
		Return handler.LoadScriptText(id, script)
	End Function

	'/////////////////////////////////////////////////////////////////////////////////////
	'Per-type completion steps
	'---------------------------------------
	Private Function CompleteScriptExecutor(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Each completion step takes only the connection KEY plus the shared connection and
		' transaction, so all of them work on the one transaction that SyncDatabaseObjects later
		' commits.
		Dim handler As New ScriptExecutor(_connectionPath)
		Return handler.ExecuteStatement(key, con, tran)
	End Function

	Private Function CompleteScriptRunner3(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRunner3(_connectionPath)
		' ScriptRunner3 and ScriptRunner both finish through a method named RecordExecution, but
		' they are separate handler classes.
		Return handler.RecordExecution(key, con, tran)
	End Function

	Private Function CompleteScriptRepository(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRepository(_connectionPath)
		Return handler.RegisterDatabaseVersion(key, con, tran)
	End Function

	Private Function CompleteScriptDeployer3(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer3(_connectionPath)
		Return handler.RecordScriptRun(key, con, tran)
	End Function

	Private Function CompleteScriptApplier(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptApplier(_connectionPath)
		Return handler.ExecuteBatch(key, con, tran)
	End Function

	Private Function CompleteDatabaseUpgrader(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New DatabaseUpgrader(_connectionPath)
		Return handler.ExecuteBatch(key, con, tran)
	End Function

	Private Function CompleteScriptRepository2(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRepository2(_connectionPath)
		' This step calls ClearScriptsForKey on ScriptRepository2 and receives the same shared
		' connection and transaction as the other steps.
		Return handler.ClearScriptsForKey(key, con, tran)
	End Function

	Private Function CompleteScriptRunner(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptRunner(_connectionPath)
		Return handler.RecordExecution(key, con, tran)
	End Function

	Private Function CompleteScriptDeployer2(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer2(_connectionPath)
		' ScriptDeployer2's completion step is again a vl_ method and follows the same key,
		' connection and transaction shape.
		Return handler.vl_UpdateSqlScriptVersionNumberInCMDatabase(key, con, tran)
	End Function

	Private Function CompleteScriptDeployer(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New ScriptDeployer(_connectionPath)
		Return handler.SaveVersionHistory(key, con, tran)
	End Function

	Private Function CompleteDatabaseDeployer(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New DatabaseDeployer(_connectionPath)
		Return handler.ExecuteStatements(key, con, tran)
	End Function

	Private Function CompleteSchemaUpdater(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		Dim handler As New SchemaUpdater(_connectionPath)
		Return handler.InsertVersionRecord(key, con, tran)
	End Function

	Private Function InsertScriptRunner2Record(key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Wraps ScriptRunner2.ExecuteInsertStatement with the key and the shared connection and
		' transaction, in the same shape as the completion steps.
		Dim runner As New ScriptRunner2(_connectionPath)
		Return runner.ExecuteInsertStatement(key, con, tran)
	End Function

	Private Function RunScriptRunner2Batch(itemType As String, key As Integer, ByRef con As SqlCeConnection, ByRef tran As SqlCeTransaction) As Integer
		' Builds a new ScriptRunner2 on each call, so each of the up to twelve batch calls in one
		' pass gets its own handler over the same _connectionPath and shares only con and tran.
		Dim runner As New ScriptRunner2(_connectionPath)
		Return runner.ExecuteBatchScript(itemType, key, con, tran)
	End Function
End Class
