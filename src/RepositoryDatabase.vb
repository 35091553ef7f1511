' Creates a SQL Server Compact repository file and fills it by running scripts read from the
' database whose connection string the constructor receives. PrepareRepository drives the main
' path. CreateRepositoryDatabase makes the .sdf file and stores its connection string in the
' definition. RunRepositoryScripts then loads object records, runs each object's script against
' the new file, and after each one loads and runs that object's item scripts. CompactDatabase and
' ResetDatabaseFile act on an existing file, and CreateRepository hands its work to
' RepositoryCreator. Results are 0 for success, -1 for failure with the text in pErrorMessage, and
' -2 when the target file already exists; the two load methods return row counts, and WriteLog
' writes progress and failures as log entries.
Imports System.Data.SqlServerCe
Imports System.Text
Imports SQLServer.SourceControl

Friend Class RepositoryDatabase
    ''' <summary>
    ''' Repository name used in the messages of LoadObjectList, LoadItems and RunObjectScripts; it
    ''' stays empty until PrepareRepository sets it.
    ''' </summary>
    Private objectName As String
    ''' <summary>
    ''' Database that the object and item scripts are read from and that WriteLog writes to; it is
    ''' separate from the repository file's connection string, which travels in the definition's
    ''' REPOSITORY_CONNECTION_STRING.
    ''' </summary>
    Private localConnectionString As String = ""

    Friend Sub New(ByVal pConnectionString As String)
        objectName = ""
        localConnectionString = pConnectionString
    End Sub

    ''' <summary>
    ''' The definition is passed ByRef so the trailing backslash and REPOSITORY_CONNECTION_STRING
    ''' set during creation reach the caller; the script runs read that connection string, so
    ''' creation has to come first.
    ''' </summary>
    Friend Function PrepareRepository(ByRef pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                      ByRef pErrorMessage As String) As Integer
        Dim output As Integer = 0

        ' Set before any load so that the messages from the load methods name this repository.
        objectName = pRepositoryDefinition.REPOSITORY_NAME

        output = CreateRepositoryDatabase(pRepositoryDefinition, pErrorMessage)

        ' Scripts run only after a fresh file is created, and their result becomes the return
        ' value. On -2 the existing file is another repository's and is left as it is. On -1,
        ' control falls through to the deletion below, and that code is returned unless the
        ' delete throws.
        If output > -1 Then
            output = RunRepositoryScripts(pRepositoryDefinition, pErrorMessage)
            Return output
        ElseIf output = -2 Then
            Return output
        End If

        ' REPOSITORY_DIRECTORY_PATH must not be empty after trimming, because Substring at index
        ' Length - 1 = -1 throws, and this line is outside the Try. For example, "C:\Repos"
        ' becomes "C:\Repos\", so the name "Main" gives the file "C:\Repos\Main.sdf".
        If Not pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Substring(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Length - 1, 1).Equals("\") Then
            pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH = pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & "\"
        End If

        Try
            ' Removes any file that CreateRepositoryDatabase left behind after its failure; the
            ' entry logged next records this cleanup, while the creation error was already logged
            ' by that method.
            If System.IO.File.Exists(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf") Then
                ' - se existir apagar
                System.IO.File.Delete(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf")
            End If

            WriteLog(0, StringResolver.GetString(17745),
                     "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(12147) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                     "RepositorytModel", StringResolver.GetString(12034),
                     StringResolver.GetString(27928), StringResolver.GetString(27928))
        Catch objException As Exception
            ' Logged and reported to the caller through pErrorMessage.
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(12086),
                     "RepositorytModel", StringResolver.GetString(12034),
                     StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message,
                     objException.StackTrace)
            pErrorMessage = StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message
            ' The result stays -1 when the cleanup fails too, but pErrorMessage now describes the
            ' delete failure rather than the creation failure.
            output = -1
        End Try

        Return output
    End Function

    ''' <summary>
    ''' The engine opens pConnectionString, not the string built from the definition; the built
    ''' string is stored in the definition only after Compact succeeds, so on failure the caller
    ''' keeps its earlier connection string.
    ''' </summary>
    Friend Function CompactDatabase(ByVal pConnectionString As String,
                                    ByRef pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                    ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim connectionString As String = ""
        Dim engine As SqlCeEngine

        engine = New SqlCeEngine()

        If Not pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Substring(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Length - 1, 1).Equals("\") Then
            pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH = pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & "\"
        End If

        ' With a password, the data source joins the path, the name, two resource strings and the
        ' password; without one it is path & name & ".sdf", e.g. "Data Source=C:\Repos\Main.sdf".
        If pRepositoryDefinition.REPOSITORY_PASSWORD.Trim.Length > 0 Then
            connectionString = "Data Source=" & pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim &
                               StringResolver.GetString(11404) & pRepositoryDefinition.REPOSITORY_PASSWORD.Trim & StringResolver.GetString(11509)
        Else
            connectionString = "Data Source=" & pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf"
        End If

        Try
            engine.LocalConnectionString = pConnectionString

            ' An empty data source compacts the repository in place under the new password.
            engine.Compact("Data source=;Password=" & pRepositoryDefinition.REPOSITORY_PASSWORD.Trim)

            pRepositoryDefinition.REPOSITORY_CONNECTION_STRING = connectionString

            WriteLog(0, StringResolver.GetString(17745),
                     "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(11334) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                     "RepositorytModel", StringResolver.GetString(11374),
                     StringResolver.GetString(27928), StringResolver.GetString(27928))
        Catch objException As Exception
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(11282),
                     "RepositorytModel", StringResolver.GetString(11374),
                     StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message,
                     objException.StackTrace)

            pErrorMessage = StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message
            output = -1
            ' The Finally block still disposes the engine after this Return, as it does on the
            ' success path.
            Return output
        Finally
            engine.Dispose()
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' pConnectionString is used as the file name stem, and pdirectoryPath is joined to it without
    ''' adding a separator, so the directory must end in "\": "C:\Repos\" and "Main" give
    ''' "C:\Repos\Main.sdf". A missing file is not an error: 0 is returned and the reset is still
    ''' logged.
    ''' </summary>
    Friend Function ResetDatabaseFile(ByVal pConnectionString As String, pdirectoryPath As String, ByRef pErrorMessage As String) As Integer
        Dim output As Integer

        Try
            If System.IO.File.Exists(pdirectoryPath.Trim & pConnectionString.Trim & ".sdf") = True Then
                ' - se existir apagar
                System.IO.File.Delete(pdirectoryPath.Trim & pConnectionString.Trim & ".sdf")
            End If

            WriteLog(0, StringResolver.GetString(17745),
                     "Repository " & pConnectionString.Trim & StringResolver.GetString(11315) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                     "RepositorytModel", StringResolver.GetString(11374),
                     StringResolver.GetString(27928), StringResolver.GetString(27928))

        Catch objException As Exception
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(11738),
                     "RepositorytModel", StringResolver.GetString(11771),
                     StringResolver.GetString(11479) & pConnectionString.Trim & ". " & objException.Message,
                     objException.StackTrace)
            pErrorMessage = StringResolver.GetString(11479) & pConnectionString.Trim & ". " & objException.Message
            output = -1
            Return output
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 after creating the file, -2 if the file already exists, and -1 on failure. Only
    ''' the first result leads PrepareRepository to run scripts.
    ''' </summary>
    Private Function CreateRepositoryDatabase(ByRef pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                             ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim connectionString As String = ""
        Dim engine As SqlCeEngine

        engine = New SqlCeEngine()

        If Not pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Substring(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Length - 1, 1).Equals("\") Then
            pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH = pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & "\"
        End If

        If pRepositoryDefinition.REPOSITORY_PASSWORD.Trim.Length > 0 Then
            connectionString = "Data Source=" & pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim &
                               StringResolver.GetString(11404) & pRepositoryDefinition.REPOSITORY_PASSWORD.Trim & StringResolver.GetString(11509)
        Else
            connectionString = "Data Source=" & pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf"
        End If

        Try
            ' An existing file is left untouched. Returning inside the Try still runs the Finally
            ' that disposes the engine.
            If System.IO.File.Exists(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf") Then
                output = -2
                Return output
            End If

            engine.LocalConnectionString = connectionString

            engine.CreateDatabase()
            ' Recorded only after CreateDatabase succeeds. RunObjectScripts and RunItemScripts
            ' execute every script through this string.
            pRepositoryDefinition.REPOSITORY_CONNECTION_STRING = connectionString

            WriteLog(0, StringResolver.GetString(17745),
                     "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(11759) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                     "RepositorytModel", StringResolver.GetString(11663),
                     StringResolver.GetString(27928), StringResolver.GetString(27928))
        Catch objException As Exception
            ' Any file present here is deleted, including one that CreateDatabase finished before
            ' the log write threw, so a retry does not stop at the -2 check.
            If System.IO.File.Exists(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf") Then
                System.IO.File.Delete(pRepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim & pRepositoryDefinition.REPOSITORY_NAME.Trim & ".sdf")
            End If
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(11691),
                     "RepositorytModel", StringResolver.GetString(11663),
                     StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message,
                     objException.StackTrace)

            pErrorMessage = StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message
            output = -1
            Return output
        Finally
            engine.Dispose()
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' ByVal is enough here because the definition is only read. If there are no object rows,
    ''' nothing runs and the result is still 0.
    ''' </summary>
    Private Function RunRepositoryScripts(ByVal pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                             ByRef pErrorMessage As String) As Integer
        Dim repositoryList = New ArrayList

        ' The check is <= -1 rather than <= 0, so an empty object list counts as success.
        If LoadObjectList(repositoryList, pErrorMessage) <= -1 Then
            Return -1
        End If

        If RunObjectScripts(pRepositoryDefinition, repositoryList, pErrorMessage) <= -1 Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Reads object rows from localConnectionString. Description holds the script that
    ''' RunObjectScripts executes, and Key selects the object's items. pObjectList is replaced only
    ''' after every row is read, so a mid-read failure leaves the caller's list as it was; the
    ''' result is the row count or -1.
    ''' </summary>
    Private Function LoadObjectList(ByRef pObjectList As ArrayList, ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim objectList As ArrayList
        Dim sql As StringBuilder
        Dim dataAccess As SqlCeDataAccess
        Dim count As Integer = 0
        Dim record As KeyedRecord
        Dim reader As SqlCeDataReader = Nothing

        sql = New StringBuilder()
        objectList = New ArrayList()
        dataAccess = New SqlCeDataAccess()

        ' The query text comes from four resource fragments appended with no separator, so each
        ' fragment has to carry its own spacing.
        sql.Append(StringResolver.GetString(11584))
        sql.Append(StringResolver.GetString(11633))
        sql.Append(StringResolver.GetString(11545))
        sql.Append(StringResolver.GetString(11527))

        Try
            reader = dataAccess.QueryReader(localConnectionString, sql.ToString.Trim)

            While reader.Read()
                record = New KeyedRecord()
                ' An empty or non-numeric key, including a null column whose ToString gives an
                ' empty string, throws here, and the Catch turns that into -1.
                record.Key = Convert.ToInt32(reader(StringResolver.GetString(11556)).ToString.Trim)
                record.Code = reader(StringResolver.GetString(13021)).ToString.Trim
                record.Description = reader(StringResolver.GetString(13005)).ToString.Trim
                objectList.Add(record)
                count += 1
            End While

            pObjectList = objectList

            reader.Close()
            reader.Dispose()
            output = count
        Catch objException As Exception
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(13040),
                     "RepositorytModel", StringResolver.GetString(12941),
                     StringResolver.GetString(11479) & objectName & ". " & objException.Message,
                     objException.StackTrace)
            pErrorMessage = StringResolver.GetString(11479) & objectName & ". " & objException.Message
            output = -1
        Finally
            ' On the failure path this is the only place the reader is closed; on success it
            ' repeats the close already done in the Try.
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Handles objects in list order: run the object's script, then load and run its items, then
    ''' log progress. The first failure returns -1 and leaves the scripts already executed in place.
    ''' PrepareRepository returns this result directly without deleting the file, so a failed run
    ''' leaves a partly built repository.
    ''' </summary>
    Private Function RunObjectScripts(ByVal pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                      ByVal pObjectList As ArrayList,
                                      ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim itemList As ArrayList
        Dim dataAccess As SqlCeDataAccess
        Dim script As String

        script = ""
        ' Reused across iterations. LoadItems replaces it with a new list whenever it succeeds,
        ' even with zero rows, so one object's items never run again for the next object.
        itemList = New ArrayList()
        dataAccess = New SqlCeDataAccess()

        For Each record As KeyedRecord In pObjectList
            Try
                script = record.Description

                dataAccess.ExecuteWithParameters(pRepositoryDefinition.REPOSITORY_CONNECTION_STRING, script, Nothing)

                If LoadItems(record.Key, itemList, pErrorMessage) <= -1 Then
                    output = -1
                    Return output
                End If

                ' This check is equivalent to <= -1, because RunItemScripts returns only 0 or -1.
                If RunItemScripts(pRepositoryDefinition, itemList, pErrorMessage) < 0 Then
                    output = -1
                    Return output
                End If

                WriteLog(0, StringResolver.GetString(17745),
                         "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(12973) & record.Code & StringResolver.GetString(12147) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                         "RepositorytModel", StringResolver.GetString(12882),
                         StringResolver.GetString(27928), StringResolver.GetString(27928))
            Catch objException As Exception
                ' LoadItems and RunItemScripts catch their own exceptions and report through
                ' return codes, so this handles failures of the object script itself or of the
                ' progress log write.
                WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(12920),
                         "RepositorytModel", StringResolver.GetString(12882),
                         StringResolver.GetString(11479) & objectName & StringResolver.GetString(12819) & record.Code & ". " & objException.Message,
                         objException.StackTrace)
                ' The log entry names objectName and the object's code, while the returned message
                ' names only the repository.
                pErrorMessage = StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME & ". " & objException.Message
                output = -1
                Return output
            End Try
        Next

        ' Reached only when every object and item script succeeded, including when the object list
        ' was empty.
        WriteLog(0, StringResolver.GetString(17745),
                 "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(12803) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                 "RepositorytModel", StringResolver.GetString(12882),
                 StringResolver.GetString(27928), StringResolver.GetString(27928))

        Return 0
    End Function

    ''' <summary>
    ''' Reads the item rows for one object key. Label holds the script text, and Length appears only
    ''' in failure messages. Like LoadObjectList, it replaces pItemList only after a full read and
    ''' returns the row count or -1.
    ''' </summary>
    Private Function LoadItems(ByVal pKey As Integer, ByRef pItemList As ArrayList, ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim itemList As ArrayList
        Dim sql As StringBuilder
        Dim dataAccess As SqlCeDataAccess
        Dim count As Integer = 0
        Dim item As ItemRecord
        Dim reader As SqlCeDataReader = Nothing

        sql = New StringBuilder()
        itemList = New ArrayList()
        dataAccess = New SqlCeDataAccess()

        sql.Append(StringResolver.GetString(13264))
        sql.Append(StringResolver.GetString(13254))
        sql.Append(StringResolver.GetString(13294))
        sql.Append(StringResolver.GetString(13199))
        ' The key is appended as integer text, so key 7 adds "7" to the last fragment; since pKey
        ' is an Integer, only digits and a possible minus sign enter the SQL.
        sql.Append(StringResolver.GetString(13222) & pKey.ToString.Trim)

        Try
            reader = dataAccess.QueryReader(localConnectionString, sql.ToString.Trim)

            While reader.Read()
                item = New ItemRecord()
                ' An empty or non-numeric index or length value throws on this line or the next,
                ' and the Catch turns that into -1.
                item.Index = Convert.ToInt32(reader(StringResolver.GetString(13081)).ToString.Trim)
                item.Length = CInt(reader(StringResolver.GetString(13123)).ToString.Trim)
                item.Label = reader(StringResolver.GetString(13171)).ToString.Trim
                itemList.Add(item)
                count += 1
            End While

            pItemList = itemList

            reader.Close()
            reader.Dispose()
            output = count
        Catch objException As Exception
            WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(13079),
                     "RepositorytModel", StringResolver.GetString(13093),
                     StringResolver.GetString(11479) & objectName & ". " & objException.Message,
                     objException.StackTrace)
            pErrorMessage = StringResolver.GetString(11479) & objectName & ". " & objException.Message
            output = -1
        Finally
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Runs each item's Label as a script against the repository, in list order. The counter counts
    ''' successful runs, so the nth progress entry carries n. The first failure logs that item's
    ''' Length and returns -1, leaving earlier item scripts applied; an empty list returns 0 and
    ''' logs nothing.
    ''' </summary>
    Private Function RunItemScripts(ByVal pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                    ByVal pItemList As ArrayList,
                                    ByRef pErrorMessage As String) As Integer
        Dim output As Integer
        Dim counter As Integer = 0
        Dim result As Integer = 0
        Dim dataAccess As SqlCeDataAccess
        Dim script As String

        script = ""
        dataAccess = New SqlCeDataAccess()

        For Each item As ItemRecord In pItemList
            Try
                script = item.Label

                result = dataAccess.ExecuteWithParameters(pRepositoryDefinition.REPOSITORY_CONNECTION_STRING.Trim, script, Nothing)
                counter += 1

                WriteLog(0, StringResolver.GetString(17745),
                         "Repository " & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(12542) & counter.ToString.Trim & StringResolver.GetString(3098) & DateTime.Now.ToString.Trim & StringResolver.GetString(12058),
                         "RepositorytModel", StringResolver.GetString(12429),
                         StringResolver.GetString(27928), StringResolver.GetString(27928))
            Catch objException As Exception
                WriteLog(0, StringResolver.GetString(17747), StringResolver.GetString(12920),
                         "RepositorytModel", StringResolver.GetString(12461),
                         StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME.Trim & StringResolver.GetString(12367) & item.Length.ToString.Trim & ". " & objException.Message,
                         objException.StackTrace)
                pErrorMessage = StringResolver.GetString(11479) & pRepositoryDefinition.REPOSITORY_NAME.Trim & ". " & objException.Message
                output = -1
                Return output
            End Try
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Public, but the class is Friend, so it can be called only from within the assembly. It
    ''' passes this instance's connection string to RepositoryCreator and does not use the
    ''' PrepareRepository path above.
    ''' </summary>
    Public Function CreateRepository(ByVal pRepositoryDefinition As Structures.RepositoryDefinitionStructure,
                                     ByRef pErrorMessage As String) As Integer
        Dim creator As New RepositoryCreator(localConnectionString)
        Return creator.CreateRepository(pRepositoryDefinition, pErrorMessage)
    End Function

    ''' <summary>
    ''' Every call in this class passes 0 as the key, resource 17745 for progress entries, resource
    ''' 17747 for failures, and "RepositorytModel" as the module name. Every caller ignores the
    ''' result, so a failed insert never changes a method's outcome.
    ''' </summary>
    Private Function WriteLog(ByVal pConnectionKey As Integer,
                              ByVal pMessageTypeCode As String,
                              ByVal pGenericMessage As String,
                              ByVal pModuleName As String,
                              ByVal pModuleMethod As String,
                              ByVal pExceptionMessage As String,
                              ByVal pStackTrace As String) As Integer
        Dim logEntry As Structures.MessageLog.MessageLogStruct
        ' A new MessageLogRepository is created on localConnectionString for each entry, so
        ' entries go to the script source database, not to the repository file.
        Dim logRepository As New MessageLogRepository(localConnectionString)

        logEntry = New Structures.MessageLog.MessageLogStruct()
        logEntry.DATABASE_CONNECTION_KEY = pConnectionKey
        logEntry.MESSAGE_TYPE_CODE = pMessageTypeCode
        logEntry.GENERIC_MESSAGE = pGenericMessage
        logEntry.MODULE_NAME = pModuleName
        logEntry.MODULE_METHOD = pModuleMethod
        logEntry.ERROR_EXCEPTION_MESSAGE = pExceptionMessage
        logEntry.ERROR_EXCEPTION_STACK_TRACE = pStackTrace

        If logRepository.InsertLogEntry(logEntry) Then
            Return 0
        End If

        Return -1
    End Function
End Class
