' Lets the user pick a server, optionally a SQL Server instance, and a database recorded in the
' current source-control repository, choose which database objects (or all of them) apply, and
' submit that choice with the database's connection record to the data-access layer. On load the
' page routes via ViewRouter, disables every input, reads the repository definition from
' SettingsStore and fills the server combo. Each selection change clears and refills the lists
' beneath it, cascading from servers to instances to databases; a server with no instances goes
' straight to its databases. Every list carries a placeholder row at index 0, so a choice counts
' only when its index is above 0. Submit validates the selections, resolves the connection record
' from the chosen database's tag key, then calls the data layer and reports the outcome in
' lblMessage.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Threading
Imports SQLServer.SourceControl.Structures

Namespace SQLServer.SourceControl
Partial Public Class ClearRepositoryPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Set True while loadSQLServerInstances refills the instance combo, so the SelectionChanged
    ''' events raised by Items.Clear and SelectedIndex = 0 return early instead of querying
    ''' databases.
    ''' </summary>
    Dim boolCancel As Boolean = False
    ''' <summary>
    ''' Integer form of the selected database item's Tag; reset to 0 on load and set only when a
    ''' real database row is chosen.
    ''' </summary>
    Dim intSelectedTagContent As Integer = 0
    Dim strSelectedContent As String = ""
    ''' <summary>
    ''' Filled from SettingsStore.ExtraValue on load; its REPOSITORY_CONNECTION_STRING feeds every
    ''' data-access helper below, so those helpers depend on the Loaded handler having run first.
    ''' </summary>
    Dim structRepositoryDefinition As RepositoryDefinitionStructure = New RepositoryDefinitionStructure

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs on Loaded, with every input already disabled by the time settings are read. Without a
    ''' repository name it shows fallback label text and stops, leaving all lists disabled.
    ''' Otherwise a negative return from retrieveSQLServers shows an error, zero rows shows a
    ''' dark-blue notice, and any rows fill and enable the server combo.
    ''' </summary>
    Private Sub initializeClearRepositoryPage(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        Dim sstSettings As SettingsStore
        Dim arrServers As System.Collections.ArrayList = New System.Collections.ArrayList

        sstSettings = New SettingsStore
        navigateToCurrentPage()
        disableAllButCancelOption()

        strSelectedContent = sstSettings.ServerName
        structRepositoryDefinition = CType(sstSettings.ExtraValue, RepositoryDefinitionStructure)

        If structRepositoryDefinition.REPOSITORY_NAME IsNot Nothing Then
            updateCurrentlySelectedRepositoryLabel(structRepositoryDefinition.REPOSITORY_NAME)
        Else
            updateCurrentlySelectedRepositoryLabel(StringResolver.GetString(18548))
            Exit Sub
        End If

        intSelectedTagContent = 0

        ' A negative result means the query failed; zero or more is success, and an empty result
        ' is reported separately.
        If retrieveSQLServers(arrServers) > -1 Then
            If arrServers.Count > 0 Then
                loadSQLServers(arrServers)
                enableServersList()
            Else
                displayMessageOnForm(StringResolver.GetString(17745), StringResolver.GetString(18463))
            End If
        Else
            displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(18904))
        End If
    End Sub

    ''' <summary>
    ''' Clears both child lists first so stale instances or databases never outlive a server change.
    ''' For a real server, instances are loaded when any exist; when none exist the server's
    ''' databases load directly and the instance combo stays disabled.
    ''' </summary>
    Private Sub clstServers_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles clstServers.SelectionChanged

        Dim arrServers As System.Collections.ArrayList
        Dim clsiServer As ListBoxItem
        Dim strServer As String = ""

        arrServers = New System.Collections.ArrayList
        clsiServer = New ListBoxItem

        hideMessageOnForm()
        clstSqlServerInstances.Items.Clear()
        clstDatabases.Items.Clear()

        ' Index 0 is the placeholder from loadSQLServers, so choosing it only leaves the child
        ' lists empty.
        If clstServers.SelectedIndex > 0 Then
            clsiServer = CType(clstServers.SelectedItem, ListBoxItem)
            strServer = CStr(clsiServer.Content)

            If retrieveSQLServerInstances(strServer, arrServers) > -1 Then
                If arrServers.Count > 0 Then
                    ' loadSQLServerInstances clears and reselects index 0, each firing the
                    ' instance handler; the flag stops that handler from touching the database
                    ' list mid-load.
                    boolCancel = True
                    loadSQLServerInstances(arrServers)
                    boolCancel = False
                    clstSqlServerInstances.IsEnabled = True
                Else
                    ' arrServers is reused here; it is empty because the instance query returned
                    ' no rows.
                    If retrieveServerDatabases(strServer, arrServers) > -1 Then
                        loadDatabases(arrServers)
                        clstSqlServerInstances.IsEnabled = False
                        clstDatabases.IsEnabled = True
                    Else
                        displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(18771))
                    End If
                End If
            Else
                displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20170))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up databases by the pair of server and instance names. The server text is read from
    ''' the server combo, which holds a real selection whenever instances are listed, since they
    ''' only load after one is chosen.
    ''' </summary>
    Private Sub clstSqlServerInstances_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles clstSqlServerInstances.SelectionChanged

        Dim arrTmpDatabases As System.Collections.ArrayList
        Dim clsiTmpServer As ListBoxItem
        Dim strTmpServer As String = ""
        Dim strTmpSQLServerInstance As String = ""

        arrTmpDatabases = New System.Collections.ArrayList
        clsiTmpServer = New ListBoxItem

        hideMessageOnForm()

        ' The message has already been cleared; this guard only skips the database refresh during
        ' an instance reload.
        If boolCancel Then
            Exit Sub
        End If

        clstDatabases.Items.Clear()

        If clstSqlServerInstances.SelectedIndex > 0 Then
            clsiTmpServer = CType(clstServers.SelectedItem, ListBoxItem)
            strTmpServer = CStr(clsiTmpServer.Content)
            clsiTmpServer = CType(clstSqlServerInstances.SelectedItem, ListBoxItem)
            strTmpSQLServerInstance = CStr(clsiTmpServer.Content)

            If retrieveDatabases(strTmpServer, strTmpSQLServerInstance, arrTmpDatabases) > -1 Then
                loadDatabases(arrTmpDatabases)
            Else
                displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20170))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the chosen database's key and unlocks the object-selection controls.
    ''' </summary>
    Private Sub clstDatabases_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles clstDatabases.SelectionChanged
        Dim arrDatabaseObjects As System.Collections.ArrayList
        Dim clsiDatabase As New ListBoxItem

        arrDatabaseObjects = New System.Collections.ArrayList
        hideMessageOnForm()

        If clstDatabases.SelectedIndex > 0 Then
            clsiDatabase = CType(clstDatabases.SelectedItem, ListBoxItem)
            ' The Tag holds the LabelledText label set in loadDatabases and must parse as an
            ' integer, e.g. " 42 " becomes 42; a non-numeric label makes Convert.ToInt32 throw.
            intSelectedTagContent = Convert.ToInt32(clsiDatabase.Tag.ToString().Trim())
            enableClearRepositoryDatabaseObjectsList()
        End If
    End Sub

    ''' <summary>
    ''' When the all-objects box is ticked the per-object list is disabled, matching
    ''' retrieveSubmittedInformation, which skips the object count in that case.
    ''' </summary>
    Private Sub chkALL_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkALL.Click

        ' IsChecked is a nullable Boolean; Nothing falls to the Else branch and re-enables the
        ' list.
        If chkALL.IsChecked Then
            lstDatabaseObjects.IsEnabled = False
        Else
            lstDatabaseObjects.IsEnabled = True
        End If
    End Sub

    Private Sub btnSubmit_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnSubmit.MouseEnter
        Me.Cursor = System.Windows.Input.Cursors.Hand
    End Sub

    Private Sub btnSubmit_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnSubmit.MouseLeave
        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Shows a wait cursor and forces repaints around a one-second pause so the cleared message and
    ''' cursor appear before the blocking data calls. On success the all-objects box and object
    ''' selections are reset for the next run.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSubmit.Click

        Dim clsiDatabase As New ListBoxItem
        Dim dcsSelectedDatabase As DatabaseConnectionStructure = New DatabaseConnectionStructure

        ' Validation failures return before the cursor changes, so no restore is needed on that
        ' path.
        If retrieveSubmittedInformation() < 0 Then
            Exit Sub
        Else
            Me.Cursor = System.Windows.Input.Cursors.Wait
        End If

        forceRepaint()
        hideMessageOnForm()
        Thread.Sleep(1000)
        forceRepaint()

        ' When the database list is empty validation still passes, and this block is skipped, so
        ' only the cursor is restored.
        If clstDatabases.SelectedIndex > 0 Then
            clsiDatabase = CType(clstDatabases.SelectedItem, ListBoxItem)
            ' KEY is the only field set here; GetDatabaseConnection receives the structure ByRef
            ' and fills in the rest of the connection record from it.
            dcsSelectedDatabase.KEY = Convert.ToInt32(clsiDatabase.Tag)

            If getCurrentRepositoryConnectionStructure(dcsSelectedDatabase) > -1 Then
                If deleteEntireRepository(dcsSelectedDatabase) > -1 Then
                    uncheckAllOption()
                    deselectAllDatabaseObjects()
                    displayMessageOnForm(StringResolver.GetString(17745), StringResolver.GetString(20094))
                Else
                    displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(19970))
                End If
            Else
                displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(19970))
            End If
        End If

        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Returns -1 after showing a message for the first failed check, or 0 when all pass. Instance
    ''' and database combos are checked only when they hold items, so an empty list passes; e.g. a
    ''' database list of three items left on index 0 yields -1.
    ''' </summary>
    Private Function retrieveSubmittedInformation() As Integer

        Dim intNumOfSelectedDatabaseObjectz As Integer = 0
        Dim intSelectedServer As Integer = clstServers.SelectedIndex

        If intSelectedServer = 0 Then
            displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20408))
            Return -1
        End If

        ' And evaluates both operands, which is harmless here because both are plain property
        ' reads.
        Dim boolSqlServerInstanceIsNotSelected = clstSqlServerInstances.Items.Count > 0 And clstSqlServerInstances.SelectedIndex = 0

        If boolSqlServerInstanceIsNotSelected Then
            displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20315))
            Return -1
        End If

        Dim boolDatabaseIsNotSelected = clstDatabases.Items.Count > 0 And clstDatabases.SelectedIndex = 0

        If boolDatabaseIsNotSelected Then
            displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20343))
            Return -1
        End If

        ' Per-object selection is required only when the all-objects box is not ticked.
        If Not chkALL.IsChecked Then
            intNumOfSelectedDatabaseObjectz = lstDatabaseObjects.SelectedItems.Count
            If intNumOfSelectedDatabaseObjectz.Equals(0) Then
                displayMessageOnForm(StringResolver.GetString(17747), StringResolver.GetString(20244))
                Return -1
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Routes this page according to the Comments setting, upper-cased and trimmed before it is
    ''' matched.
    ''' </summary>
    Private Sub navigateToCurrentPage()
        Dim sstSettings As SettingsStore
        Dim vrRouter As ViewRouter
        Dim pgCurrentPage As System.Windows.Controls.Page = Me

        vrRouter = New ViewRouter(pgCurrentPage)
        sstSettings = New SettingsStore
        vrRouter.Route(sstSettings.Comments.ToUpper().Trim())
    End Sub

    ''' <summary>
    ''' Fills the combo with a placeholder plus one item per string, keeping it disabled during the
    ''' fill; enableServersList then enables it only if real rows exist. An empty list leaves it
    ''' cleared and disabled.
    ''' </summary>
    Private Sub loadSQLServers(ByVal arrServers As System.Collections.ArrayList)
        Dim clsiServer As ListBoxItem
        Dim strServer As String

        If arrServers.Count = 0 Then
            clstServers.IsEnabled = False
            clstServers.Items.Clear()
            Exit Sub
        End If

        clstServers.IsEnabled = False
        clstServers.Items.Clear()
        clsiServer = New ListBoxItem
        clsiServer.Content = StringResolver.GetString(18668)
        clstServers.Items.Add(clsiServer)

        For Each strServer In arrServers
            clsiServer = New ListBoxItem
            clsiServer.Content = strServer
            clstServers.Items.Add(clsiServer)
        Next

        clstServers.SelectedIndex = 0
        enableServersList()
    End Sub

    ''' <summary>
    ''' Same layout as loadSQLServers but enables the combo at once; setting SelectedIndex fires
    ''' SelectionChanged, which callers mute with boolCancel.
    ''' </summary>
    Private Sub loadSQLServerInstances(ByVal arrSqlServerInstances As System.Collections.ArrayList)
        Dim clsiInstance As ListBoxItem
        Dim strInstance As String

        If arrSqlServerInstances.Count = 0 Then
            clstSqlServerInstances.IsEnabled = False
            clstSqlServerInstances.Items.Clear()
            Exit Sub
        End If

        clstSqlServerInstances.IsEnabled = True
        clstSqlServerInstances.Items.Clear()
        clsiInstance = New ListBoxItem
        clsiInstance.Content = StringResolver.GetString(18668)
        clstSqlServerInstances.Items.Add(clsiInstance)

        For Each strInstance In arrSqlServerInstances
            clsiInstance = New ListBoxItem
            clsiInstance.Content = strInstance
            clstSqlServerInstances.Items.Add(clsiInstance)
        Next

        clstSqlServerInstances.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Elements are LabelledText: Label goes into Tag, later parsed as the integer key, and TEXT is
    ''' the visible content.
    ''' </summary>
    Private Sub loadDatabases(ByVal arrDatabases As System.Collections.ArrayList)
        Dim clsiDatabase As ListBoxItem
        Dim ltDatabase As LabelledText

        If arrDatabases.Count = 0 Then
            clstDatabases.IsEnabled = False
            clstDatabases.Items.Clear()
            Exit Sub
        End If

        clstDatabases.IsEnabled = True
        clstDatabases.Items.Clear()
        clsiDatabase = New ListBoxItem
        clsiDatabase.Content = StringResolver.GetString(18668)
        clstDatabases.Items.Add(clsiDatabase)

        For Each ltDatabase In arrDatabases
            clsiDatabase = New ListBoxItem
            clsiDatabase.Tag = ltDatabase.Label
            clsiDatabase.Content = ltDatabase.TEXT
            clstDatabases.Items.Add(clsiDatabase)
        Next

        clstDatabases.SelectedIndex = 0
    End Sub

    Private Sub updateCurrentlySelectedRepositoryLabel(ByVal strRepositoryName As String)
        lblCurrentlySelectedRepository.Content = strRepositoryName
    End Sub

    Private Sub uncheckAllOption()
        chkALL.IsChecked = False
    End Sub

    ''' <summary>
    ''' Each entry in lstDatabaseObjects.Items is cast to ListBoxItem by the loop.
    ''' </summary>
    Private Sub deselectAllDatabaseObjects()
        Dim lbiDatabaseObject As ListBoxItem
        For Each lbiDatabaseObject In lstDatabaseObjects.Items
            lbiDatabaseObject.IsSelected = False
        Next
    End Sub

    Private Sub disableAllButCancelOption()
        DirectCast(clstServers, ComboBox).IsEnabled = False
        DirectCast(clstSqlServerInstances, ComboBox).IsEnabled = False
        clstDatabases.IsEnabled = False
        chkALL.IsEnabled = False
        lstDatabaseObjects.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Count &gt; 1 because index 0 is the placeholder; a list holding only the placeholder stays
    ''' disabled.
    ''' </summary>
    Private Sub enableServersList()
        If clstServers.Items.Count > 1 Then
            clstServers.IsEnabled = True
        End If
    End Sub

    Private Sub enableClearRepositoryDatabaseObjectsList()

        chkALL.IsEnabled = True
        lstDatabaseObjects.IsEnabled = True
    End Sub

    Private Sub hideMessageOnForm()
        lblMessage.Content = ""
    End Sub

    ''' <summary>
    ''' Failure paths pass the title resolved from 17747 and success or empty-result paths pass
    ''' 17745, giving red or dark-blue text. The upper-cased title matches only when the resolved
    ''' string already equals its upper-case form; otherwise the previous colour is kept.
    ''' </summary>
    Private Sub displayMessageOnForm(ByVal strMessageTitle As String, ByVal strMessage As String)
        Dim strMessageCaption As String = strMessageTitle.ToUpper()

        Select Case strMessageCaption

            Case StringResolver.GetString(17747)
                DirectCast(lblMessage, Label).Foreground = Brushes.Red
            Case StringResolver.GetString(17745)
                DirectCast(lblMessage, Label).Foreground = Brushes.DarkBlue
        End Select

        lblMessage.Content = strMessage

    End Sub

    ''' <summary>
    ''' Synchronously invokes an empty delegate at Background priority, so the dispatcher first runs
    ''' pending higher-priority work such as layout and rendering before returning.
    ''' </summary>
    Private Sub forceRepaint()
        'http://stackoverflow.com/questions/7502320/how-to-force-dispatcher-to-render
        ' for WPF4 and up that have no Dispatcher.DoEvents
        System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(
            System.Windows.Threading.DispatcherPriority.Background,
            New EmptyCallback(Sub()
                              End Sub))
    End Sub

    ''' <summary>
    ''' Each data helper builds a fresh SourceControlDataAccess on the repository connection string,
    ''' returns results through the ByRef list, and returns an integer that callers treat as failure
    ''' when negative.
    ''' </summary>
    Private Function retrieveSQLServers(ByRef arrServers As System.Collections.ArrayList) As Integer

        Dim aqAgent As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        Return aqAgent.ListDatabaseObjectEntries(arrServers)
    End Function

    Private Function retrieveSQLServerInstances(ByVal strServer As String, ByRef arrSqlServerInstances As System.Collections.ArrayList) As Integer
        Dim aqAgent As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        Return aqAgent.FindDatabaseObjects(strServer, arrSqlServerInstances)
    End Function

    Private Function retrieveDatabases(ByVal strServer As String, ByVal strSqlServerInstance As String, ByRef arrDatabases As System.Collections.ArrayList) As Integer

        Dim aqAgent As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        Return aqAgent.FindDatabaseObjectsByKey(strServer, strSqlServerInstance, arrDatabases)
    End Function

    Private Function retrieveServerDatabases(ByVal strServer As String, ByRef arrDatabases As System.Collections.ArrayList) As Integer
        Dim aqAgent As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        Return aqAgent.FindDatabaseObjectsByName(strServer, arrDatabases)
    End Function

    ''' <summary>
    ''' Fills the ByRef structure from its KEY; btnSubmit_Click treats a negative return as failure.
    ''' </summary>
    Private Function getCurrentRepositoryConnectionStructure(ByRef dcsDatabase As DatabaseConnectionStructure) As Integer

        Dim aqAgent As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        Return aqAgent.GetDatabaseConnection(dcsDatabase)
    End Function

    ''' <summary>
    ''' FormatPair turns the all-objects box and object selections into an operation string, which
    ''' is passed with the connection record to LinkRecordToDatabase on an agent built with True;
    ''' its integer result goes back unchanged.
    ''' </summary>
    Private Function deleteEntireRepository(ByVal dcsSelectedDatabase As DatabaseConnectionStructure) As Integer

        Dim strOperationToPerform As String = ""
        Dim aqAgentClearReposityory As SourceControlDataAccess
        Dim dbReposit As ConnectionWrapper

        dbReposit = New ConnectionWrapper(StringResolver.GetString(19666), structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)

        strOperationToPerform = dbReposit.FormatPair(chkALL, lstDatabaseObjects)

        aqAgentClearReposityory = New SourceControlDataAccess(True, structRepositoryDefinition.REPOSITORY_CONNECTION_STRING)
        Return aqAgentClearReposityory.LinkRecordToDatabase(dcsSelectedDatabase, strOperationToPerform)

    End Function

    ''' <summary>
    ''' Compares lower-cased item text with strObjectName as given, so only a lower-case argument
    ''' can match.
    ''' </summary>
    Private Function wasObjectSelectedByTheUser(ByVal strObjectName As String) As Boolean
        Dim lbiObjectName As ListBoxItem
        For Each lbiObjectName In lstDatabaseObjects.SelectedItems
            If lbiObjectName.Content.ToString.ToLower.Equals(strObjectName) = True Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Delegate type for the no-op callback that forceRepaint queues.
    ''' </summary>
    Private Delegate Sub EmptyCallback()

End Class
End Namespace
