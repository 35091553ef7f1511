' A WPF page that lets the user pick a server, an optional instance and a database from lists read
' out of the repository store, choose object types or the all-objects checkbox, and then script
' those objects and store them in the repository on a worker thread. Loaded fills the server list,
' and three SelectionChanged handlers fill the next list down one level at a time. Submit
' validates the picks, resolves the connection by key, checks that objects can be counted, and
' starts the worker. The worker counts, imports type by type, then commits or rolls back, updating
' the UI only through Dispatcher.Invoke. Guard flags stop handlers from reacting to lists being
' changed in code, and bolTransactionStarted is shared between the worker and the store helpers.
Imports SQLServer.SourceControl.Structures.SMO
Imports SQLServer.SourceControl.Structures.MessageLog
Imports SQLServer.SourceControl.Structures

Imports System.Windows


Namespace SQLServer.SourceControl
Partial Public Class DatabaseObjectImportPage
    Inherits System.Windows.Controls.Page


#Region "Custom Resources"

    'CORRESPONDING DB
    Private objRepository As RepositoryDefinitionStructure

#End Region


#Region "Class Level Resources"

    'CLASS STATE
    Private bolResetting As Boolean
    ''' <summary>
    ''' Raised and lowered together with bolResetting inside ResetList while a list is cleared.
    ''' </summary>
    Private bolClearing As Boolean
    ''' <summary>
    ''' True while BuildSQLServerInstancesComboBox fills the instance list, so the SelectionChanged
    ''' raised by its placeholder selection returns early in LoadSQLServerInstances_Handler.
    ''' </summary>
    Private bolBuildingInstances As Boolean
    ''' <summary>
    ''' True while BuildDatabasesComboBox fills the database list, so the SelectionChanged raised by
    ''' its placeholder selection returns early in GetSelectedRepositories_Handler.
    ''' </summary>
    Private bolBuildingDatabases As Boolean
    ''' <summary>
    ''' Shared by the worker thread and the Store*Scripts helpers. It is cleared when an import mode
    ''' starts and set True after the first successful store of a run. It decides the Boolean passed
    ''' to the data-access constructor, and whether a failed run calls RollbackImport.
    ''' </summary>
    Private bolTransactionStarted As Boolean
    Private fileState As Integer
    ''' <summary>
    ''' Server name read from SettingsStore on load. btnSubmit_Handler uses it to build the wrapper
    ''' that counts objects before the worker is started.
    ''' </summary>
    Private strSourceControlServer As String

#End Region


#Region "Constructor"


    ''' <summary>
    ''' Fields are set before InitializeComponent, so any handler that runs while the markup loads
    ''' sees lowered guard flags and a non-null repository structure. LoadFile later replaces
    ''' objRepository with the one held in settings.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        bolResetting = False
        bolClearing = False
        bolBuildingInstances = False
        bolBuildingDatabases = False
        bolTransactionStarted = False

        'INTIAL FILE STATE
        fileState = 0

        strSourceControlServer = ""

        objRepository = New RepositoryDefinitionStructure

        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Handles every Loaded event, and WPF can raise Loaded more than once, so the page is rebuilt
    ''' from SettingsStore each time. There are three outcomes. With no repository name, a
    ''' placeholder name is shown and every control is disabled. With a successful server read, only
    ''' the server list is enabled and filled. With a failed read, everything stays disabled and a
    ''' red message is shown.
    ''' </summary>
    Private Sub LoadFile(ByVal sender As Object, ByVal routedArguments As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim arrAvailableRepositories As New ArrayList
        Dim objSettings As New SettingsStore

        ' Hands this page to ViewRouter with the Comments setting, upper-cased and trimmed, before
        ' any list or control state is prepared.
        Me.SetCallerDefaultPanel()

        strSourceControlServer = objSettings.ServerName
        fileState = 0

        'GET THE DEFAULT REPOSITORY
        objRepository = CType(objSettings.ExtraValue, RepositoryDefinitionStructure)

        ' A Nothing repository name means no repository is selected. The else branch shows the
        ' resolved placeholder name and leaves all four lists, the checkbox and submit disabled.
        If objRepository.REPOSITORY_NAME IsNot Nothing Then

            'SET CURRENT REPOSITORY NAME ON FORM
            Me.SetCurrentlySelectedRepository(objRepository.REPOSITORY_NAME)

            'GET AVAILABLE REPOSITORIES
            If Me.GetRepositoriesForImport(arrAvailableRepositories) > -1 Then
                ' A result above -1 is success. Only the server list is enabled; the instance,
                ' database and object lists wait for the selection handlers below.
                Me.ResetList(1)
                Me.ResetList(2)
                Me.ResetList(3)
                Me.ClearStatusNotes()
                Me.EnableControl(1)
                Me.DisableControl(2)
                Me.DisableControl(3)
                Me.DisableControl(4)
                Me.DisableAllCheckbox()
                Me.DisableSubmitButton()
                ' Built last. BuildServerComboBox selects placeholder row 0, and the
                ' SelectionChanged this raises returns early in LoadDatabaseObjects_Handler. An
                ' empty server list is disabled again inside the builder.
                Me.BuildServerComboBox(arrAvailableRepositories)
            Else
                Me.ResetList(1)
                Me.ResetList(2)
                Me.ResetList(3)
                Me.ClearStatusNotes()
                Me.DisableControl(1)
                Me.DisableControl(2)
                Me.DisableControl(3)
                Me.DisableControl(4)
                Me.DisableAllCheckbox()
                Me.DisableSubmitButton()
                ' The 17747 state makes SetDefaultMessage paint the label red; the same state key
                ' is used for every error message on this page.
                Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(22136))
            End If

        Else
            Me.SetCurrentlySelectedRepository(StringResolver.GetString(18548))
            Me.ResetList(1)
            Me.ResetList(2)
            Me.ResetList(3)
            Me.ClearStatusNotes()
            Me.DisableControl(1)
            Me.DisableControl(2)
            Me.DisableControl(3)
            Me.DisableControl(4)
            Me.DisableAllCheckbox()
            Me.DisableSubmitButton()
        End If

    End Sub


#End Region


#Region "Event Routines"

    ''' <summary>
    ''' Runs when the server choice changes. The instance and database lists are cleared and
    ''' everything below the server list is disabled before any guard is checked, so a reset or a
    ''' placeholder pick still leaves the lower levels empty. A real server row with instances fills
    ''' the instance list. A server with no instances skips that level and loads its databases
    ''' directly.
    ''' </summary>
    Private Sub LoadDatabaseObjects_Handler(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstServers.SelectionChanged

        Dim arrRepositoryList As ArrayList
        Dim objSelectedItem As Windows.Controls.ListBoxItem
        Dim strSelectedServer As String = ""

        arrRepositoryList = New ArrayList
        objSelectedItem = New Windows.Controls.ListBoxItem
        Me.clstSqlServerInstances.Items.Clear()
        Me.clstDatabases.Items.Clear()
        Me.ResetList(2)
        Me.ResetList(3)
        Me.ClearStatusNotes()
        Me.DisableControl(2)
        Me.DisableControl(3)
        Me.DisableControl(4)
        Me.DisableAllCheckbox()
        Me.DisableSubmitButton()

        ' ResetList raises bolResetting while it clears lists, and the clear can raise this event,
        ' so lookups are skipped then.
        If bolResetting = True Then
            Return
        End If

        ' Row 0 is the placeholder added by BuildServerComboBox, so picking it means no server is
        ' chosen.
        If clstServers.SelectedIndex = 0 Then
            Return
        End If

        ' SelectedIndex is -1 right after the list is emptied, so only a real server row reaches
        ' the lookup.
        If clstServers.SelectedIndex > 0 Then
            objSelectedItem = CType(clstServers.SelectedItem, Windows.Controls.ListBoxItem)
            strSelectedServer = CStr(objSelectedItem.Content)

            ' A result above -1 is success. arrRepositoryList then holds instance name strings,
            ' which BuildSQLServerInstancesComboBox adds as row content.
            If Me.GetInstancesForServer(strSelectedServer, arrRepositoryList) > -1 Then

                ' With zero instances, databases are fetched with an empty instance string. For
                ' example, server row "X" with no instances leads to GetDatabasesForInstance("X",
                ' "", list).
                If arrRepositoryList.Count > 0 Then
                    ' The flag makes the SelectionChanged raised by the builder's placeholder
                    ' selection return early in LoadSQLServerInstances_Handler instead of looking
                    ' up databases for the placeholder.
                    bolBuildingInstances = True
                    Me.BuildSQLServerInstancesComboBox(arrRepositoryList)
                    bolBuildingInstances = False
                    Me.EnableControl(2)
                Else
                    If Me.GetDatabasesForInstance(strSelectedServer, "", arrRepositoryList) > -1 Then
                        bolBuildingDatabases = True
                        Me.BuildDatabasesComboBox(arrRepositoryList)
                        bolBuildingDatabases = False
                        ' The instance list stays disabled because there is nothing to choose.
                        ' BuildDatabasesComboBox already enables the database list when it has
                        ' rows.
                        Me.DisableControl(2)
                        Me.EnableControl(3)
                    Else
                        Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(18771))
                    End If
                End If

            Else
                Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If
        End If

    End Sub



    ''' <summary>
    ''' Runs when the instance choice changes. It reloads the database list for the pair of selected
    ''' server and selected instance. The database list is cleared and disabled and the object list
    ''' and submit are turned off first, so nothing can be submitted until a database row is picked
    ''' again.
    ''' </summary>
    Private Sub LoadSQLServerInstances_Handler(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstSqlServerInstances.SelectionChanged

        Dim arrRepositoryList As ArrayList
        Dim objSelectedItem As Windows.Controls.ListBoxItem
        Dim strSelectedInstance As String
        Dim strSelectedServer As String = ""

        strSelectedInstance = ""
        arrRepositoryList = New ArrayList
        objSelectedItem = New Windows.Controls.ListBoxItem
        Me.ResetList(3)
        Me.ClearStatusNotes()
        Me.DisableControl(3)
        Me.DisableControl(4)
        Me.DisableAllCheckbox()
        Me.DisableSubmitButton()

        If bolResetting = True Then
            Return
        End If

        ' Placeholder row 0 and rebuilds by BuildSQLServerInstancesComboBox stop here, after the
        ' lower levels have already been cleared.
        If clstSqlServerInstances.SelectedIndex = 0 Then
            Return
        End If

        If bolBuildingInstances = True Then
            Return
        End If

        ' Cleared directly, without bolResetting. The database handler then sees SelectedIndex -1,
        ' returns at its guards and leaves the object controls disabled.
        clstDatabases.Items.Clear()

        If clstSqlServerInstances.SelectedIndex > 0 Then
            ' The server name is read back from the server list. The instance list only gets rows
            ' from the server handler, which runs after a real server row is picked.
            objSelectedItem = CType(clstServers.SelectedItem, Windows.Controls.ListBoxItem)
            strSelectedServer = CStr(objSelectedItem.Content)
            objSelectedItem = CType(clstSqlServerInstances.SelectedItem, Windows.Controls.ListBoxItem)
            strSelectedInstance = CStr(objSelectedItem.Content)

            ' Database rows come back as LabelledText items. BuildDatabasesComboBox keeps Label in
            ' Tag for the connection key and shows TEXT.
            If Me.GetDatabasesForInstance(strSelectedServer, strSelectedInstance, arrRepositoryList) > -1 Then
                bolBuildingDatabases = True
                Me.BuildDatabasesComboBox(arrRepositoryList)
                bolBuildingDatabases = False
            Else
                Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If
        End If

    End Sub


    ''' <summary>
    ''' Enables the all-objects checkbox, the object list and submit only after a real database row
    ''' is picked by the user. Every earlier exit leaves them disabled.
    ''' </summary>
    Private Sub GetSelectedRepositories_Handler(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstDatabases.SelectionChanged

        ' While an import runs the worker owns the control state and restores it when it ends.
        If imgWaitSpinner.Visibility = System.Windows.Visibility.Visible Then
            Return
        End If

        ' Disabling happens before the reset, placeholder and rebuild guards, so clearing or
        ' refilling the database list turns the submit path off.
        Me.DisableAllCheckbox()
        Me.DisableControl(4)
        Me.DisableAllCheckbox()
        Me.DisableSubmitButton()

        If bolResetting = True Then
            Return
        End If

        ' Row 0 is the placeholder from BuildDatabasesComboBox.
        If clstDatabases.SelectedIndex = 0 Then
            Return
        End If

        If bolBuildingDatabases = True Then
            Return
        End If

        ' The object list is enabled regardless of chkALL. Clicking the checkbox is what disables
        ' the list when it is checked, and the worker unchecks the box when an import ends.
        Me.EnableAllCheckbox()
        Me.EnableControl(4)
        Me.EnableSubmitButton()

    End Sub


    ''' <summary>
    ''' Checking the box disables the per-type list and unchecking enables it again.
    ''' ValidateSelections asks for at least one picked type only when the box is unchecked. An
    ''' earlier validation message is cleared first.
    ''' </summary>
    Private Sub ToggleAllDatabaseObjects_Handler(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkALL.Click
        Me.ClearDefaultMessage()

        If chkALL.IsChecked Then
            Me.DisableControl(4)
        Else
            Me.EnableControl(4)
        End If
    End Sub


    ''' <summary>
    ''' The page cursor is changed on hover, so MouseLeave must restore the arrow.
    ''' </summary>
    Private Sub btnSubmit_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles btnSubmit.MouseEnter
        Me.Cursor = Input.Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnSubmit_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles btnSubmit.MouseLeave
        Me.Cursor = Input.Cursors.Arrow
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Validates the cascade, resolves the chosen database's connection details by its key, and
    ''' checks with CountObjects that objects can be counted. Only then does it start the threaded
    ''' import. A failed step leaves a red message and starts nothing, and a failed validation has
    ''' already written its own message.
    ''' </summary>
    Private Sub btnSubmit_Handler(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSubmit.Click

        Dim objConnection As DatabaseConnectionStructure
        Dim lstItem As New Windows.Controls.ListBoxItem

        objConnection = New DatabaseConnectionStructure
        ' Built from the server name in settings, not from the repository connection string that
        ' the worker's wrappers use.
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(18610), strSourceControlServer)

        Me.ClearDefaultMessage()

        If Me.ValidateSelections() < 0 Then
            Return
        End If

        Me.ClearStatusNotes()

        ' Row 0 is the placeholder. A database list that has rows but no pick was already rejected
        ' by ValidateSelections.
        If clstDatabases.SelectedIndex > 0 Then

            '   SET SELECTED DATABASE VALUE
            lstItem = CType(clstDatabases.SelectedItem, Windows.Controls.ListBoxItem)
            ' Tag holds the LabelledText.Label stored by BuildDatabasesComboBox. Converted to an
            ' integer, it becomes KEY, and GetDatabasesForImport fills the rest of objConnection
            ' by reference.
            objConnection.KEY = Convert.ToInt32(lstItem.Tag)

            If Me.GetDatabasesForImport(objConnection) > -1 Then
                ' The wait cursor covers only the synchronous count on the UI thread. It is reset
                ' before the worker starts, and the spinner shows progress from then on.
                Me.Cursor = Input.Cursors.Wait

                If objConnectionWrapper.CountObjects(objConnection) > -1 Then
                    Me.Cursor = Input.Cursors.Arrow
                    ' Returns as soon as the worker is started; results arrive through the status
                    ' list and the message label.
                    Me.ExecuteImportProcess(objConnection)
                Else
                    Me.Cursor = Input.Cursors.Arrow
                    Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(22556))
                End If

            Else
                Me.Cursor = Input.Cursors.Arrow
                Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(22392))
            End If

        End If

    End Sub


#End Region


#Region "Primary UI Routines"


    ''' <summary>
    ''' Runs on the UI thread. It disables submit, shows the spinner and wait label, and turns the
    ''' checkbox and object-list selection into one string before starting a new thread. WPF
    ''' controls belong to the UI thread, so the worker gets that string instead of reading the
    ''' controls itself.
    ''' </summary>
    Private Sub ExecuteImportProcess(ByVal objDatabase As DatabaseConnectionStructure)
        Dim objConnectionWrapper As ConnectionWrapper
        Dim objWorkerThread As System.Threading.Thread
        Dim strDataObjectsToImport As String = ""

        ' A wrapper over the repository connection string, used here only to build the selection
        ' string from the two controls.
        objConnectionWrapper = New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        btnSubmit.IsEnabled = False
        ' While the spinner is visible, GetSelectedRepositories_Handler returns at once, so a
        ' database change cannot re-enable submit during an import. The worker hides the spinner
        ' when it finishes.
        imgWaitSpinner.Visibility = System.Windows.Visibility.Visible
        lblWaitMessage.Visibility = System.Windows.Visibility.Visible

        strDataObjectsToImport = objConnectionWrapper.FormatPair(chkALL, lstDatabaseObjects)

        ' The lambda captures the selection string and the connection structure. A Thread created
        ' this way is a foreground thread by .NET default, so the process waits for it to end.
        objWorkerThread = New System.Threading.Thread(New System.Threading.ThreadStart(Sub() Me.GetScriptDatabaseObjectsThreadLevel(strDataObjectsToImport, objDatabase)))

        '
        ' START THE ACTION THREAD
        '
        objWorkerThread.Start()

    End Sub


#End Region


#Region "Business Layer - Primary Database Object Handler"


    ''' <summary>
    ''' Runs on the worker thread. It counts up to twelve object types, then scripts and stores them
    ''' type by type in a fixed order, in the mode named by field 0 of the ';'-separated selection
    ''' string, and stops at the first failure. At the end it commits when the kept count total is
    ''' above zero. After a failure it rolls back only if a store succeeded. All UI work goes
    ''' through addStatusMessage, WriteDeveloperMessage and the closing Dispatcher.Invoke calls.
    ''' </summary>
    Private Sub GetScriptDatabaseObjectsThreadLevel(ByVal strDatabaseObjects As String, ByVal objDatabaseConnection As DatabaseConnectionStructure)

        Dim bolStandardProcess As Boolean = False
        Dim bolError As Boolean = False
        Dim intObjectCount As Integer = 0
        Dim intTotalObjectsToProcess As Integer = 0
        Dim arrObjectCounts As New ArrayList
        Dim arrAllObjectCounts As New ArrayList
        Dim arrScripts As New ArrayList
        ' Field 0 picks the mode. In per-type mode, fields 1 to 12 each flag one type, and field n
        ' maps to count index n-1, so that mode needs at least 13 fields. For example, field 5
        ' equal to the 23736 marker runs ImportViews and keeps count index 4.
        Dim strDatabaseObjectsList() As String = strDatabaseObjects.Split(";"c)

        ' bolError starts False, so this block runs on every call. After this, bolError carries
        ' the first failure past every later step.
        If Not bolError Then
            ' Only this first status line clears the status list (bolClearList True); every later
            ' status line in this run appends.
            Me.addStatusMessage(True, 2, StringResolver.GetString(24322))
            Me.LogMessage(objDatabaseConnection, StringResolver.GetString(24322))
            ' GetDatabaseObjectCounts returns True on failure, the reverse of the -1 integer
            ' convention used by the other helpers.
            bolError = Me.GetDatabaseObjectCounts(objDatabaseConnection, arrObjectCounts)

            If Not bolError Then
                Me.addStatusMessage(False, 2, StringResolver.GetString(24353))
                Me.LogMessage(objDatabaseConnection, StringResolver.GetString(24353))
            Else
                Me.addStatusMessage(False, 2, StringResolver.GetString(23793))
                Me.LogMessage(objDatabaseConnection, StringResolver.GetString(23793))
            End If

            If Not bolError Then

                'ALL DATABASE OBJECTS
                If strDatabaseObjectsList(0).Equals(StringResolver.GetString(23736)) Then
                    ' Lowered at the start of the run, so the first store of this run gets True in
                    ' its data-access constructor.
                    bolTransactionStarted = False

                    If Not bolError Then
                        Me.ImportJobs(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        ' Emptied before the next type. GetScriptsForObjectType replaces
                        ' arrScripts with a fresh copy whenever it returns 0.
                        arrScripts.Clear()
                        Me.ImportLogins(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportRoles(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportTables(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportViews(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportProcedures(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportTriggers(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportIndexes(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportFunctions(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportSchemas(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportUsers(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                    If Not bolError Then
                        arrScripts.Clear()
                        Me.ImportAssemblies(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                    End If
                End If

                'SELECTED DATABASE OBJECTS
                If strDatabaseObjectsList(0).Equals(StringResolver.GetString(18568)) Then
                    bolTransactionStarted = False
                    ' Example: counts [2,0,1,5,...] with only roles and tables picked give
                    ' arrObjectCounts [1,5] and a total of 6, so CommitImport runs.
                    arrAllObjectCounts = CType(arrObjectCounts.Clone(), ArrayList)
                    arrObjectCounts.Clear()

                    If strDatabaseObjectsList(1).Equals(StringResolver.GetString(23736)) Then
                        ' The first type needs no bolError check, because bolError is still False
                        ' when counting has succeeded.
                        Me.ImportJobs(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                        ' Jobs, logins and roles add their count only when it is above zero. The
                        ' later types add theirs even when it is zero, which does not change the
                        ' sum.
                        If arrAllObjectCounts(0) > 0 Then
                            arrObjectCounts.Add(arrAllObjectCounts(0))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(2).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportLogins(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            If arrAllObjectCounts(1) > 0 Then
                                arrObjectCounts.Add(arrAllObjectCounts(1))
                            End If
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(3).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportRoles(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            If arrAllObjectCounts(2) > 0 Then
                                arrObjectCounts.Add(arrAllObjectCounts(2))
                            End If
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(4).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportTables(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            ' Added even when ImportTables has just set bolError, so a failed
                            ' type's count is still in the list that RollbackImport sums.
                            arrObjectCounts.Add(arrAllObjectCounts(3))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(5).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportViews(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(4))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(6).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportProcedures(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(5))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(7).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportTriggers(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(6))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(8).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportIndexes(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(7))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(9).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportFunctions(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(8))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(10).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportSchemas(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(9))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(11).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportUsers(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(10))
                        End If
                    End If

                    If Not bolError Then
                        If strDatabaseObjectsList(12).Equals(StringResolver.GetString(23736)) Then
                            arrScripts.Clear()
                            Me.ImportAssemblies(objDatabaseConnection, bolError, bolStandardProcess, arrScripts)
                            arrObjectCounts.Add(arrAllObjectCounts(11))
                        End If
                    End If
                End If

            End If
        End If

        If Not bolError Then

            ' Total of the kept counts. For example, [1,5] gives 6 and an empty list gives 0.
            For Each intObjectCount In arrObjectCounts
                intTotalObjectsToProcess = intTotalObjectsToProcess + intObjectCount
            Next

            ' A zero total skips CommitImport and reports the 23950 line instead. CommitImport
            ' repeats the same sum and would also do nothing at zero.
            If intTotalObjectsToProcess > 0 Then
                ' A result above -1 leads to the success lines. On failure, CommitImport has
                ' already put its own red message in the label. The LogMessage results on this
                ' branch are not checked.
                If Me.CommitImport(arrObjectCounts) > -1 Then
                    Me.addStatusMessage(False, 2, StringResolver.GetString(23742))
                    Me.LogMessage(objDatabaseConnection, StringResolver.GetString(23618))
                Else
                    Me.addStatusMessage(False, 2, StringResolver.GetString(23569))
                    Me.LogMessage(objDatabaseConnection, StringResolver.GetString(24010))
                End If
            Else
                Me.addStatusMessage(False, 2, StringResolver.GetString(23950))
                Me.LogMessage(objDatabaseConnection, StringResolver.GetString(23618))
            End If

            ' Restores the controls on the UI thread: submit on, chkALL unchecked, object list
            ' enabled, spinner and wait label hidden. Hiding the spinner lets
            ' GetSelectedRepositories_Handler react to selections again. Dispatcher.Invoke blocks
            ' the worker until this has run.
            lstStatusNotes.Dispatcher.Invoke( _
                System.Windows.Threading.DispatcherPriority.Normal, _
                New Action(Sub()
                               btnSubmit.IsEnabled = True
                               chkALL.IsChecked = False
                               lstDatabaseObjects.IsEnabled = True
                               imgWaitSpinner.Visibility = System.Windows.Visibility.Hidden
                               lblWaitMessage.Visibility = System.Windows.Visibility.Hidden
                           End Sub))

        Else

            ' A rollback is attempted only when a store in this run succeeded and set
            ' bolTransactionStarted. Otherwise the failure is reported and logged without a
            ' data-access call.
            If bolTransactionStarted Then
                ' RollbackImport sums arrObjectCounts and skips the rollback call when the sum is
                ' 0. In per-type mode that sum covers the types reached up to and including the
                ' failed one.
                If Me.RollbackImport(arrObjectCounts) > -1 Then
                    Me.addStatusMessage(False, 2, StringResolver.GetString(23921))
                    Me.LogMessage(objDatabaseConnection, StringResolver.GetString(23865))
                Else
                    Me.addStatusMessage(False, 2, StringResolver.GetString(25280))
                    Me.LogMessage(objDatabaseConnection, StringResolver.GetString(25280))
                End If
            Else
                Me.addStatusMessage(False, 2, StringResolver.GetString(23865))
                Me.LogMessage(objDatabaseConnection, StringResolver.GetString(23865))
            End If

            ' Same restore as the success branch, so a failed import leaves the page ready for
            ' another attempt.
            lstStatusNotes.Dispatcher.Invoke( _
                System.Windows.Threading.DispatcherPriority.Normal, _
                New Action(Sub()
                               btnSubmit.IsEnabled = True
                               chkALL.IsChecked = False
                               lstDatabaseObjects.IsEnabled = True
                               imgWaitSpinner.Visibility = System.Windows.Visibility.Hidden
                               lblWaitMessage.Visibility = System.Windows.Visibility.Hidden
                           End Sub))

        End If

    End Sub


    ''' <summary>
    ''' Fills arrObjectCounts in the same order the import steps use and returns True if any count
    ''' fails. On success the list has twelve entries, from index 0 for jobs to index 11 for
    ''' assemblies. A failure stops further counting and leaves only the counts gathered before it,
    ''' which the per-type branch would index past.
    ''' </summary>
    Private Function GetDatabaseObjectCounts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrObjectCounts As ArrayList) As Boolean

        ' One variable is reused for every count. Adding it to the ArrayList boxes a copy of its
        ' value, so later calls do not change earlier entries.
        Dim intObjectCount As Integer = 0
        Dim bolError As Boolean = False
        Dim arrCounts As New ArrayList

        If Me.GetJobCount(objDatabase, intObjectCount) > -1 Then
            arrCounts.Add(intObjectCount)
        Else
            bolError = True
        End If

        If Not bolError Then
            If Me.GetLoginCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetRoleCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetTableCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetViewCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetProcedureCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetTriggerCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetIndexCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetFunctionCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetSchemaCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetUserCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        If Not bolError Then
            If Me.GetAssemblyCount(objDatabase, intObjectCount) > -1 Then
                arrCounts.Add(intObjectCount)
            Else
                bolError = True
            End If
        End If

        ' The caller's list is replaced, not filled in place. Because arrObjectCounts is ByRef,
        ' the caller's variable now points at this new copy.
        arrObjectCounts = CType(arrCounts.Clone(), ArrayList)

        Return bolError

    End Function

#End Region


#Region "Threaded Operation(s)"

    ''' <summary>
    ''' The twelve Import* routines share one pattern: fetch scripts, store them if there are any,
    ''' and report through ByRef flags. A failed fetch or store sets bolError, and nothing here
    ''' clears it. An empty script list is not an error and stores nothing. A successful store sets
    ''' bolTransactionStarted, so later stores in the run get False in their data-access
    ''' constructor.
    ''' </summary>
    Private Sub ImportJobs(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetJobScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreJobScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for logins: count index 1 and selection field 2.
    ''' </summary>
    Private Sub ImportLogins(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetLoginScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreLoginScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for roles: count index 2 and selection field 3.
    ''' </summary>
    Private Sub ImportRoles(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetRoleScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreRoleScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for tables: count index 3 and selection field 4. In per-type mode it
    ''' is the first type whose count is kept even when zero.
    ''' </summary>
    Private Sub ImportTables(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetTableScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreTableScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for views: count index 4 and selection field 5.
    ''' </summary>
    Private Sub ImportViews(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetViewScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreViewScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for procedures: count index 5 and selection field 6.
    ''' </summary>
    Private Sub ImportProcedures(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetProcedureScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreProcedureScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for triggers: count index 6 and selection field 7.
    ''' </summary>
    Private Sub ImportTriggers(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetTriggerScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreTriggerScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for indexes: count index 7 and selection field 8.
    ''' </summary>
    Private Sub ImportIndexes(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetIndexScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreIndexScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for functions: count index 8 and selection field 9.
    ''' </summary>
    Private Sub ImportFunctions(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetFunctionScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreFunctionScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for schemas: count index 9 and selection field 10.
    ''' </summary>
    Private Sub ImportSchemas(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetSchemaScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreSchemaScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for users: count index 10 and selection field 11.
    ''' </summary>
    Private Sub ImportUsers(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetUserScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreUserScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ImportJobs for assemblies: count index 11 and selection field 12, the last step
    ''' in both modes.
    ''' </summary>
    Private Sub ImportAssemblies(ByVal objDatabase As DatabaseConnectionStructure, ByRef bolError As Boolean, ByRef bolStandardProcess As Boolean, ByRef arrScripts As ArrayList)
        If Me.GetAssemblyScripts(objDatabase, arrScripts) > -1 Then
            bolStandardProcess = False
            If arrScripts.Count > 0 Then
                If Me.StoreAssemblyScripts(arrScripts, objDatabase) < 0 Then
                    bolError = True
                Else
                    bolTransactionStarted = True
                End If
            End If
        Else
            bolError = True
        End If
    End Sub

#End Region


#Region "Vendor Specific SQL Server Driver Handler Routines"

    ''' <summary>
    ''' The count getters share this shape. A new wrapper over the repository connection string
    ''' fills intCount by reference. A negative result writes a red developer message through the
    ''' dispatcher and returns -1; otherwise the getter returns 0.
    ''' </summary>
    Private Function GetJobCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountJobs(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25226))
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' The script getters pass a resolved type string to GetScriptsForObjectType, which upper-cases
    ''' and trims it to pick the wrapper list call. The string must equal one of its Case keys after
    ''' that change, or the type is treated as having no objects.
    ''' </summary>
    Private Function GetJobScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(25094), objDatabase, arrScripts)
    End Function

    Private Function GetLoginCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountLogins(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25139))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetLoginScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(25518), objDatabase, arrScripts)
    End Function

    Private Function GetRoleCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountRoles(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25507))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetRoleScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(24778), objDatabase, arrScripts)
    End Function

    Private Function GetTableCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountTables(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(24827))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetTableScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(24693), objDatabase, arrScripts)
    End Function

    Private Function GetViewCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountViews(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(24685))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetViewScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(24969), objDatabase, arrScripts)
    End Function

    Private Function GetProcedureCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountProcedures(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25011))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetProcedureScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26332), objDatabase, arrScripts)
    End Function

    Private Function GetTriggerCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountTriggers(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26311))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetTriggerScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26209), objDatabase, arrScripts)
    End Function

    Private Function GetIndexCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountIndexes(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26121))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetIndexScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26552), objDatabase, arrScripts)
    End Function

    Private Function GetFunctionCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountFunctions(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26545))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetFunctionScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26403), objDatabase, arrScripts)
    End Function

    Private Function GetSchemaCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountSchemas(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25819))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetSchemaScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(25675), objDatabase, arrScripts)
    End Function

    Private Function GetUserCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountUsers(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25665))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetUserScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26089), objDatabase, arrScripts)
    End Function

    Private Function GetAssemblyCount(ByVal objDatabase As DatabaseConnectionStructure, ByRef intCount As Integer) As Integer
        Dim objConnectionWrapper As New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        If objConnectionWrapper.CountAssemblies(objDatabase, intCount) < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(25665))
            Return -1
        End If

        Return 0
    End Function

    Private Function GetAssemblyScripts(ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer
        Return Me.GetScriptsForObjectType(StringResolver.GetString(26003), objDatabase, arrScripts)
    End Function


    ''' <summary>
    ''' Shared script fetch. It logs a start line, then calls the wrapper list method chosen by the
    ''' normalised type key. It shows one black status line per script and logs every script name.
    ''' It then hands the caller a copy of the scripts and logs a finish line. It returns -1 on a
    ''' failed list call or a failed log write, and 0 otherwise. arrScripts is replaced only on the
    ''' paths that return 0.
    ''' </summary>
    Private Function GetScriptsForObjectType(ByVal strObjectType As String, ByVal objDatabase As DatabaseConnectionStructure, ByRef arrScripts As ArrayList) As Integer

        Dim arrObjectScripts As ArrayList
        Dim objConnectionWrapper As ConnectionWrapper
        Dim strObjectTypeKey As String
        Dim intResult As Integer = 0

        arrObjectScripts = New ArrayList
        objConnectionWrapper = New ConnectionWrapper(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        Me.addStatusMessage(False, 2, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(25998))

        ' A failed log write ends the fetch before the wrapper is called, so the caller's Import*
        ' routine sets bolError and stores nothing.
        If Me.LogMessage(objDatabase, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(25998)) < 0 Then
            Return -1
        End If

        ' Normalised key: for example, " abc " becomes "ABC". Each Case key is compared with this
        ' exact string.
        strObjectTypeKey = strObjectType.ToUpper().Trim()

        ' A key that matches no Case leaves intResult at 0 and arrObjectScripts empty. It
        ' therefore takes the no-objects path below, not the error path.
        Select Case strObjectTypeKey
            Case StringResolver.GetString(26027)
                intResult = objConnectionWrapper.ListJobs(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(26020)
                intResult = objConnectionWrapper.ListLogins(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25945)
                intResult = objConnectionWrapper.ListRoles(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25934)
                intResult = objConnectionWrapper.ListTables(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25926)
                intResult = objConnectionWrapper.ListViews(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25960)
                intResult = objConnectionWrapper.ListProcedures(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25875)
                intResult = objConnectionWrapper.ListTriggers(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25915)
                intResult = objConnectionWrapper.ListIndexes(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25904)
                intResult = objConnectionWrapper.ListFunctions(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25896)
                intResult = objConnectionWrapper.ListSchemas(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(25894)
                intResult = objConnectionWrapper.ListUsers(objDatabase, arrObjectScripts)
            Case StringResolver.GetString(27336)
                intResult = objConnectionWrapper.ListAssemblies(objDatabase, arrObjectScripts)
        End Select

        ' Failure gives a red status line (code 9), a log line and a developer message. It returns
        ' -1 even when the log write succeeded.
        If intResult < 0 Then
            Me.addStatusMessage(False, 9, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27330))

            If Me.LogMessage(objDatabase, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27330)) < 0 Then
                Return -1
            End If

            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27368) & strObjectType.ToLower().Trim() & StringResolver.GetString(27312))
            Return -1
        End If

        ' No scripts counts as success. The caller receives an empty list, and its Import* routine
        ' skips the store.
        If arrObjectScripts.Count = 0 Then
            Me.addStatusMessage(False, 2, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27241) & strObjectType.ToLower().Trim() & StringResolver.GetString(27138))

            If Me.LogMessage(objDatabase, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27184)) < 0 Then
                Return -1
            End If

            arrScripts = CType(arrObjectScripts.Clone(), ArrayList)
            Return 0
        End If

        ' Items must be SqlScriptStructure. Each script adds one black status line (code 1); for
        ' example, three scripts give three black lines between the blue start and finish lines.
        For Each objScript As SqlScriptStructure In arrObjectScripts
            Me.addStatusMessage(False, 1, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27647) & objScript.SQL_MODULE_NAME)
        Next

        ' Names are logged before the copy is handed over. A logging failure returns -1 and leaves
        ' arrScripts untouched, so nothing is stored for this type.
        If Me.LogScriptNames(strObjectType, objDatabase, arrObjectScripts) < 0 Then
            Return -1
        End If

        ' Clone gives a new list holding the same elements, so later changes to the wrapper's list
        ' do not reach the caller.
        arrScripts = CType(arrObjectScripts.Clone(), ArrayList)

        Me.addStatusMessage(False, 2, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27621))

        If Me.LogMessage(objDatabase, StringResolver.GetString(26005) & strObjectType.Trim() & StringResolver.GetString(27621)) < 0 Then
            Return -1
        End If

        Return 0

    End Function


    ''' <summary>
    ''' Returns True when a selected row of the object list, with its text lower-cased, equals
    ''' strObjectType. The argument itself is not lower-cased, so a caller must pass lower-case
    ''' text. No selected rows returns False.
    ''' </summary>
    Private Function IsDatabaseObjectSelected(ByVal strObjectType As String) As Boolean

        For Each item As Windows.Controls.ListBoxItem In lstDatabaseObjects.SelectedItems
            If item.Content.ToString().ToLower().Equals(strObjectType) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Checks the cascade from the top and stops at the first gap, putting its red message in the
    ''' label. The checks are, in order: the server placeholder, the instance placeholder when the
    ''' instance list has rows, the database placeholder when the database list has rows, and no
    ''' picked type when chkALL is unchecked. Returns -1 on the first failure and 0 otherwise.
    ''' </summary>
    Private Function ValidateSelections() As Integer
        Dim intSelectedObjects As Integer
        Dim intSelectedIndex As Integer = clstServers.SelectedIndex

        If intSelectedIndex = 0 Then
            Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(20408))
            Return -1
        End If

        ' An empty instance list means the server has no instances, so no instance pick is needed.
        ' A server whose databases were loaded directly passes with zero instance rows.
        If Me.clstSqlServerInstances.Items.Count > 0 And clstSqlServerInstances.SelectedIndex = 0 Then
            Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(20315))
            Return -1
        End If

        If Me.clstDatabases.Items.Count > 0 And clstDatabases.SelectedIndex = 0 Then
            Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(20343))
            Return -1
        End If

        ' With chkALL checked, the per-type selection is not looked at, so an empty selection in
        ' the object list is accepted.
        If Not chkALL.IsChecked Then
            intSelectedObjects = lstDatabaseObjects.SelectedItems.Count

            If intSelectedObjects.Equals(0) Then
                Me.SetDefaultMessage(StringResolver.GetString(17747), StringResolver.GetString(27568))
                Return -1
            End If
        End If

        Return 0

    End Function

#End Region


    ''' <summary>
    ''' Creates a ViewRouter for this page and routes it with the Comments setting, upper-cased and
    ''' trimmed. It reads its own SettingsStore, separate from the one LoadFile uses.
    ''' </summary>
    Private Sub SetCallerDefaultPanel()
        Dim objPage As System.Windows.Controls.Page = Me
        Dim objRouter As ViewRouter
        Dim objSettings As SettingsStore

        objRouter = New ViewRouter(objPage)
        objSettings = New SettingsStore
        objRouter.Route(objSettings.Comments.ToUpper().Trim())
    End Sub


    Private Sub SetCurrentlySelectedRepository(ByVal strSelectedRepository As String)
        Me.lblCurrentlySelectedRepository.Content = strSelectedRepository
    End Sub


    ''' <summary>
    ''' Fills the server list from name strings. An empty input disables and clears the list.
    ''' Otherwise the list is enabled, the placeholder row goes at index 0, the names follow, and
    ''' index 0 is selected. For example, two names give three rows, with the first name at index 1.
    ''' </summary>
    Private Sub BuildServerComboBox(ByVal objServers As ArrayList)

        Dim lstItem As Windows.Controls.ListBoxItem
        Dim intMaxServers As Integer = objServers.Count
        Dim intCurrentServer As Integer = 0
        Dim strServerName As String

        'EXIT CASE
        If intMaxServers = intCurrentServer Then
            Me.clstServers.IsEnabled = False
            Me.clstServers.Items.Clear()
            Return
        End If

        With Me
            .clstServers.IsEnabled = True
            .clstServers.Items.Clear()

            lstItem = New Windows.Controls.ListBoxItem
            lstItem.Content = StringResolver.GetString(18668)
            .clstServers.Items.Add(lstItem)


            For Each strServerName In objServers
                lstItem = New Windows.Controls.ListBoxItem
                lstItem.Content = strServerName
                .clstServers.Items.Add(lstItem)
            Next

            ' Selecting the placeholder raises SelectionChanged, which LoadDatabaseObjects_Handler
            ' treats as no choice and returns.
            .clstServers.SelectedIndex = 0
        End With

    End Sub


    ''' <summary>
    ''' Same layout as BuildServerComboBox, for instance names. The server handler raises
    ''' bolBuildingInstances around the call, so the placeholder selection does not trigger a
    ''' database lookup.
    ''' </summary>
    Private Sub BuildSQLServerInstancesComboBox(ByVal objInstances As ArrayList)

        Dim lstItem As Windows.Controls.ListBoxItem
        Dim intMaxServers As Integer = objInstances.Count
        Dim intCurrentServer As Integer = 0
        Dim strInstanceName As String

        'EXIT CASE
        If intMaxServers = intCurrentServer Then
            Me.clstSqlServerInstances.IsEnabled = False
            Me.clstSqlServerInstances.Items.Clear()
            Return
        End If

        With Me
            .clstSqlServerInstances.IsEnabled = True
            .clstSqlServerInstances.Items.Clear()

            lstItem = New Windows.Controls.ListBoxItem
            lstItem.Content = StringResolver.GetString(18668)
            .clstSqlServerInstances.Items.Add(lstItem)


            For Each strInstanceName In objInstances
                lstItem = New Windows.Controls.ListBoxItem
                lstItem.Content = strInstanceName
                .clstSqlServerInstances.Items.Add(lstItem)
            Next

            .clstSqlServerInstances.SelectedIndex = 0
        End With

    End Sub


    ''' <summary>
    ''' Rows come from LabelledText items. Label goes into Tag for btnSubmit_Handler to convert into
    ''' the connection key, and TEXT is the visible content. The placeholder sits at index 0 as in
    ''' the other builders, and an empty input disables and clears the list.
    ''' </summary>
    Private Sub BuildDatabasesComboBox(ByVal objDatabases As ArrayList)

        Dim lstItem As Windows.Controls.ListBoxItem
        Dim intMaxDatabases As Integer = objDatabases.Count
        Dim intCurrentDatabase As Integer = 0
        Dim objDatabase As LabelledText

        'EXIT CASE
        If intMaxDatabases = intCurrentDatabase Then
            Me.clstDatabases.IsEnabled = False
            Me.clstDatabases.Items.Clear()
            Return
        End If

        With Me
            .clstDatabases.IsEnabled = True
            .clstDatabases.Items.Clear()

            lstItem = New Windows.Controls.ListBoxItem
            lstItem.Content = StringResolver.GetString(18668)
            .clstDatabases.Items.Add(lstItem)

            For Each objDatabase In objDatabases
                lstItem = New Windows.Controls.ListBoxItem
                lstItem.Tag = objDatabase.Label
                lstItem.Content = objDatabase.TEXT
                .clstDatabases.Items.Add(lstItem)
            Next

            .clstDatabases.SelectedIndex = 0
        End With

    End Sub


    ''' <summary>
    ''' Appends one line to the status list on the UI thread through a synchronous
    ''' Dispatcher.Invoke. The worker can therefore call it and waits until the line is added.
    ''' bolClearList empties the list first. Colour by code: 1 is black, 2 is blue, 9 is red, and
    ''' other codes keep the default foreground.
    ''' </summary>
    Private Sub addStatusMessage(ByVal bolClearList As Boolean, _
                                 ByVal intStatusCode As Integer, _
                                 ByVal strMessage As String)

        lstStatusNotes.Dispatcher.Invoke( _
            System.Windows.Threading.DispatcherPriority.Normal, _
            New Action(Sub()

                           If bolClearList = True Then
                               lstStatusNotes.Items.Clear()
                           End If

                           Dim lstItem As New Windows.Controls.ListBoxItem
                           lstItem.FontWeight = FontWeights.Normal

                           Select Case intStatusCode
                               Case 1
                                   lstItem.Foreground = System.Windows.Media.Brushes.Black
                               Case 2
                                   lstItem.Foreground = System.Windows.Media.Brushes.Blue
                               Case 9
                                   lstItem.Foreground = System.Windows.Media.Brushes.Red
                               Case 3

                               Case 4

                               Case 5

                               Case 6

                               Case 7

                               Case 8

                               Case Else

                           End Select

                           lstItem.Content = strMessage
                           lstStatusNotes.Items.Add(lstItem)
                       End Sub))

    End Sub


    ''' <summary>
    ''' Clears one list (1 servers, 2 instances, 3 databases; other values clear nothing) with
    ''' bolResetting raised. The selection handlers ignore any SelectionChanged raised during the
    ''' clear. The flags are lowered before returning, and handlers run inside Clear on the same
    ''' thread, so this belongs on the UI thread.
    ''' </summary>
    Private Sub ResetList(ByVal intList As Integer)
        bolResetting = True
        bolClearing = True

        Select Case intList
            Case 1
                clstServers.Items.Clear()
            Case 2
                clstSqlServerInstances.Items.Clear()
            Case 3
                clstDatabases.Items.Clear()
        End Select

        bolResetting = False
        bolClearing = False
    End Sub

    ''' <summary>
    ''' Clears the status list directly on the calling thread. Unlike addStatusMessage, it is only
    ''' for the UI thread.
    ''' </summary>
    Private Sub ClearStatusNotes()
        lstStatusNotes.Items.Clear()
    End Sub

    Private Sub EnableAllCheckbox()
        chkALL.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Control numbers shared with DisableControl: 1 is the server list, 2 the instance list, 3 the
    ''' database list and 4 the object-type list. Any other number does nothing.
    ''' </summary>
    Private Sub EnableControl(ByVal intControl As Integer)
        Select Case intControl
            Case 1
                clstServers.IsEnabled = True
            Case 2
                clstSqlServerInstances.IsEnabled = True
            Case 3
                clstDatabases.IsEnabled = True
            Case 4
                lstDatabaseObjects.IsEnabled = True
        End Select
    End Sub

    Private Sub EnableSubmitButton()
        btnSubmit.IsEnabled = True
    End Sub

    Private Sub DisableAllCheckbox()
        chkALL.IsEnabled = False
    End Sub

    Private Sub DisableControl(ByVal intControl As Integer)
        Select Case intControl
            Case 1
                clstServers.IsEnabled = False
            Case 2
                clstSqlServerInstances.IsEnabled = False
            Case 3
                clstDatabases.IsEnabled = False
            Case 4
                lstDatabaseObjects.IsEnabled = False
        End Select
    End Sub

    Private Sub DisableSubmitButton()
        btnSubmit.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Empties the message label. Submit and the chkALL click call it first, so an earlier message
    ''' does not linger.
    ''' </summary>
    Private Sub ClearDefaultMessage()
        Me.lblMessage.Content = ""
    End Sub

    ''' <summary>
    ''' SET MESSAGE IN THE MESSAGE CONTROL ON THE FORM
    ''' </summary>
    ''' <param name="strUIState">String (UI State)</param>
    ''' <param name="strDeveloperMessage">String (Message sent to User)</param>
    ''' <remarks>CONTROLS: Color and Colors</remarks>
    Private Sub SetDefaultMessage(ByVal strUIState As String, _
                                  ByVal strDeveloperMessage As String)

        ' The upper-cased state is matched against resolved keys, so a key matches only if its
        ' resolved text is upper-case. 17747 paints the label red and 17745 dark blue; any other
        ' state keeps the current colour. lblMessage is touched directly, so this is for the UI
        ' thread, and the worker uses WriteDeveloperMessage.
        Select Case strUIState.ToUpper
            Case StringResolver.GetString(17747)
                Me.lblMessage.Foreground = System.Windows.Media.Brushes.Red
            Case StringResolver.GetString(17745)
                lblMessage.Foreground = System.Windows.Media.Brushes.DarkBlue
        End Select

        '
        ' LABELS AND TEXT CONTROLS
        Me.lblMessage.Content = strDeveloperMessage
    End Sub

    ''' <summary>
    ''' Same colour rules as SetDefaultMessage, but run through lblMessage.Dispatcher.Invoke. The
    ''' count, script, store, commit and log helpers can therefore call it from the worker thread.
    ''' </summary>
    Private Sub WriteDeveloperMessage(ByVal strUIState As String, ByVal strMessage As String)

        Me.lblMessage.Dispatcher.Invoke( _
            System.Windows.Threading.DispatcherPriority.Normal, _
            New Action(Sub()
                           Select Case strUIState.ToUpper
                               Case StringResolver.GetString(17747)
                                   Me.lblMessage.Foreground = System.Windows.Media.Brushes.Red
                               Case StringResolver.GetString(17745)
                                   Me.lblMessage.Foreground = System.Windows.Media.Brushes.DarkBlue
                           End Select

                           Me.lblMessage.Content = strMessage
                       End Sub))

    End Sub


#Region "Data Access"

    ''' <summary>
    ''' Each data-access helper opens a new SourceControlDataAccess on the repository connection
    ''' string and returns its integer result. Callers treat anything above -1 as success.
    ''' </summary>
    Private Function GetRepositoriesForImport(ByRef arrRepositoryList As ArrayList) As Integer
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)
        Return objDataAccess.ListDatabaseObjectEntries(arrRepositoryList)
    End Function

    ''' <summary>
    ''' Given a server name, fills instance names. A count of zero tells LoadDatabaseObjects_Handler
    ''' to skip the instance level.
    ''' </summary>
    Private Function GetInstancesForServer(ByVal strSelectedServer As String, ByRef arrRepositoryList As ArrayList) As Integer
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)
        Return objDataAccess.FindDatabaseObjects(strSelectedServer, arrRepositoryList)
    End Function

    ''' <summary>
    ''' strInstance is an empty string when the server has no instances.
    ''' </summary>
    Private Function GetDatabasesForInstance(ByVal strServer As String, ByVal strInstance As String, ByRef arrRepositoryList As ArrayList) As Integer
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)
        Return objDataAccess.FindDatabaseObjectsByKey(strServer, strInstance, arrRepositoryList)
    End Function

    ''' <summary>
    ''' BUSINESS LAYER - GET FULL DETAILS FOR THE DATABASE WHICH THE FILE SHOULD BE IMPORTED FROM
    ''' </summary>
    Private Function GetDatabasesForImport(ByRef objSynchronizedDatabase As DatabaseConnectionStructure) As Integer
        ' objSynchronizedDatabase arrives with only KEY set by btnSubmit_Handler and is filled by
        ' reference.
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)
        Return objDataAccess.GetDatabaseConnection(objSynchronizedDatabase)
    End Function


    ''' <summary>
    ''' The store helpers share this shape. The Boolean in the SourceControlDataAccess constructor
    ''' is True while bolTransactionStarted is False and False after a store has succeeded. Each
    ''' type then goes to its own data-access method. A negative result writes a red developer
    ''' message and is returned, and the Import* caller then sets bolError.
    ''' </summary>
    Private Function StoreJobScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        ' Example: jobs with scripts are stored with True, and ImportJobs raises the flag, so
        ' logins are stored with False. If jobs had no scripts, logins would be the first store
        ' and get True.
        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ListRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27505))
        End If

        Return intResult
    End Function

    Private Function StoreLoginScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.UpdateRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26879))
        End If

        Return intResult
    End Function

    Private Function StoreRoleScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.DeleteRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26700))
        End If

        Return intResult
    End Function

    Private Function StoreTableScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        ' Tables go through InsertRecordsWithConnections. Each Store*Scripts helper calls a
        ' different data-access method, so changing one type's storage does not affect the others.
        intResult = objDataAccess.InsertRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27081))
        End If

        Return intResult
    End Function

    Private Function StoreViewScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.MergeRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(26973))
        End If

        Return intResult
    End Function

    Private Function StoreProcedureScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.SyncRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28371))
        End If

        Return intResult
    End Function

    Private Function StoreTriggerScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ValidateRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28246))
        End If

        Return intResult
    End Function

    Private Function StoreIndexScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ArchiveRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28618))
        End If

        Return intResult
    End Function

    Private Function StoreFunctionScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.RestoreRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28510))
        End If

        Return intResult
    End Function

    Private Function StoreSchemaScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ExportRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28461))
        End If

        Return intResult
    End Function

    Private Function StoreUserScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ImportRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27830))
        End If

        Return intResult
    End Function

    Private Function StoreAssemblyScripts(ByVal arrScripts As ArrayList, ByVal objDatabase As DatabaseConnectionStructure) As Integer
        Dim intResult As Integer = 0
        Dim objDataAccess As SourceControlDataAccess

        If Not bolTransactionStarted Then
            objDataAccess = New SourceControlDataAccess(True, objRepository.REPOSITORY_CONNECTION_STRING)
        Else
            objDataAccess = New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        End If

        intResult = objDataAccess.ReconcileRecordsWithConnections(arrScripts, objDatabase)

        If intResult < 0 Then
            Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27830))
        End If

        Return intResult
    End Function


    ''' <summary>
    ''' Sums the kept counts and calls CommitTransaction only when the sum is above 0, on a data
    ''' access built with False. For example, [0,0] returns 0 without committing. A negative result
    ''' writes a red developer message. The integer is returned as Object and compared with -1 by
    ''' the worker.
    ''' </summary>
    Private Function CommitImport(ByVal arrObjectCounts As ArrayList) As Object
        Dim intTotalObjects As Integer = 0
        Dim intResult As Integer = 0
        Dim objDataAccess As New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        Dim intObjectCount As Integer

        For Each intObjectCount In arrObjectCounts
            intTotalObjects = intTotalObjects + intObjectCount
        Next

        If intTotalObjects > 0 Then
            intResult = objDataAccess.CommitTransaction()

            If intResult < 0 Then
                Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27700))
            End If
        End If

        Return intResult
    End Function

    ''' <summary>
    ''' Mirror of CommitImport using RollbackTransaction. A zero sum returns 0 without a rollback
    ''' call, and the worker then takes its above -1 branch.
    ''' </summary>
    Private Function RollbackImport(ByVal arrObjectCounts As ArrayList) As Object
        Dim intTotalObjects As Integer = 0
        Dim intResult As Integer = 0
        Dim objDataAccess As New SourceControlDataAccess(False, objRepository.REPOSITORY_CONNECTION_STRING)
        Dim intObjectCount As Integer

        For Each intObjectCount In arrObjectCounts
            intTotalObjects = intTotalObjects + intObjectCount
        Next

        If intTotalObjects > 0 Then
            intResult = objDataAccess.RollbackTransaction()

            If intResult < 0 Then
                Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(28045))
            End If
        End If

        Return intResult
    End Function

#End Region


#Region "Messaging"

    'LOGS A MESSAGE FOR THE DATABASE
    Private Function LogMessage(ByVal objDatabase As DatabaseConnectionStructure, ByVal strMessage As String) As Integer
        ' Writes one log row for the connection's KEY through AddSecondaryMessage. The timestamp
        ' is DateTime.Now converted with CStr, so its format follows the current culture. The type
        ' code is the same resolved key that SetDefaultMessage maps to dark blue. Returns 0 when
        ' AddSecondaryMessage returns True; otherwise it writes a red developer message and
        ' returns -1. The worker ignores this result, while GetScriptsForObjectType stops on it.
        Dim objErrorMessage As MessageLogStruct
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        objErrorMessage = New MessageLogStruct
        objErrorMessage.DATABASE_CONNECTION_KEY = objDatabase.KEY
        objErrorMessage.MESSAGE_CREATE_DATE = CStr(DateTime.Now)
        objErrorMessage.MESSAGE_TYPE_CODE = StringResolver.GetString(17745)
        objErrorMessage.MODULE_METHOD = StringResolver.GetString(27928)
        objErrorMessage.MODULE_NAME = StringResolver.GetString(27928)
        objErrorMessage.GENERIC_MESSAGE = strMessage
        objErrorMessage.ERROR_EXCEPTION_MESSAGE = StringResolver.GetString(27928)
        objErrorMessage.ERROR_EXCEPTION_STACK_TRACE = StringResolver.GetString(27928)

        If objDataAccess.AddSecondaryMessage(objErrorMessage) Then
            Return 0
        End If

        Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27932))
        Return -1

    End Function


    'LOGS THE NAME OF EACH SCRIPTED OBJECT
    Private Function LogScriptNames(ByVal strObjectType As String, ByVal objDatabase As DatabaseConnectionStructure, ByVal arrScripts As ArrayList) As Integer
        ' Writes one log row per script, with text built from resolved pieces around the
        ' upper-cased type and the script's SQL_MODULE_NAME. The first failed write returns -1,
        ' and rows already written stay. An empty list writes nothing and returns 0.
        Dim intResult As Integer
        Dim objErrorMessage As MessageLogStruct
        Dim objDataAccess As New SourceControlDataAccess(StringResolver.GetString(19666), objRepository.REPOSITORY_CONNECTION_STRING)

        For Each objScript As SqlScriptStructure In arrScripts
            objErrorMessage = New MessageLogStruct
            objErrorMessage.DATABASE_CONNECTION_KEY = objDatabase.KEY
            objErrorMessage.MESSAGE_CREATE_DATE = CStr(DateTime.Now)
            objErrorMessage.MESSAGE_TYPE_CODE = StringResolver.GetString(17745)
            objErrorMessage.MODULE_METHOD = StringResolver.GetString(27928)
            objErrorMessage.MODULE_NAME = StringResolver.GetString(27928)
            objErrorMessage.GENERIC_MESSAGE = StringResolver.GetString(29395) & strObjectType.ToUpper().Trim() & StringResolver.GetString(29391) & objScript.SQL_MODULE_NAME & StringResolver.GetString(29378)
            objErrorMessage.ERROR_EXCEPTION_MESSAGE = StringResolver.GetString(27928)
            objErrorMessage.ERROR_EXCEPTION_STACK_TRACE = StringResolver.GetString(27928)

            If Not objDataAccess.AddSecondaryMessage(objErrorMessage) Then
                Me.WriteDeveloperMessage(StringResolver.GetString(17747), StringResolver.GetString(27932))
                intResult = -1
                Return intResult
            End If
        Next

        Return 0

    End Function

#End Region

End Class
End Namespace
