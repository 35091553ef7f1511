' Edits the database connections stored in a source-control repository, whose definition is read
' from SettingsStore when the page loads. Three lists cascade: picking a server loads its
' instances, or its databases directly when it has none; picking an instance loads its databases;
' and picking a database loads that stored connection, found by the key in the item's Tag, into
' the text fields. Each list starts with a placeholder at index 0, so only indexes above 0 count
' as a real choice. The Save, Delete and Test buttons copy the fields into a
' DatabaseConnectionStructure and validate it before calling the repository helpers, whose results
' the page treats as success when above -1. The handlers share the loaded repository definition,
' the server name, the current connection key and a flag that silences the instance list's handler
' while that list is refilled.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace SQLServer.SourceControl
Partial Public Class RepositoryDatabaseConnectionsPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' While True, clstSqlServerInstances_SelectionChanged returns at once. It is raised only
    ''' around Fill_Combobox_Sql_Instances, because that fill clears the list and sets
    ''' SelectedIndex, and both steps raise SelectionChanged.
    ''' </summary>
    Private My_Enabled_State_Of_The_SQL_Server_Instances_Combobox As Boolean = False
    ''' <summary>
    ''' The key of the connection being shown, taken from the Tag of the chosen database item. Save
    ''' uses it to store an existing connection, and Delete only proceeds when it is above 0.
    ''' </summary>
    Private my_DATABASE_CONNECTION_KEY As Integer = 0
    ''' <summary>
    ''' Read from SettingsStore on load and used only to build the ConnectionWrapper for the Test
    ''' button.
    ''' </summary>
    Private my_SERVER_NAME As String = ""
    ''' <summary>
    ''' Replaced on load from SettingsStore.ExtraValue. Every data-access helper below takes its
    ''' REPOSITORY_CONNECTION_STRING, so those helpers depend on Loaded having run first.
    ''' </summary>
    Private my_REPOSITORY_DEFINITION_STRUCTURE As Structures.RepositoryDefinitionStructure = New Structures.RepositoryDefinitionStructure
    '
    '*********************************************************************************
    ' STARTUP CODE
    '********************************************************************************
    ''' <summary>
    ''' <para>
    ''' Performs any one time page initialization.
    ''' </para>
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Routes the page, loads the repository definition and either locks the whole screen or fills
    ''' the server list. The lock applies when no repository name is defined, and nothing re-enables
    ''' the controls afterwards.
    ''' </summary>
    Private Sub EditRepositoryDatabaseConnections_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Receives the server names from Fill_List_Of_Database_Servers, which takes it ByRef.
        Dim servers As New ArrayList
        Dim xmlData As New SettingsStore()
        '
        Call Route_This_Page()
        ' This read comes after Route_This_Page, so the server name is taken from a fresh
        ' SettingsStore after routing.
        my_SERVER_NAME = xmlData.ServerName
        '
        ' Get the currently defined repository details
        my_REPOSITORY_DEFINITION_STRUCTURE = CType(xmlData.ExtraValue, Structures.RepositoryDefinitionStructure)
        ' A definition with no name means no repository is set up. The early return skips every
        ' repository call, because they would all use its connection string.
        If my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_NAME Is Nothing Then
            ' No repository is defined, so disable all controls on this Screen
            Call Display_Current_Repository_On_Screen(StringResolver.GetString(22206))
            Call Initial_Disable_All_Selectable_Fields_And_Buttons()
            Return
        End If
        ' When a repository exists, the controls are enabled before any list is filled. The
        ' instance and database lists stay disabled until a server is chosen.
        Call Display_Current_Repository_On_Screen(my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_NAME)
        Call Enable_All_Selectable_Fields_And_Buttons()
        ' Resetting the key to 0 means that no connection counts as loaded until a database item
        ' is picked.
        my_DATABASE_CONNECTION_KEY = 0 ' ensures that we show the first object.
        '
        ' Display the saved list of servers on the screen
        If Fill_List_Of_Database_Servers(servers) > -1 Then
            ' Filling the server list sets its SelectedIndex to 0, which raises
            ' clstServers_SelectionChanged. That handler does nothing beyond clearing the lower
            ' lists, because index 0 is the placeholder.
            Call Fill_Combobox_Sql_Servers(servers)
            clstSqlServerInstances.Items.Clear()
            clstSqlServerInstances.IsEnabled = False
            clstDatabases.Items.Clear()
            clstDatabases.IsEnabled = False
            ' Starts with SQL authentication, so the user id and password boxes are enabled and
            ' empty.
            Call UseWindowsAuthentication(False)
        Else
            Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22136))
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the lower lists from the chosen server. If the server has instances, only the
    ''' instance list is filled; if it has none, its databases are listed straight away and the
    ''' instance list stays disabled.
    ''' </summary>
    Private Sub clstServers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstServers.SelectionChanged
        ' Description: Event fired by either a click by the user or a changed index setting '
        Dim servers As ArrayList
        Dim sTmp As String = ""
        Dim itm As ListBoxItem
        servers = New ArrayList
        itm = New ListBoxItem
        clstSqlServerInstances.Items.Clear()
        clstDatabases.Items.Clear()
        ' Index 0 is the placeholder added by Fill_Combobox_Sql_Servers, so selecting it only
        ' leaves the lower lists cleared.
        If clstServers.SelectedIndex > 0 Then
            itm = CType(clstServers.SelectedItem(), ListBoxItem)
            sTmp = CType(itm.Content, String)
            If Fill_List_Of_Database_Instances(sTmp, servers) > -1 Then
                If servers.Count > 0 Then
                    ' The flag is set around the fill so that the SelectionChanged events raised
                    ' by clearing and reselecting index 0 are ignored. It is reset straight after,
                    ' so that later user picks are handled.
                    My_Enabled_State_Of_The_SQL_Server_Instances_Combobox = True
                    Call Fill_Combobox_Sql_Instances(servers)
                    My_Enabled_State_Of_The_SQL_Server_Instances_Combobox = False
                    With clstSqlServerInstances
                        .IsEnabled = True
                    End With
                Else
                    ' No instances - list the databases held for the server itself
                    If Fill_List_Of_Databases_For_Server(sTmp, servers) > -1 Then
                        ' This fill sets the database list to its placeholder, which raises
                        ' clstDatabases_SelectionChanged and blanks the text fields. The server
                        ' name is therefore written into txtServer only afterwards.
                        Call Fill_Combobox_Database_Names(servers)
                        clstSqlServerInstances.IsEnabled = False
                        clstDatabases.IsEnabled = True
                    Else
                        Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(18771))
                    End If
                End If
                ' This runs whether or not the server has instances, so a server picked from the
                ' list is always echoed into the text box for a new connection.
                txtServer.Text = sTmp
            Else
                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lists the databases for the chosen server and instance pair. The server is read from
    ''' clstServers, so it assumes a server item is still selected there.
    ''' </summary>
    Private Sub clstSqlServerInstances_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstSqlServerInstances.SelectionChanged
        ' Description: Event fired by either a click by the user or a changed index setting '
        Dim servers As ArrayList
        Dim itm As ListBoxItem
        Dim server As String = ""
        Dim sTmp As String = ""
        servers = New ArrayList
        itm = New ListBoxItem
        ' Ignore the changes made while the instance list is being filled
        If My_Enabled_State_Of_The_SQL_Server_Instances_Combobox Then
            Return
        End If
        clstDatabases.Items.Clear()
        If clstSqlServerInstances.SelectedIndex > 0 Then
            itm = CType(clstServers.SelectedItem(), ListBoxItem)
            server = CType(itm.Content, String)
            itm = CType(clstSqlServerInstances.SelectedItem(), ListBoxItem)
            sTmp = CType(itm.Content, String)
            If Fill_List_Of_Database_Names(server, sTmp, servers) > -1 Then
                ' Setting the database placeholder blanks the text fields through
                ' clstDatabases_SelectionChanged. That is why txtServer and txtSQLServerInstance
                ' are written after this call and not before it.
                Call Fill_Combobox_Database_Names(servers)
                clstDatabases.IsEnabled = True
                txtServer.Text = server
                txtSQLServerInstance.Text = sTmp
            Else
                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the stored connection for the chosen database. Choosing the placeholder instead blanks
    ''' and re-enables the entry fields, ready for a new connection.
    ''' </summary>
    Private Sub clstDatabases_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstDatabases.SelectionChanged
        ' Description: Event fired by either a click by the user or a changed index setting '
        Dim repositoryDatabaseConnection As Structures.DatabaseConnectionStructure
        Dim itm As New ListBoxItem
        repositoryDatabaseConnection = New Structures.DatabaseConnectionStructure
        If clstDatabases.SelectedIndex > 0 Then
            itm = CType(clstDatabases.SelectedItem(), ListBoxItem)
            ' The Tag holds LabelledText.Label as set in Fill_Combobox_Database_Names. For
            ' example, a Tag of " 42 " trims to "42" and becomes key 42. A Tag that is not an
            ' integer would throw here.
            my_DATABASE_CONNECTION_KEY = Convert.ToInt32(itm.Tag.ToString().Trim())
            repositoryDatabaseConnection.KEY = my_DATABASE_CONNECTION_KEY
            ' The structure is passed ByRef, and on success the data layer fills it from the
            ' stored row matching KEY.
            If Get_Database_Connection(repositoryDatabaseConnection) > -1 Then
                Call Display_This_Database_Connection(repositoryDatabaseConnection)
            Else
                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22392))
            End If
        Else
            Call Blank_All_Non_Selectable_Fields_And_Buttons()
        End If
    End Sub
    '
    '*********************************************************************************
    ' COMBO-BOX SELECTION CHANGED SELECTIONS E.G. OPTIONS TO ACTION
    '********************************************************************************
    Private Sub chkWindowsAuthentication_Click(sender As Object, e As RoutedEventArgs) Handles chkWindowsAuthentication.Click
        ' Description: Toggles the state .IsEnabled property for the password and userid textboxes because these must be superceded by "integrated security"
        '
        Call UseWindowsAuthentication(chkWindowsAuthentication.IsChecked)
    End Sub
    '
    '*********************************************************************************
    ' HAND CURSOR <--> ARROW CURSOR
    '********************************************************************************
    Private Sub lblNewFileCaption_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnNewDatabaseConnection.MouseEnter
        ' Marking the event handled stops it from bubbling further. The same pattern is repeated
        ' for each button's enter and leave handlers.
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub
    Private Sub lblNewFileCaption_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnNewDatabaseConnection.MouseLeave
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Puts the screen back to its just-loaded state: the server list is refilled, the lower lists
    ''' are cleared and disabled, and the entry fields are blanked and re-enabled.
    ''' </summary>
    Private Sub btnNewDatabaseConnection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnNewDatabaseConnection.Click
        '
        ' Description: Reloads the list of servers and clears the connection details ready for a new definition
        '
        Dim continueProcessing As Boolean = True
        Dim servers As New ArrayList
        '
        my_DATABASE_CONNECTION_KEY = 0 ' ensures that we show the first object.
        If Fill_List_Of_Database_Servers(servers) > -1 Then
            Call Fill_Combobox_Sql_Servers(servers)
            ' Clear all comboboxes back to initial state
            clstSqlServerInstances.Items.Clear()
            clstSqlServerInstances.IsEnabled = False
            clstDatabases.Items.Clear()
            clstDatabases.IsEnabled = False
            ' Blanking also re-enables the server, instance and database boxes that
            ' Display_This_Database_Connection had locked.
            Call Blank_All_Non_Selectable_Fields_And_Buttons()
            Call Clear_Message()
        Else
            continueProcessing = False
            Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
        End If
        If continueProcessing Then
            Call Clear_Message()
        End If
        e.Handled = True
    End Sub
    Private Sub lblSaveCaption_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnSaveDatabaseConnection.MouseEnter
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub
    Private Sub lblSaveCaption_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnSaveDatabaseConnection.MouseLeave
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Saves the fields as a connection. The current database selection picks the path: the
    ''' placeholder (or no selection) adds a new connection, while a real database item stores the
    ''' connection again under my_DATABASE_CONNECTION_KEY. Afterwards the lists are rebuilt and the
    ''' fields blanked.
    ''' </summary>
    Private Sub btnSaveDatabaseConnection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSaveDatabaseConnection.Click
        ' Description: This procedure collects the current data associated with this connection and saves
        '
        Dim servers As New ArrayList
        Dim repositoryDatabaseConnection As Structures.DatabaseConnectionStructure
        repositoryDatabaseConnection = New Structures.DatabaseConnectionStructure
        Call Clear_Message()
        ' This resets KEY to 0, so the add path sends key 0, and the other path has to copy the
        ' page's key back in.
        Call GetDatabaseConnectionInClassObject(repositoryDatabaseConnection)
        ' If validation fails, Is_Valid_Database_Connection has already shown the validator's
        ' message, and nothing is saved or cleared.
        If Is_Valid_Database_Connection(repositoryDatabaseConnection) Then
            ' A new connection is added
            If clstDatabases.SelectedIndex <= 0 Then
                If Add_Database_Connection(repositoryDatabaseConnection) > -1 Then
                    Call Display_Message(StringResolver.GetString(17745), StringResolver.GetString(21700))
                Else
                    Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(21651))
                End If
            End If
            ' An existing connection is stored again under its own key
            If clstDatabases.SelectedIndex > 0 Then
                repositoryDatabaseConnection.KEY = my_DATABASE_CONNECTION_KEY
                If Update_Existing_Database_Connection(repositoryDatabaseConnection) > -1 Then
                    Call Display_Message(StringResolver.GetString(17745), StringResolver.GetString(21607))
                Else
                    Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(21552))
                End If
            End If
            If Fill_List_Of_Database_Servers(servers) > -1 Then
                Call Fill_Combobox_Sql_Servers(servers)
            Else
                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If
            ' Setting the server placeholder raises clstServers_SelectionChanged, which clears the
            ' instance and database lists even before the explicit clears below.
            clstServers.SelectedIndex = 0
            clstSqlServerInstances.Items.Clear()
            clstSqlServerInstances.IsEnabled = False
            clstDatabases.Items.Clear()
            clstDatabases.IsEnabled = False
            '
            ' Blank out all non-selectable interaction fields to save accidental modification by the user.
            Call Blank_All_Non_Selectable_Fields_And_Buttons()
        End If
        e.Handled = True
    End Sub
    Private Sub lblDeleteCaption_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnDeleteDatabaseConnection.MouseEnter
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub
    Private Sub lblDeleteCaption_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnDeleteDatabaseConnection.MouseLeave
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Deletes the chosen database's connection after an OK/Cancel prompt. It reloads the
    ''' connection first, so that its details are on screen and can be passed to
    ''' Record_Database_Connection_Change after the delete call. On success it rebuilds the lists as
    ''' Save does.
    ''' </summary>
    Private Sub btnDeleteDatabaseConnection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDeleteDatabaseConnection.Click
        '
        ' Description: This procedure deletes the currently selected connection from the repository database.
        Dim continueProcessing As Boolean = True
        Dim result As Integer = 0
        Dim servers As New ArrayList
        Dim repositoryDatabaseConnection As Structures.DatabaseConnectionStructure
        Dim dlgResult As System.Windows.Forms.DialogResult
        Dim itm As New ListBoxItem
        repositoryDatabaseConnection = New Structures.DatabaseConnectionStructure
        ' Nothing happens unless a real database item is chosen. In that case continueProcessing
        ' stays True and only the message is cleared.
        If clstDatabases.SelectedIndex > 0 Then
            ' The WPF MessageBoxResult is cast to the Windows Forms DialogResult so that it can be
            ' compared in the Select Case below.
            dlgResult = CType(MessageBox.Show(StringResolver.GetString(21946), StringResolver.GetString(18574), MessageBoxButton.OKCancel, MessageBoxImage.Question), System.Windows.Forms.DialogResult)
            Select Case dlgResult
                Case System.Windows.Forms.DialogResult.OK
                    MessageBox.Show(StringResolver.GetString(21792), StringResolver.GetString(18574), MessageBoxButton.OK, MessageBoxImage.Information)
                    itm = CType(clstDatabases.SelectedItem(), ListBoxItem)
                    ' The key is read again from the selected item rather than trusted from the
                    ' field, because the field may be stale after New or Save.
                    my_DATABASE_CONNECTION_KEY = Convert.ToInt32(itm.Tag.ToString().Trim())
                    repositoryDatabaseConnection.KEY = my_DATABASE_CONNECTION_KEY
                    If Get_Database_Connection(repositoryDatabaseConnection) <= -1 Then
                        Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22392))
                        Return
                    End If
                    Call Display_This_Database_Connection(repositoryDatabaseConnection)
                    ' A key of 0 or less means that no stored connection applies, so neither the
                    ' delete nor the change record is attempted.
                    If my_DATABASE_CONNECTION_KEY > 0 Then
                        '
                        ' Now Delete this single connection from the repository database.
                        result = Delete_Database_Connection(my_DATABASE_CONNECTION_KEY)
                        If result < 0 Then
                            Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(23164))
                            Return
                        End If
                        result = Record_Database_Connection_Change(repositoryDatabaseConnection)
                        If result < 0 Then
                            Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(23544))
                            Return
                        End If
                        If result > -1 Then
                            continueProcessing = False
                            '
                            ' Display the saved list of servers on the screen again.
                            If Fill_List_Of_Database_Servers(servers) > -1 Then
                                Call Fill_Combobox_Sql_Servers(servers)
                                clstSqlServerInstances.Items.Clear()
                                clstSqlServerInstances.IsEnabled = False
                                clstDatabases.Items.Clear()
                                clstDatabases.IsEnabled = False
                                '
                                ' Blank out all non-selectable interaction fields - again - to save accidental modification by the user.
                                Call Blank_All_Non_Selectable_Fields_And_Buttons()
                                Call Display_Message(StringResolver.GetString(17745), StringResolver.GetString(23405))
                            Else
                                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(23356))
                            End If
                        End If
                    End If
                ' Any answer other than OK shows an error-coloured message and sets
                ' continueProcessing to False, so that the message is not cleared straight away.
                Case Else
                    continueProcessing = False
                    Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22718))
            End Select
        End If
        If continueProcessing Then
            Call Clear_Message()
        End If
        e.Handled = True
    End Sub
    Private Sub lblTestCaption_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnTestDatabaseConnection.MouseEnter
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub
    Private Sub lblTestCaption_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnTestDatabaseConnection.MouseLeave
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Validates the fields and then asks a ConnectionWrapper built for my_SERVER_NAME to count
    ''' objects through the connection. A result above -1 is reported as success.
    ''' </summary>
    Private Sub btnTestDatabaseConnection_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnTestDatabaseConnection.Click
        Dim repositoryDatabaseConnection As Structures.DatabaseConnectionStructure
        Dim TestConnection As ConnectionWrapper
        Dim continueProcessing As Boolean = True
        repositoryDatabaseConnection = New Structures.DatabaseConnectionStructure
        ' The wrapper is built on every click, even when validation later fails.
        TestConnection = New ConnectionWrapper(StringResolver.GetString(18610), my_SERVER_NAME)
        '
        ' Grab the current data from the screen
        Call GetDatabaseConnectionInClassObject(repositoryDatabaseConnection)
        If Is_Valid_Database_Connection(repositoryDatabaseConnection) Then
            ' The wait cursor is shown only around the CountObjects call and is restored in both
            ' outcomes. An exception from CountObjects would leave the wait cursor set.
            Me.Cursor = Cursors.Wait
            continueProcessing = False
            If TestConnection.CountObjects(repositoryDatabaseConnection) > -1 Then
                Call Display_Message(StringResolver.GetString(17745), StringResolver.GetString(22654))
            Else
                Call Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22556))
            End If
            Me.Cursor = Cursors.Arrow
        Else
            continueProcessing = False
        End If
        If continueProcessing Then
            Call Clear_Message()
        End If
        e.Handled = True
    End Sub
    '
    '*********************************************************************************
    ' SCREEN <--> CONNECTION STRUCTURE
    '********************************************************************************
    Private Sub GetDatabaseConnectionInClassObject(ByRef repositoryDatabaseConnection As Structures.DatabaseConnectionStructure)
        repositoryDatabaseConnection.KEY = 0
        repositoryDatabaseConnection.SERVER = txtServer.Text.Trim()
        repositoryDatabaseConnection.SQL_SERVER_INSTANCE = txtSQLServerInstance.Text.Trim()
        repositoryDatabaseConnection.DATABASE = txtDatabase.Text.Trim()
        ' With Windows authentication, the flag is 'Y' and the credentials are stored as empty
        ' strings, whatever is typed. Otherwise, the flag is 'N' and the trimmed user id and
        ' password are kept.
        If chkWindowsAuthentication.IsChecked Then
            repositoryDatabaseConnection.WINDOWS_AUTHENTICATION = "Y"c
            repositoryDatabaseConnection.USER_ID = ""
            repositoryDatabaseConnection.PASSWORD = ""
        Else
            repositoryDatabaseConnection.WINDOWS_AUTHENTICATION = "N"c
            repositoryDatabaseConnection.USER_ID = txtDatabaseUserId.Text.Trim()
            repositoryDatabaseConnection.PASSWORD = txtDatabasePassword.Text.Trim()
        End If
        repositoryDatabaseConnection.COMMENTS = txtComments.Text.Trim()
    End Sub
    ''' <summary>
    ''' Delegates the checks to ConnectionValidator. On failure it shows the validator's own message
    ''' as an error, so callers only need to test the Boolean.
    ''' </summary>
    Private Function Is_Valid_Database_Connection(ByVal repositoryDatabaseConnection As Structures.DatabaseConnectionStructure) As Boolean
        Dim validator As ConnectionValidator
        Dim errorMessage As String = ""
        validator = New ConnectionValidator()
        If validator.ValidateConnection(repositoryDatabaseConnection, errorMessage) Then
            Return True
        End If
        Call Display_Message(StringResolver.GetString(17747), errorMessage)
        Return False
    End Function
    ''' <summary>
    ''' Passes the upper-cased, trimmed Comments setting from a fresh SettingsStore to a ViewRouter
    ''' bound to this page.
    ''' </summary>
    Private Sub Route_This_Page()
        Dim settings As SettingsStore
        Dim router As ViewRouter
        router = New ViewRouter(Me)
        settings = New SettingsStore()
        router.Route(settings.Comments.ToUpper().Trim())
    End Sub
    '
    '*********************************************************************************
    ' ENABLE / DISABLE / BLANK FIELDS
    '********************************************************************************
    Private Sub Initial_Disable_All_Selectable_Fields_And_Buttons()
        ' Used only when no repository is defined. It also disables every button, so the page can
        ' then only be left, not used.
        clstServers.IsEnabled = False
        clstSqlServerInstances.IsEnabled = False
        clstDatabases.IsEnabled = False
        txtServer.IsEnabled = False
        txtSQLServerInstance.IsEnabled = False
        txtDatabase.IsEnabled = False
        chkWindowsAuthentication.IsEnabled = False
        txtDatabaseUserId.IsEnabled = False
        txtDatabasePassword.IsEnabled = False
        txtComments.IsEnabled = False
        btnNewDatabaseConnection.IsEnabled = False
        btnSaveDatabaseConnection.IsEnabled = False
        btnDeleteDatabaseConnection.IsEnabled = False
        btnTestDatabaseConnection.IsEnabled = False
    End Sub
    ''' <summary>
    ''' The instance and database lists are left out on purpose: they are enabled only when a server
    ''' or instance selection has filled them.
    ''' </summary>
    Private Sub Enable_All_Selectable_Fields_And_Buttons()
        clstServers.IsEnabled = True
        txtServer.IsEnabled = True
        txtSQLServerInstance.IsEnabled = True
        txtDatabase.IsEnabled = True
        chkWindowsAuthentication.IsEnabled = True
        txtDatabaseUserId.IsEnabled = True
        txtDatabasePassword.IsEnabled = True
        txtComments.IsEnabled = True
        btnNewDatabaseConnection.IsEnabled = True
        btnSaveDatabaseConnection.IsEnabled = True
        btnDeleteDatabaseConnection.IsEnabled = True
        btnTestDatabaseConnection.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Each Fill_Combobox method clears its list, adds the placeholder at index 0, then adds the
    ''' entries and selects index 0. An empty list instead leaves the list cleared and disabled,
    ''' with no placeholder.
    ''' </summary>
    Private Sub Fill_Combobox_Sql_Servers(ByVal servers As ArrayList)
        Dim itm As ListBoxItem
        If servers.Count <> 0 Then
            clstServers.IsEnabled = True
            clstServers.Items.Clear()
            itm = New ListBoxItem
            itm.Content = StringResolver.GetString(18668)
            clstServers.Items.Add(itm)
            For Each server As String In servers
                itm = New ListBoxItem
                itm.Content = server
                clstServers.Items.Add(itm)
            Next
            ' Selecting the placeholder raises clstServers_SelectionChanged, which clears both
            ' lower lists.
            clstServers.SelectedIndex = 0
        Else
            clstServers.IsEnabled = False
            clstServers.Items.Clear()
        End If
    End Sub
    Private Sub Fill_Combobox_Sql_Instances(ByVal instances As ArrayList)
        Dim itm As ListBoxItem
        If instances.Count <> 0 Then
            clstSqlServerInstances.IsEnabled = True
            clstSqlServerInstances.Items.Clear()
            itm = New ListBoxItem
            itm.Content = StringResolver.GetString(18668)
            clstSqlServerInstances.Items.Add(itm)
            For Each instance As String In instances
                itm = New ListBoxItem
                itm.Content = instance
                clstSqlServerInstances.Items.Add(itm)
            Next
            clstSqlServerInstances.SelectedIndex = 0
        Else
            clstSqlServerInstances.IsEnabled = False
            clstSqlServerInstances.Items.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Each item carries the connection key in Tag and shows the database name as Content.
    ''' clstDatabases_SelectionChanged and Delete parse that Tag back into an integer.
    ''' </summary>
    Private Sub Fill_Combobox_Database_Names(ByVal databases As ArrayList)
        Dim itm As ListBoxItem
        If databases.Count <> 0 Then
            clstDatabases.IsEnabled = True
            clstDatabases.Items.Clear()
            itm = New ListBoxItem
            itm.Content = StringResolver.GetString(18668)
            clstDatabases.Items.Add(itm)
            For Each database As LabelledText In databases
                itm = New ListBoxItem
                itm.Tag = database.Label
                itm.Content = database.TEXT
                clstDatabases.Items.Add(itm)
            Next
            ' Selecting the placeholder raises clstDatabases_SelectionChanged, which blanks the
            ' entry fields. Callers that want a server or instance shown must write it after this
            ' call.
            clstDatabases.SelectedIndex = 0
        Else
            clstDatabases.IsEnabled = False
            clstDatabases.Items.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Shows a loaded connection with its server, instance and database boxes disabled, so those
    ''' values cannot be edited for the connection being shown. It also clears any message.
    ''' </summary>
    Private Sub Display_This_Database_Connection(ByVal repositoryDatabaseConnection As Structures.DatabaseConnectionStructure)
        Dim windowsAuthentication As Char
        txtServer.IsEnabled = False
        txtSQLServerInstance.IsEnabled = False
        txtDatabase.IsEnabled = False
        txtServer.Text = repositoryDatabaseConnection.SERVER
        txtSQLServerInstance.Text = repositoryDatabaseConnection.SQL_SERVER_INSTANCE
        txtDatabase.Text = repositoryDatabaseConnection.DATABASE
        windowsAuthentication = repositoryDatabaseConnection.WINDOWS_AUTHENTICATION
        ' The stored flag is compared with the single character from resource 22996. When they
        ' match, the connection is shown with SQL authentication and its stored credentials; any
        ' other flag value shows Windows authentication with empty, disabled credential boxes.
        ' Convert.ToChar throws unless the resource is exactly one character long.
        If windowsAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then
            chkWindowsAuthentication.IsChecked = False
            txtDatabaseUserId.Text = repositoryDatabaseConnection.USER_ID
            txtDatabasePassword.Text = repositoryDatabaseConnection.PASSWORD
            txtDatabaseUserId.IsEnabled = True
            txtDatabasePassword.IsEnabled = True
        Else
            chkWindowsAuthentication.IsChecked = True
            txtDatabaseUserId.Text = ""
            txtDatabasePassword.Text = ""
            txtDatabaseUserId.IsEnabled = False
            txtDatabasePassword.IsEnabled = False
        End If
        txtComments.Text = repositoryDatabaseConnection.COMMENTS
        lblMessage.Content = ""
    End Sub
    ''' <summary>
    ''' Undoes Display_This_Database_Connection: the identity boxes are re-enabled and every text
    ''' box is emptied. Authentication is set back to SQL, which leaves the credential boxes
    ''' enabled.
    ''' </summary>
    Private Sub Blank_All_Non_Selectable_Fields_And_Buttons()
        txtServer.IsEnabled = True
        txtSQLServerInstance.IsEnabled = True
        txtDatabase.IsEnabled = True
        Me.UseWindowsAuthentication(False)
        txtServer.Text = ""
        txtSQLServerInstance.Text = ""
        txtDatabase.Text = ""
        txtDatabaseUserId.Text = ""
        txtDatabasePassword.Text = ""
        txtComments.Text = ""
    End Sub
    ''' <summary>
    ''' Both credential boxes are emptied on every call, so ticking or unticking the checkbox throws
    ''' away anything typed. The checkbox is also set to match, so callers can use this method to
    ''' force either mode.
    ''' </summary>
    Private Sub UseWindowsAuthentication(ByVal useIntegratedSecurity As Boolean)
        txtDatabaseUserId.Text = ""
        txtDatabasePassword.Text = ""
        If useIntegratedSecurity Then
            chkWindowsAuthentication.IsChecked = True
            txtDatabaseUserId.IsEnabled = False
            txtDatabasePassword.IsEnabled = False
        Else
            chkWindowsAuthentication.IsChecked = False
            txtDatabaseUserId.IsEnabled = True
            txtDatabasePassword.IsEnabled = True
        End If
    End Sub
    '
    '*********************************************************************************
    ' MESSAGES
    '********************************************************************************
    Private Sub Display_Current_Repository_On_Screen(ByVal repositoryName As String)
        lblCurrentlySelectedRepository.Content = repositoryName
    End Sub
    Private Sub Clear_Message()
        lblMessage.Content = ""
    End Sub
    ''' <summary>
    ''' The type is upper-cased before it is compared with the two resource strings. One match sets
    ''' a red foreground, and the other sets a brush parsed from resource 22215. Any other type
    ''' keeps the label's current colour, and the message text is set in every case.
    ''' </summary>
    Private Sub Display_Message(ByVal messageType As String, ByVal message As String)
        Dim messageTypeUpper As String
        Dim converter As New BrushConverter
        messageTypeUpper = messageType.ToUpper()
        If messageTypeUpper = StringResolver.GetString(17747) Then
            lblMessage.Foreground = Brushes.Red
        ElseIf messageTypeUpper = StringResolver.GetString(17745) Then
            lblMessage.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        End If
        lblMessage.Content = message
    End Sub
    '
    '*********************************************************************************
    ' REPOSITORY DATA ACCESS
    '********************************************************************************
    Private Function Fill_List_Of_Database_Servers(ByRef servers As ArrayList) As Integer
        ' Each data-access helper builds a new SourceControlDataAccess for the repository
        ' connection string and returns the data layer's integer result unchanged. Callers treat
        ' any value above -1 as success, and the ByRef lists are filled by the data layer.
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.ListDatabaseObjectEntries(servers)
    End Function
    Private Function Fill_List_Of_Database_Instances(ByVal server As String, ByRef instances As ArrayList) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.FindDatabaseObjects(server, instances)
    End Function
    Private Function Fill_List_Of_Database_Names(ByVal server As String, ByVal instance As String, ByRef databases As ArrayList) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.FindDatabaseObjectsByKey(server, instance, databases)
    End Function
    Private Function Fill_List_Of_Databases_For_Server(ByVal server As String, ByRef databases As ArrayList) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.FindDatabaseObjectsByName(server, databases)
    End Function
    Private Function Get_Database_Connection(ByRef repositoryDatabaseConnection As Structures.DatabaseConnectionStructure) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.GetDatabaseConnection(repositoryDatabaseConnection)
    End Function
    Private Function Add_Database_Connection(ByVal repositoryDatabaseConnection As Structures.DatabaseConnectionStructure) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.AddDatabaseConnection(repositoryDatabaseConnection)
    End Function
    Private Function Update_Existing_Database_Connection(ByVal repositoryDatabaseConnection As Structures.DatabaseConnectionStructure) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        ' The result of RemoveDatabaseConnection for the structure is passed back as it stands.
        ' Save calls this with KEY set to my_DATABASE_CONNECTION_KEY.
        Return data.RemoveDatabaseConnection(repositoryDatabaseConnection)
    End Function
    Private Function Delete_Database_Connection(ByVal connectionKey As Integer) As Integer
        Dim data As New SourceControlDataAccess(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        Return data.DeleteDatabaseConnection(connectionKey)
    End Function
    ''' <summary>
    ''' Gets a version string through a ConnectionWrapper on the repository connection, then passes
    ''' it together with the deleted connection's details to LinkRecordToDatabase. Unlike the other
    ''' helpers, the data-access object here is built with True as its first argument.
    ''' </summary>
    Private Function Record_Database_Connection_Change(ByVal repositoryDatabaseConnection As Structures.DatabaseConnectionStructure) As Integer
        Dim data As SourceControlDataAccess
        Dim wrapper As ConnectionWrapper
        Dim version As String = ""
        wrapper = New ConnectionWrapper(StringResolver.GetString(19666), my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        data = New SourceControlDataAccess(True, my_REPOSITORY_DEFINITION_STRUCTURE.REPOSITORY_CONNECTION_STRING)
        version = wrapper.GetVersion()
        Return data.LinkRecordToDatabase(repositoryDatabaseConnection, version)
    End Function

End Class
End Namespace
