''' <summary>
''' Counts or scripts the sequences of a SQL Server database whose definition is newer than the
''' source-control document stored under the same name for the connection key, or that have no
''' stored document yet. CountModifiedSequences and GetSequenceScripts follow the same path: test
''' the connection, open an SMO Server with either SQL or integrated login, walk the database's
''' Sequences collection, and ask SelectSourceControlDocumentLastModifiedDateByKeyType for each
''' sequence's stored date. A failed connection test or date lookup returns -1 at once. An exception
''' is written to the message log through DoTransaction and also returns -1. The server name given
''' to the constructor is passed to the connection tester, the data-access object and the message
''' log repository.
''' </summary>
Friend Class SequenceScriptReader

    ''' <summary>
    ''' Used only to build the helper objects. The SMO server that is read is built from the
    ''' connection structure instead.
    ''' </summary>
    Private zServer As String = ""

    Public Sub New(ByVal sServer As String)
        zServer = sServer
    End Sub

    ''' <summary>
    ''' Count the Sql Server Sequences changed since the last stored document, use Server, Database and Database Connection Key
    ''' </summary>
    ''' <param name="goStructDbConnection">SQLServer Structure</param>
    ''' <param name="glNumberOfFilesWithOutErrors">Integer, return the number of changed Sequences</param>
    ''' <returns>Integer value -> Success = Number Of changed Sequences; Failed -1</returns>
    ''' <remarks></remarks>
    Friend Function CountModifiedSequences(ByVal goStructDbConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
                                           ByRef glNumberOfFilesWithOutErrors As Integer) As Integer
        ' Starts at 0 and grows by one for each sequence that qualifies.
        Dim iTotalFiles As Integer
        Dim iKey As Integer
        Dim zSqlServer As String = ""
        Dim goSQLServerSmo As Microsoft.SqlServer.Management.Smo.Server
        Dim gcAuthentication As Char

        Dim goScriptGenerator As Microsoft.SqlServer.Management.Smo.Scripter
        Dim goScriptSequenceGenerator As Microsoft.SqlServer.Management.Smo.Sequence
        Dim oCollectionSequence As Microsoft.SqlServer.Management.Smo.SequenceCollection
        Dim oCtrSequences As Integer
        ' Filled by reference by the date lookup for each sequence in the loop.
        Dim dtLastModifiedDocument As DateTime = Nothing
        Dim oDataSourceControl As ServerConnectionTester

        oDataSourceControl = New ServerConnectionTester(zServer)

        goScriptGenerator = New Microsoft.SqlServer.Management.Smo.Scripter

        Try

            ' A negative test result stops before any SMO work, and the ByRef count is left as the
            ' caller passed it.
            If Not oDataSourceControl.TestConnection(goStructDbConnection) >= 0 Then
                CountModifiedSequences = -1
                Exit Function
            End If

            ' The full SMO server name is the host, a separator from the resolver, and the
            ' instance name.
            zSqlServer = goStructDbConnection.SERVER & StringResolver.GetString(12097) & goStructDbConnection.SQL_SERVER_INSTANCE

            iKey = goStructDbConnection.KEY
            goSQLServerSmo = New Microsoft.SqlServer.Management.Smo.Server(zSqlServer)
            gcAuthentication = goStructDbConnection.WINDOWS_AUTHENTICATION

            ' When the authentication flag equals the resolver's character, the code uses SQL
            ' login with the stored user and password; any other value uses integrated security.
            If gcAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                ' Initialize the ServerConnection object for login authentication
                goSQLServerSmo.ConnectionContext.LoginSecure = False
                goSQLServerSmo.ConnectionContext.Login = goStructDbConnection.USER_ID
                goSQLServerSmo.ConnectionContext.Password = goStructDbConnection.PASSWORD
            Else
                goSQLServerSmo.ConnectionContext.LoginSecure = True
            End If

            ' This Scripter replaces the one made before the Try, and its Server property is the
            ' route to the database below.
            goScriptGenerator = New Microsoft.SqlServer.Management.Smo.Scripter(goSQLServerSmo)

            'Sequence Smo Script Parameters
            goScriptGenerator.Options.ScriptDrops = False
            goScriptGenerator.Options.WithDependencies = True
            goScriptGenerator.Options.Indexes = True
            goScriptGenerator.Options.DriAllConstraints = True

            ' The database is looked up by the name in the connection structure.
            oCollectionSequence = goScriptGenerator.Server.Databases.Item(goStructDbConnection.DATABASE).Sequences

            For Each goScriptSequenceGenerator In oCollectionSequence

                ' The lookup returns -1 on failure, -2 when no document is stored for this name,
                ' and 0 when a date was found.
                oCtrSequences = SelectSourceControlDocumentLastModifiedDateByKeyType(iKey, goScriptSequenceGenerator.Name, dtLastModifiedDocument)

                If oCtrSequences = -1 Then
                    CountModifiedSequences = -1
                    Exit Function
                End If

                ' A sequence counts when it has no stored document or SMO reports it changed after
                ' the stored date. For example, stored 10:00 and modified 10:05 counts, while
                ' modified 09:59 does not. VB's Or evaluates both sides.
                If oCtrSequences = -2 Or goScriptSequenceGenerator.DateLastModified > dtLastModifiedDocument Then
                    iTotalFiles += 1
                End If

            Next

            ' On success the same count goes to both the ByRef argument and the return value.
            glNumberOfFilesWithOutErrors = iTotalFiles
            CountModifiedSequences = iTotalFiles

        Catch ex As Exception
            ' Select Case True with only Case Else always runs its body.
            Select Case True
                Case Else
                    ' The log call's own result is ignored, and -1 is returned either way.
                    DoTransaction(goStructDbConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(87156), StringResolver.GetString(87041), StringResolver.GetString(87075), ex.Message, ex.StackTrace)
                    CountModifiedSequences = -1
            End Select
        End Try

    End Function

    ''' <summary>
    ''' Select a group of SQL Server Sequence to get Script
    ''' </summary>
    ''' <param name="goStructDbConnection">Structure</param>
    ''' <param name="go_als_SourceControl">A reference to the collection of SQL Server Sequence</param>
    ''' <returns>Integer value 0 success, Not 0 fail</returns>
    ''' <remarks></remarks>
    Friend Function GetSequenceScripts(ByVal goStructDbConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure, ByRef go_als_SourceControl As ArrayList) As Integer
        Dim gcAuthentication As Char
        Dim iKey As Integer
        Dim goSQLServerSmo As Microsoft.SqlServer.Management.Smo.Server
        Dim goScriptGenerator As Microsoft.SqlServer.Management.Smo.Scripter
        Dim goScriptSequenceGenerator As Microsoft.SqlServer.Management.Smo.Sequence
        Dim go_col_Script As System.Collections.Specialized.StringCollection
        Dim godrScript As String
        Dim goSqlStruct As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure
        Dim gosbTextFile As New System.Text.StringBuilder
        Dim go_als_Files As ArrayList
        Dim oCollectionSequence As Microsoft.SqlServer.Management.Smo.SequenceCollection
        Dim oCtrSequences As Integer
        Dim dtLastModifiedDocument As DateTime = Nothing
        Dim zSqlServer As String = ""
        Dim oDataSourceControl As ServerConnectionTester

        ' The caller's list is replaced only after the loop succeeds, so on any failure the caller
        ' keeps the list it passed in.
        go_als_Files = New ArrayList

        oDataSourceControl = New ServerConnectionTester(zServer)

        goScriptGenerator = New Microsoft.SqlServer.Management.Smo.Scripter

        ' Case Else is the only branch, so the Try always runs.
        Select Case True
            Case Else
                Try

                    If Not oDataSourceControl.TestConnection(goStructDbConnection) >= 0 Then
                        GetSequenceScripts = -1
                        Exit Function
                    End If

                    zSqlServer = goStructDbConnection.SERVER & StringResolver.GetString(12097) & goStructDbConnection.SQL_SERVER_INSTANCE

                    iKey = goStructDbConnection.KEY
                    goSQLServerSmo = New Microsoft.SqlServer.Management.Smo.Server(zSqlServer)
                    gcAuthentication = goStructDbConnection.WINDOWS_AUTHENTICATION

                    If gcAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
                        ' Initialize the ServerConnection object for login authentication
                        goSQLServerSmo.ConnectionContext.LoginSecure = False
                        goSQLServerSmo.ConnectionContext.Login = goStructDbConnection.USER_ID
                        goSQLServerSmo.ConnectionContext.Password = goStructDbConnection.PASSWORD
                    Else
                        goSQLServerSmo.ConnectionContext.LoginSecure = True
                    End If

                    goScriptGenerator = New Microsoft.SqlServer.Management.Smo.Scripter(goSQLServerSmo)

                    'Sequence Smo Script Parameters
                    goScriptGenerator.Options.ScriptDrops = False
                    ' Dependencies, indexes and constraints are turned off so each script holds
                    ' only the sequence's own statements.
                    goScriptGenerator.Options.WithDependencies = False
                    goScriptGenerator.Options.Indexes = False
                    goScriptGenerator.Options.DriAllConstraints = False

                    oCollectionSequence = goScriptGenerator.Server.Databases.Item(goStructDbConnection.DATABASE).Sequences

                    For Each goScriptSequenceGenerator In oCollectionSequence

                        go_col_Script = New System.Collections.Specialized.StringCollection
                        ' Script takes an array of URNs. Passing one URN yields the statements for
                        ' just this sequence.
                        go_col_Script = goScriptGenerator.Script(New Microsoft.SqlServer.Management.Sdk.Sfc.Urn() {goScriptSequenceGenerator.Urn})
                        ' The builder is reused across sequences, so it is cleared to keep the
                        ' previous sequence's text out.
                        gosbTextFile.Clear()

                        For Each godrScript In go_col_Script
                            ' Statements are joined with one space each. Two statements A and B
                            ' become "A B ", and the trailing space is trimmed when the script is
                            ' stored.
                            gosbTextFile.Append(godrScript & Space(1))
                        Next

                        oCtrSequences = SelectSourceControlDocumentLastModifiedDateByKeyType(iKey, goScriptSequenceGenerator.Name, dtLastModifiedDocument)

                        ' A lookup failure abandons every script collected so far and returns -1.
                        If oCtrSequences = -1 Then
                            GetSequenceScripts = -1
                            Exit Function
                        End If

                        ' Same rule as the count: no stored document, or the SMO modification date
                        ' is later than the stored one.
                        If oCtrSequences = -2 Or goScriptSequenceGenerator.DateLastModified > dtLastModifiedDocument Then
                            goSqlStruct = New SQLServer.SourceControl.Structures.SMO.SqlScriptStructure
                            With goSqlStruct
                                ' Schema and name are trimmed, and the module type is a fixed
                                ' resolver string shared by every entry.
                                .SQL_SCHEMA_NAME = goScriptSequenceGenerator.Schema.ToString.Trim
                                .SQL_MODULE_NAME = goScriptSequenceGenerator.Name.ToString.Trim
                                .SQL_MODULE_TYPE = StringResolver.GetString(25915)
                                .SQL_SCRIPT = gosbTextFile.ToString.Trim
                            End With
                            ' Adding structure to Array List
                            go_als_Files.Add(goSqlStruct)
                        End If

                    Next

                    ' The caller's reference now points at the new list holding only qualifying
                    ' sequences, which may be empty.
                    go_als_SourceControl = go_als_Files
                    Return 0

                Catch ex As Exception
                    Select Case True
                        Case Else
                            ' The exception is logged under the connection key, with resolver
                            ' strings for the message type, message, module and method. The method
                            ' then returns -1.
                            DoTransaction(goStructDbConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(87491), StringResolver.GetString(87041), StringResolver.GetString(87451), ex.Message, ex.StackTrace)
                            GetSequenceScripts = -1
                            Exit Function
                    End Select

                End Try

        End Select

    End Function

    ''' <summary>
    ''' Select the last modified date of a source control document by key and name
    ''' </summary>
    ''' <param name="iKey">Database Connection Key</param>
    ''' <param name="zSqlDataTypeName">Name of the SQL Server object</param>
    ''' <param name="dtDocumentLastModified">Returns the last modified date of the document</param>
    ''' <returns>-1 failed
    ''' -2 no rows
    ''' 0 success</returns>
    ''' <remarks></remarks>
    Private Function SelectSourceControlDocumentLastModifiedDateByKeyType(ByVal iKey As Integer, ByVal zSqlDataTypeName As String, ByRef dtDocumentLastModified As DateTime) As Integer
        Dim oData As SourceControlDataAccess

        ' A new data-access object is made for each call, so each sequence in a loop gets its own.
        oData = New SourceControlDataAccess(StringResolver.GetString(19666), zServer)

        ' The status code from GetModifiedTime is passed straight through, and the date comes back
        ' in the ByRef argument.
        SelectSourceControlDocumentLastModifiedDateByKeyType = oData.GetModifiedTime(iKey, zSqlDataTypeName, dtDocumentLastModified)

    End Function

    ''' <summary>
    ''' Insert a single row on the message log
    ''' </summary>
    ''' <returns>-1 failed
    ''' 0 success</returns>
    ''' <remarks></remarks>
    Private Function DoTransaction(ByVal iKey As Integer,
                                   ByVal zMessageTypeCode As String,
                                   ByVal zGenericMessage As String,
                                   ByVal zModuleName As String,
                                   ByVal zModuleMethod As String,
                                   ByVal zExceptionMessage As String,
                                   ByVal zExceptionStackTrace As String) As Integer
        Dim oStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        ' The repository uses the same server name as the other helpers.
        Dim oMessageLog As New MessageLogRepository2(zServer)

        oStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        With oStruct
            .DATABASE_CONNECTION_KEY = iKey
            .MESSAGE_TYPE_CODE = zMessageTypeCode
            .GENERIC_MESSAGE = zGenericMessage
            .MODULE_NAME = zModuleName
            .MODULE_METHOD = zModuleMethod
            .ERROR_EXCEPTION_MESSAGE = zExceptionMessage
            .ERROR_EXCEPTION_STACK_TRACE = zExceptionStackTrace
        End With

        ' Maps InsertMessage's Boolean result to 0 for an inserted row and -1 otherwise.
        If oMessageLog.InsertMessage(oStruct) Then
            Return 0
        End If

        Return -1

    End Function

End Class
