' Routes every data request to a newly built helper object and returns that helper's result
' unchanged. A constructor decides which of two connection strings is filled. The repository
' string serves repository definitions, repository scripts and the main message log. The database
' string serves the secondary message log, catalog entries, database connections, change times,
' object scripts and transaction endings. The apply, link, commit and rollback methods also pass
' the helpers the connection and transaction held in fields. The second constructor either writes
' Nothing for that pair into a SettingsStore or copies the pair from it, and work applied under
' the pair ends with CommitTransaction or RollbackTransaction.
Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog

Friend Class SourceControlDataAccess

    ''' <summary>
    ''' Read by every repository-side helper. Only the first constructor sets it, and only when the
    ''' type matches resource string 18610; otherwise it keeps its empty initial value.
    ''' </summary>
    Private m_RepositoryConnectionString As String = ""
    ''' <summary>
    ''' Read by the secondary log, catalog, connection, change-time, script and transaction helpers.
    ''' The second constructor always sets it; the first sets it only when the type matches resource
    ''' string 19666.
    ''' </summary>
    Private m_DatabaseConnectionString As String = ""
    ''' <summary>
    ''' Passed to the apply, link, commit and rollback calls. It can hold something other than
    ''' Nothing only after the second constructor ran with newTransaction False and the
    ''' SettingsStore supplied a connection.
    ''' </summary>
    Private m_Connection As SqlCeConnection = Nothing
    ''' <summary>
    ''' Assigned and read together with m_Connection at every point in this class, so the two always
    ''' come from the same SettingsStore read.
    ''' </summary>
    Private m_Transaction As SqlCeTransaction = Nothing

    ''' <summary>
    ''' Compares the normalized type against two resource strings. The ElseIf means at most one
    ''' connection string is set; a type matching neither leaves both fields empty.
    ''' </summary>
    Public Sub New(ByVal databaseType As String, ByVal connectionString As String)
        Dim sType As String
        ' Only this normalized copy is compared, so differing case or surrounding spaces in the
        ' caller's argument give the same result. A Nothing type raises NullReferenceException
        ' here, before any field is set.
        sType = databaseType.ToUpper().Trim()
        If sType = StringResolver.GetString(18610) Then
            m_RepositoryConnectionString = connectionString
        ElseIf sType = StringResolver.GetString(19666) Then
            m_DatabaseConnectionString = connectionString
        End If
    End Sub

    ''' <summary>
    ''' Fills only the database connection string. The repository string keeps its empty
    ''' initializer, so repository-side methods on an instance built this way construct their
    ''' helpers with it.
    ''' </summary>
    Public Sub New(ByVal newTransaction As Boolean, ByVal connectionString As String)
        Dim oStore As New SettingsStore
        m_DatabaseConnectionString = connectionString
        ' With True, Nothing is written into the store's Connection and Transaction properties.
        ' With False, this instance adopts whatever pair the store currently exposes.
        If newTransaction Then
            ' On a newly constructed object both fields still hold their Nothing initializers, so
            ' these checks find nothing to clear.
            If m_Connection IsNot Nothing Then
                m_Connection = Nothing
            End If
            If m_Transaction IsNot Nothing Then
                m_Transaction = Nothing
            End If
            ' Connection is written before Transaction, and both values are Nothing at this point.
            oStore.Connection = m_Connection
            oStore.Transaction = m_Transaction
        Else
            ' Adopting the stored pair means the apply methods and the final commit or rollback
            ' all receive the same connection and transaction the store held when this instance
            ' was built.
            m_Connection = oStore.Connection
            m_Transaction = oStore.Transaction
        End If
    End Sub

    ''' <summary>
    ''' Each repository method builds its own RepositoryStore on the repository string and returns
    ''' the store's integer as is; no helper is kept between calls. repository is ByRef, so any
    ''' change the store makes to it reaches the caller.
    ''' </summary>
    Public Function GetRepositoryDefinition(ByRef repository As RepositoryDefinitionStructure) As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.LoadRepository(repository)
    End Function

    Public Function AddRepositoryDefinition(ByVal repository As RepositoryDefinitionStructure) As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.SaveRepository(repository)
    End Function

    ''' <summary>
    ''' Uses the same store as its neighbours; the integer returned comes straight from
    ''' ExecuteUpdate, with no counting done in this class.
    ''' </summary>
    Public Function CountRepositories() As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.ExecuteUpdate()
    End Function

    ''' <summary>
    ''' list is ByRef, so the store may hand back a different ArrayList instance as well as filling
    ''' the one passed.
    ''' </summary>
    Public Function ListRepositories(ByRef list As ArrayList) As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.LoadRepositories(list)
    End Function

    ''' <summary>
    ''' The four strings reach CreateRepository positionally in the order given, so swapping
    ''' arguments at a call site changes what each position receives.
    ''' </summary>
    Public Function UpdateRepositoryFields(ByVal value1 As String, ByVal value2 As String, ByVal value3 As String, ByVal value4 As String) As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.CreateRepository(value1, value2, value3, value4)
    End Function

    ''' <summary>
    ''' Delegates to VerifyTable; no rows are touched in this class itself.
    ''' </summary>
    Public Function DeleteAllRepositories() As Integer
        Dim oStore As New RepositoryStore(m_RepositoryConnectionString)
        Return oStore.VerifyTable()
    End Function

    ''' <summary>
    ''' From here the repository calls go through RepositoryCreator instead of RepositoryStore. Each
    ''' one returns an error text through the ByRef errorMessage alongside the integer status.
    ''' </summary>
    Public Function FindRepository(ByVal id As Integer, ByRef repository As RepositoryDefinitionStructure, ByRef errorMessage As String) As Integer
        Dim oCreator As New RepositoryCreator(m_RepositoryConnectionString)
        Return oCreator.LoadRepository(id, repository, errorMessage)
    End Function

    Public Function ListRepositoryPaths(ByRef list As ArrayList, ByRef errorMessage As String) As Integer
        Dim oCreator As New RepositoryCreator(m_RepositoryConnectionString)
        Return oCreator.ListRepositories(list, errorMessage)
    End Function

    Public Function CreateRepository(ByVal repository As RepositoryDefinitionStructure, ByRef errorMessage As String) As Integer
        Dim oCreator As New RepositoryCreator(m_RepositoryConnectionString)
        Return oCreator.CreateRepository(repository, errorMessage)
    End Function

    Public Function UpdateRepository(ByVal repository As RepositoryDefinitionStructure, ByRef errorMessage As String) As Integer
        Dim oCreator As New RepositoryCreator(m_RepositoryConnectionString)
        Return oCreator.UpdateRepository(repository, errorMessage)
    End Function

    Public Function DeleteRepository(ByVal id As Integer, ByRef errorMessage As String) As Integer
        Dim oCreator As New RepositoryCreator(m_RepositoryConnectionString)
        Return oCreator.DeleteRepository(id, errorMessage)
    End Function

    ''' <summary>
    ''' Passes resource string 18610, the same key the first constructor matches for the repository
    ''' side, together with the repository string.
    ''' </summary>
    Public Function PrepareRepository(ByRef repository As RepositoryDefinitionStructure, ByRef errorMessage As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(18610), m_RepositoryConnectionString)
        Return oManager.PrepareRepository(repository, errorMessage)
    End Function

    ''' <summary>
    ''' Two connection strings reach the manager here: the instance's repository string through the
    ''' constructor and the caller's connectionString as an argument to CompactDatabase.
    ''' </summary>
    Public Function CompactRepository(ByVal connectionString As String, ByRef repository As RepositoryDefinitionStructure, ByRef errorMessage As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(18610), m_RepositoryConnectionString)
        Return oManager.CompactDatabase(connectionString, repository, errorMessage)
    End Function

    ''' <summary>
    ''' value1 and value2 go to GetRepositoryVersion in that order, and result comes back through
    ''' ByRef.
    ''' </summary>
    Public Function GetRepositoryKey(ByVal value1 As String, ByVal value2 As String, ByRef result As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(18610), m_RepositoryConnectionString)
        Return oManager.GetRepositoryVersion(value1, value2, result)
    End Function

    ''' <summary>
    ''' The main message log calls use MessageLogRepository on the repository connection string, one
    ''' new instance per call.
    ''' </summary>
    Public Function ListMessageLogs(ByRef list As ArrayList) As Integer
        Dim oLog As New MessageLogRepository(m_RepositoryConnectionString)
        Return oLog.ReadStringColumn(list)
    End Function

    ''' <summary>
    ''' The new or found identifier comes back through the ByRef id; the return value is
    ''' InsertMessage's status.
    ''' </summary>
    Public Function GetMessageLogId(ByVal value1 As String, ByVal value2 As String, ByRef id As Integer) As Integer
        Dim oLog As New MessageLogRepository(m_RepositoryConnectionString)
        Return oLog.InsertMessage(value1, value2, id)
    End Function

    ''' <summary>
    ''' limit goes to the repository's constructor rather than to ReadMessageLogs, so it applies
    ''' only to this short-lived instance.
    ''' </summary>
    Public Function ListMessageLogEntries(ByVal id As Integer, ByVal limit As Integer, ByVal filter1 As String, ByVal filter2 As String, ByRef list As ArrayList) As Integer
        Dim oLog As New MessageLogRepository(m_RepositoryConnectionString, limit)
        Return oLog.ReadMessageLogs(id, filter1, filter2, list)
    End Function

    ''' <summary>
    ''' Returns Boolean, unlike most methods here, because InsertLogEntry's result is passed through
    ''' unchanged.
    ''' </summary>
    Public Function AddMessageLog(ByVal message As MessageLogStruct) As Boolean
        Dim oLog As New MessageLogRepository(m_RepositoryConnectionString)
        Return oLog.InsertLogEntry(message)
    End Function

    Public Function CountMessageLogs() As Integer
        Dim oLog As New MessageLogRepository(m_RepositoryConnectionString)
        Return oLog.WriteErrorLog()
    End Function

    ''' <summary>
    ''' The secondary log uses MessageLogRepository2 on the database connection string, not the
    ''' repository one, so it follows whichever string the database side was given.
    ''' </summary>
    Public Function ListSecondaryMessages(ByVal id As Integer, ByRef list As ArrayList) As Integer
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString)
        Return oLog.LoadModuleNames(id, list)
    End Function

    Public Function GetSecondaryMessageId(ByVal id As Integer, ByVal value1 As String, ByVal value2 As String, ByRef resultId As Integer) As Integer
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString)
        Return oLog.SaveEntry(id, value1, value2, resultId)
    End Function

    ''' <summary>
    ''' As with the main log, limit goes to the constructor. id, subId and the two filters go to
    ''' FindMessages in that order.
    ''' </summary>
    Public Function ListSecondaryMessageEntries(ByVal id As Integer, ByVal subId As Integer, ByVal limit As Integer, ByVal filter1 As String, ByVal filter2 As String, ByRef list As ArrayList) As Integer
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString, limit)
        Return oLog.FindMessages(id, subId, filter1, filter2, list)
    End Function

    Public Function AddSecondaryMessage(ByVal message As MessageLogStruct) As Boolean
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString)
        Return oLog.InsertMessage(message)
    End Function

    Public Function CountSecondaryMessages() As Integer
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString)
        Return oLog.WriteErrorLog()
    End Function

    ''' <summary>
    ''' Forwards only the id to RemoveEntries and returns its integer.
    ''' </summary>
    Public Function DeleteSecondaryMessage(ByVal id As Integer) As Integer
        Dim oLog As New MessageLogRepository2(m_DatabaseConnectionString)
        Return oLog.RemoveEntries(id)
    End Function

    ''' <summary>
    ''' Database-side manager calls pass resource string 19666, the key that selected
    ''' m_DatabaseConnectionString, together with that string.
    ''' </summary>
    Public Function ListDatabaseObjects(ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ListCatalogEntries(list)
    End Function

    Public Function ListDatabaseObjectEntries(ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ListCatalogNames(list)
    End Function

    Public Function FindDatabaseObjects(ByVal name As String, ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ListCatalogEntriesByName(name, list)
    End Function

    ''' <summary>
    ''' value1 and value2 are forwarded in order to ListCatalogEntriesFiltered; list is ByRef for
    ''' the result.
    ''' </summary>
    Public Function FindDatabaseObjectsByKey(ByVal value1 As String, ByVal value2 As String, ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ListCatalogEntriesFiltered(value1, value2, list)
    End Function

    Public Function FindDatabaseObjectsByName(ByVal name As String, ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ListCatalogItems(name, list)
    End Function

    ''' <summary>
    ''' connection is ByRef here, so values ReadDatabaseConnection sets on it reach the caller.
    ''' </summary>
    Public Function GetDatabaseConnection(ByRef connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ReadDatabaseConnection(connection)
    End Function

    Public Function AddDatabaseConnection(ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.OpenDatabaseConnection(connection)
    End Function

    Public Function RemoveDatabaseConnection(ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.CloseDatabaseConnection(connection)
    End Function

    ''' <summary>
    ''' Takes only an id, unlike the two methods above, and forwards it to RemoveCatalogEntry.
    ''' </summary>
    Public Function DeleteDatabaseConnection(ByVal id As Integer) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.RemoveCatalogEntry(id)
    End Function

    ''' <summary>
    ''' Both fields and list are ByRef, so the manager may change either one for the caller.
    ''' </summary>
    Public Function ListDatabaseConnectionsByTime(ByRef fields As IntegerFields, ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ReadSchemaObjects(fields, list)
    End Function

    ''' <summary>
    ''' Forwards id and name to GetTableChangesSince and returns the DateTime through ByRef time.
    ''' The next four getters follow the same shape with the view, procedure, function and trigger
    ''' queries in that order.
    ''' </summary>
    Public Function GetLastRunTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetTableChangesSince(id, name, time)
    End Function

    Public Function GetLastSyncTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetViewChangesSince(id, name, time)
    End Function

    Public Function GetLastCheckTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetProcedureChangesSince(id, name, time)
    End Function

    Public Function GetLastUpdateTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetFunctionChangesSince(id, name, time)
    End Function

    Public Function GetLastAccessTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetTriggerChangesSince(id, name, time)
    End Function

    ''' <summary>
    ''' Returns two outputs, code and text, both written by GetChangeRevision, plus its integer
    ''' status.
    ''' </summary>
    Public Function GetStatusAndCode(ByVal id As Integer, ByVal name As String, ByRef code As Integer, ByRef text As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetChangeRevision(id, name, code, text)
    End Function

    ''' <summary>
    ''' Only text is returned through ByRef, from GetChangeAuthor.
    ''' </summary>
    Public Function GetStatusMessage(ByVal id As Integer, ByVal name As String, ByRef text As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetChangeAuthor(id, name, text)
    End Function

    ''' <summary>
    ''' The remaining getters follow the same shape with the index, user, role, schema, sequence and
    ''' synonym queries in turn.
    ''' </summary>
    Public Function GetCreatedTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetIndexChangesSince(id, name, time)
    End Function

    Public Function GetModifiedTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetUserChangesSince(id, name, time)
    End Function

    Public Function GetCompletedTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetRoleChangesSince(id, name, time)
    End Function

    Public Function GetStartedTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetSchemaChangesSince(id, name, time)
    End Function

    Public Function GetFinishedTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetSequenceChangesSince(id, name, time)
    End Function

    Public Function GetScheduledTime(ByVal id As Integer, ByVal name As String, ByRef time As DateTime) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.GetSynonymChangesSince(id, name, time)
    End Function

    ''' <summary>
    ''' Every apply method from here passes the same m_Connection and m_Transaction, so all of them
    ''' receive the pair adopted by the second constructor. On an instance from the first
    ''' constructor both are Nothing.
    ''' </summary>
    Public Function ListRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyTableChanges(list, connection, m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' Same shape as the method above; only the Apply method called differs.
    ''' </summary>
    Public Function UpdateRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyViewChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function DeleteRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyProcedureChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function InsertRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyFunctionChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function MergeRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyTriggerChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function SyncRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyIndexChanges(list, connection, m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' list and connection go in ByVal, so the manager cannot replace the caller's list reference.
    ''' </summary>
    Public Function ValidateRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyUserChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function ArchiveRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyRoleChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function RestoreRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplySchemaChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function ExportRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplySequenceChanges(list, connection, m_Connection, m_Transaction)
    End Function

    Public Function ImportRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplySynonymChanges(list, connection, m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' Last of the apply group; like the others, it returns the manager's integer unchanged.
    ''' </summary>
    Public Function ReconcileRecordsWithConnections(ByVal list As ArrayList, ByVal connection As DatabaseConnectionStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.ApplyAssemblyChanges(list, connection, m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' Also receives the shared pair, so SyncDatabaseObjects runs under the same connection and
    ''' transaction as the apply calls before a commit or rollback.
    ''' </summary>
    Public Function LinkRecordToDatabase(ByVal connection As DatabaseConnectionStructure, ByVal name As String) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.SyncDatabaseObjects(connection, name, m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' name, flag and id are forwarded unchanged to CollectObjectScripts; list is ByRef for the
    ''' result.
    ''' </summary>
    Public Function FindObjectsByFilter(ByVal name As String, ByVal flag As Boolean, ByVal id As Integer, ByRef list As ArrayList) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.CollectObjectScripts(name, flag, id, list)
    End Function

    ''' <summary>
    ''' script is ByRef, so whatever BuildObjectScript sets on it reaches the caller.
    ''' </summary>
    Public Function GetSqlScript(ByVal name As String, ByVal id As Integer, ByRef script As SqlScriptStructure) As Integer
        Dim oManager As New DatabaseScriptManager(StringResolver.GetString(19666), m_DatabaseConnectionString)
        Return oManager.BuildObjectScript(name, id, script)
    End Function

    ''' <summary>
    ''' A DatabaseWriter on the database string receives the shared pair through CommitAndClose.
    ''' Call this after the apply and link methods that used the same pair.
    ''' </summary>
    Public Function CommitTransaction() As Integer
        Dim oWriter As New DatabaseWriter(m_DatabaseConnectionString)
        Return oWriter.CommitAndClose(m_Connection, m_Transaction)
    End Function

    ''' <summary>
    ''' The other way to end the shared work, handing the same pair to RollbackAndClose instead of
    ''' CommitAndClose.
    ''' </summary>
    Public Function RollbackTransaction() As Integer
        Dim oWriter As New DatabaseWriter(m_DatabaseConnectionString)
        Return oWriter.RollbackAndClose(m_Connection, m_Transaction)
    End Function

End Class
