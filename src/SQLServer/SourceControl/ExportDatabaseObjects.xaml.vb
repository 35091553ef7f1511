Imports System.Windows
Imports System.Windows.Controls

Namespace SQLServer.SourceControl
Partial Public Class ExportDatabaseObjectsPage

#Region "Global Variables"
   Dim gblnLatestVersion As Boolean = False
   ''' <summary>
   ''' Set only inside ControlEmpty. It makes the list SelectionChanged handlers return early while
   ''' lists are cleared.
   ''' </summary>
   Dim gblnSelectedItemChanged As Boolean = False
   ''' <summary>
   ''' Set while the grid or a list is emptied, so DataGrid_SelectionChanged ignores the change.
   ''' </summary>
   Dim gblnDataGridLoading As Boolean = False
   ''' <summary>
   ''' Set only while Fill_ComboBoxInstance runs after a server pick.
   ''' </summary>
   Dim gblnInstancesLoading As Boolean = False
   Dim gblnNewDatabaseSelected As Boolean = False
   Dim gintSQLServerDatabaseId As Integer = 0
   Dim gstrDatabaseObjectType As String = ""
   Dim gstrServerName As String = ""
   Dim gRepositoryDefinitionStructure As Structures.RepositoryDefinitionStructure = Nothing
   ''' <summary>
   ''' Holds the last script loaded from a grid row. The Expand button reads it.
   ''' </summary>
   Dim gSmoSqlScriptStructure As Structures.SMO.SqlScriptStructure = Nothing
#End Region

#Region "Event Handlers"
#Region "Form Management Event Handlers"
   Private Sub Form_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      Dim alValues As New ArrayList
      Dim ssSettings As SettingsStore = New SettingsStore()

      Me.Do_RoutePage()

      Me.gstrServerName = ssSettings.ServerName
      Me.gintSQLServerDatabaseId = 0
      Me.gRepositoryDefinitionStructure = CType(ssSettings.ExtraValue, Structures.RepositoryDefinitionStructure)

      ' A repository without a name leaves every list empty and disabled.
      If (Me.gRepositoryDefinitionStructure.REPOSITORY_NAME IsNot Nothing) Then
         Me.Set_LabelCurrentlySelectedRepository(Me.gRepositoryDefinitionStructure.REPOSITORY_NAME)

         'Retrieve all servers to begin filling lists
         If (Me.Retrieve_AllServers(alValues) > -1) Then
            'A successful retrieval.  Empty the comboboxes and enable only the server list.
            Me.ControlEmpty(1)
            Me.ControlEmpty(2)
            Me.ControlEmpty(3)
            Me.ControlEmpty(4)
            Me.ControlMakeVisible()
            Me.ControlEnable(1)
            Me.ControlDisable(2)
            Me.ControlDisable(3)
            Me.ControlDisable(4)
            Me.Make_AvalonControlsInvisible()

            'Add the servers to the combobox.
            Me.Fill_ComboBoxServer(alValues)
         Else
            'ERROR: Empty and disable all comboboxes.
            Me.ControlEmpty(1)
            Me.ControlEmpty(2)
            Me.ControlEmpty(3)
            Me.ControlEmpty(4)
            Me.ControlMakeInvisible()
            Me.ControlDisable(1)
            Me.ControlDisable(2)
            Me.ControlDisable(3)
            Me.ControlDisable(4)
            Me.Make_AvalonControlsInvisible()
            Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22136))
         End If
      Else
         'No repository selected.  Empty and disable all comboboxes.
         Me.Set_LabelCurrentlySelectedRepository(StringResolver.GetString(18548))
         Me.ControlEmpty(1)
         Me.ControlEmpty(2)
         Me.ControlEmpty(3)
         Me.ControlEmpty(4)
         Me.ControlMakeInvisible()
         Me.ControlDisable(1)
         Me.ControlDisable(2)
         Me.ControlDisable(3)
         Me.ControlDisable(4)
         Me.Make_AvalonControlsInvisible()
      End If
   End Sub
#End Region

#Region "Combobox Selection Changed"
   Private Sub Combobox_Server_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstServers.SelectionChanged
      Dim alValues As New ArrayList
      Dim lbiItem As New ListBoxItem
      Dim strServerName As String = ""

      'Empty and disable the comboboxes that depend on the selected server.
      Me.ControlEmpty(2)
      Me.ControlEmpty(3)
      Me.ControlEmpty(4)
      Me.Do_ClearTextArea()
      Me.ControlDisable(2)
      Me.ControlDisable(3)
      Me.ControlDisable(4)
      Me.Make_AvalonControlsInvisible()

      'Check for Selection Changed event trigger when loading comboboxes with items
      If (Me.gblnSelectedItemChanged) Then
         ' ControlEmpty sets this flag while it clears a list. The clearing above runs even on a
         ' suppressed event, so the dependent lists end up empty either way.
         Exit Sub
      End If

      ' Index 0 is the blank row that the Fill procedures insert and select, so refilling a list
      ' lands here and does nothing more. Index -1 (an empty list) matches neither branch.
      If (Me.clstServers.SelectedIndex = 0) Then
         'A blank value was selected.
         Exit Sub
      ElseIf (Me.clstServers.SelectedIndex > 0) Then
         'A specific value was selected (not the first value in the list).
         Me.ControlEnable(2)

         lbiItem = Me.clstServers.SelectedItem
         strServerName = CStr(lbiItem.Content)

         ' Select Case True runs the first Case whose expression is True. The Retrieve functions
         ' signal success with a value above -1.
         Select Case True
            Case Me.Retrieve_AllServerInstances(strServerName, alValues) > -1
               If (alValues.Count > 0) Then
                  'SQL Server Instances successfully retrieved.  Fill instance list.
                  Me.gblnInstancesLoading = True
                  Me.Fill_ComboBoxInstance(alValues)
                  Me.gblnInstancesLoading = False
                  Me.clstSqlServerInstances.IsEnabled = True
               Else
                  'No instances were found.  Retrieve the databases of the server.
                  Select Case True
                     ' When no instances are recorded, databases are looked up with an empty
                     ' instance name and the instance list stays disabled.
                     Case (Me.Retrieve_AllRepositoryDatabases(strServerName, "", alValues) > -1)
                        Me.Fill_ComboBoxDatabase(alValues)
                        Me.clstSqlServerInstances.IsEnabled = False
                        Me.clstDatabases.IsEnabled = True
                     Case Else
                        Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(18771))
                  End Select
               End If

            Case Else
               'ERROR: An error occurred.
               Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
         End Select
      End If
   End Sub

   Private Sub Combobox_SqlServerInstances_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstSqlServerInstances.SelectionChanged
      Dim alValues As New ArrayList
      Dim lbiItem As New ListBoxItem
      Dim strServerName As String = ""
      Dim strInstanceName As String = ""

      'Empty and disable the comboboxes that depend on the selected instance.
      Me.ControlEmpty(3)
      Me.ControlEmpty(4)
      Me.Do_ClearTextArea()
      Me.ControlDisable(3)
      Me.ControlDisable(4)
      Me.Make_AvalonControlsInvisible()

      'Check whether the instance list is being filled after a server selection.
      If (Me.gblnInstancesLoading) Then
         Exit Sub
      End If

      'Check for the Selection Changed event trigger when loading combobox with items.
      If (Me.gblnSelectedItemChanged) Then
         Exit Sub
      End If

      If (Me.clstSqlServerInstances.SelectedIndex = 0) Then
         'A blank value was selected.
         Exit Sub
      ElseIf (Me.clstSqlServerInstances.SelectedIndex > 0) Then
         'A specific value was selected (not the first value in the list).
         Me.ControlEnable(3)

         ' The server name is read again from the server list. The instance list only has items
         ' after a server other than the blank row was picked.
         lbiItem = Me.clstServers.SelectedItem
         strServerName = CStr(lbiItem.Content)
         lbiItem = Me.clstSqlServerInstances.SelectedItem
         strInstanceName = CStr(lbiItem.Content)

         Select Case True
            Case Me.Retrieve_AllRepositoryDatabases(strServerName, strInstanceName, alValues) > -1
               'Databases successfully retrieved.  Fill database list.
               Me.Fill_ComboBoxDatabase(alValues)

            Case Else
               'ERROR: An error occurred.
               Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22465))
         End Select
      End If
   End Sub

   Private Sub Combobox_Databases_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstDatabases.SelectionChanged
      Dim strDatabaseId As String = ""
      Dim alValues As New ArrayList
      Dim lbiItem As New ListBoxItem
      Dim ifDatabase As IntegerFields = New IntegerFields

      'Empty and disable the database object types.
      Me.ControlEmpty(4)
      Me.Do_ClearTextArea()
      Me.ControlDisable(4)
      Me.Make_AvalonControlsInvisible()

      'Check for SelectionChanged event trigger when loading combobox with items.
      If (Me.gblnSelectedItemChanged) Then
         Exit Sub
      End If

      If (Me.clstDatabases.SelectedIndex = 0) Then
         'A blank value was selected.
         Exit Sub
      ElseIf (Me.clstDatabases.SelectedIndex > 0) Then
         'A specific value was selected (not the first value in the list).
         Me.ControlEnable(4)

         lbiItem = Me.clstDatabases.SelectedItem
         ' Tag holds the database id text from LabelledText.Label. Convert.ToInt32 throws on text
         ' that is not a whole number. The id is kept for the object name and script lookups.
         strDatabaseId = CStr(lbiItem.Tag)
         Me.gintSQLServerDatabaseId = Convert.ToInt32(strDatabaseId.Trim)
         ifDatabase.Field2 = Convert.ToInt32(strDatabaseId.Trim)

         Select Case True
            Case (Me.Retrieve_StoredDatabaseObjectTypes(ifDatabase, alValues) > -1)
               If (alValues.Count > 0) Then
                  'List of database object types is successfully retrieved.
                  Me.Fill_ComboBoxStoredDatabaseObjectTypes(alValues)
               Else
                  ' A Warning
                  Me.ControlDisable(4)
                  Me.Display_Message(StringResolver.GetString(17745), StringResolver.GetString(22970))
               End If
            Case Else
               ' An Error
               Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(22862))
         End Select
      End If
   End Sub

   Private Sub Combobox_DatabaseObjectType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstStoredDatabaseObjectTypes.SelectionChanged
      Dim alValues As ArrayList
      Dim lbiItem As ListBoxItem
      Dim strDatabaseObjectType As String = ""

      lbiItem = New ListBoxItem
      alValues = New ArrayList

      'Set the datagrid to empty as the list of database names will be reloaded.
      Me.Empty_DataGridDatabaseObjectNames()
      Me.Do_ClearTextArea()
      Me.Empty_TextBoxScripts()
      ' The copy and expand buttons are enabled on any type change, even when the blank row is
      ' picked.
      Me.Make_AvalonControlsVisible()
      ' vbNullString is Nothing, so ButtonExpandedScreen_Click reports that there is no script
      ' until a grid row loads one.
      Me.gSmoSqlScriptStructure.SQL_SCRIPT = vbNullString

      'Check for the SelectionChanged event trigger when loading combobox with items.
      If (Me.gblnSelectedItemChanged) Then
         Exit Sub
      End If

      If (Me.clstStoredDatabaseObjectTypes.SelectedIndex = 0) Then
         'A blank value was selected.
         Exit Sub
      ElseIf (Me.clstStoredDatabaseObjectTypes.SelectedIndex > 0) Then
         'A specific value was selected (not the first value in the list).
         lbiItem = Me.clstStoredDatabaseObjectTypes.SelectedItem
         ' Tag holds the type key, not the displayed text. It is kept for the script lookup in
         ' Get_DatabaseObjectSqlScript.
         strDatabaseObjectType = CStr(lbiItem.Tag)
         Me.gstrDatabaseObjectType = strDatabaseObjectType

         Select Case True
            Case (Me.Retrieve_StoredDatabaseObjectNames(strDatabaseObjectType, alValues) > -1)
               'List of database object names successfully retrieved.
               Me.Fill_DataGridDatabaseObjectNames(alValues)

            Case Else
               ' An Error
               Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(24258))
         End Select
      End If
   End Sub

#End Region

#Region "Checkbox Selection"
   Private Sub Checkbox_LatestVersion_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkLatestversion.Click
      ' The flag is read only when object names are retrieved, so a change applies from the next
      ' object type pick. The form is reset back to the server choice.
      Me.gblnLatestVersion = Me.chkLatestversion.IsChecked

      'Reset the query form.
      Me.Set_Defaults()
      Me.ControlEmpty(2)
      Me.ControlEmpty(3)
      Me.ControlEmpty(4)
      Me.Do_ClearTextArea()
      Me.ControlDisable(2)
      Me.ControlDisable(3)
      Me.ControlDisable(4)
      Me.Make_AvalonControlsInvisible()
   End Sub

#End Region

#Region "Button Event Handlers"
   Private Sub Grid_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgExpand.MouseEnter
      ' Change the mouse cursor to a hand to signify that the user can click on the image to expand the datagrid.
      Me.Cursor = System.Windows.Input.Cursors.Hand
   End Sub

   Private Sub Grid_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgExpand.MouseLeave
      ' Change the mouse cursor back to the default.
      Me.Cursor = System.Windows.Input.Cursors.Arrow
   End Sub

   Private Sub Image_Expand_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgExpand.MouseLeftButtonDown
      ' Make the database object text area disappear and change the height of the datagrid to 415.
      Me.dgDatabaseObjectNames.Height = 415

      Me.brdrAvalonEditBorder.Visibility = Visibility.Hidden
      Me.aeteDatabaseObjectScript.Visibility = Visibility.Hidden
   End Sub

   Private Sub Collapse_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgCollapse.MouseEnter
      ' Change the mouse cursor to a hand to signify that the user can click on the image to collapse the datagrid.
      Me.Cursor = System.Windows.Input.Cursors.Hand
   End Sub

   Private Sub Collapse_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgCollapse.MouseLeave
      ' Change the mouse cursor back to the default.
      Me.Cursor = System.Windows.Input.Cursors.Arrow
   End Sub

   Private Sub Image_Collapse_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgCollapse.MouseLeftButtonDown
      ' Make the database object text area appear and change the height of the datagrid to 212.
      Me.dgDatabaseObjectNames.Height = 212

      Me.brdrAvalonEditBorder.Visibility = Visibility.Visible
      Me.aeteDatabaseObjectScript.Visibility = Visibility.Visible
   End Sub

   Private Sub DataGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgDatabaseObjectNames.SelectionChanged
      Dim smoSqlScriptStructure As Structures.SMO.SqlScriptStructure = Nothing

      ' Check to see if the datagrid is being emptied.
      If (Me.gblnDataGridLoading) Then
         Exit Sub
      End If

      smoSqlScriptStructure = Me.dgDatabaseObjectNames.SelectedItem

      Select Case True
         ' GetSqlScript fills the passed structure ByRef. Only a successful result replaces the
         ' stored structure, so Expand always shows the last script that loaded.
         Case (Me.Get_DatabaseObjectSqlScript(smoSqlScriptStructure) > -1)
            Me.gSmoSqlScriptStructure = smoSqlScriptStructure

            ' Show the text area below the datagrid.
            Me.dgDatabaseObjectNames.Height = 212
            Me.brdrAvalonEditBorder.Visibility = Visibility.Visible
            Me.aeteDatabaseObjectScript.Visibility = Visibility.Visible

            ' Retrieve the text for the avalonedittextbox.
            Me.Do_InitializeControl_Avalon()
            ' The script is trimmed for display, and copying takes this trimmed editor text.
            Me.aeteDatabaseObjectScript.Text = smoSqlScriptStructure.SQL_SCRIPT.Trim

         Case Else
            'Failure
            Me.Display_Message(StringResolver.GetString(17747), StringResolver.GetString(24142))
      End Select
   End Sub

   Private Sub ButtonCopyToClipboard_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnCopyToClipboard.MouseEnter
      ' Change the mouse cursor to a hand to signify that the user can click on the button.
      Me.Cursor = System.Windows.Input.Cursors.Hand
      e.Handled = True
   End Sub

   Private Sub ButtonCopyToClipboard_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnCopyToClipboard.MouseLeave
      ' Change the mouse cursor back to the default.
      Me.Cursor = System.Windows.Input.Cursors.Arrow
      e.Handled = True
   End Sub

   Private Sub ButtonCopyToClipboard_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCopyToClipboard.Click
      ' Text made only of whitespace counts as empty.
      If (Me.aeteDatabaseObjectScript.Text.Trim.Length > 0) Then
         System.Windows.Clipboard.SetDataObject(Me.aeteDatabaseObjectScript.Text)
      Else
         Me.Display_Message(StringResolver.GetString(17745), "No Script to Copy")
      End If
   End Sub

   Private Sub ButtonExpandedScreen_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnExpandedScreen.MouseEnter
      ' Change the mouse cursor to a hand to signify that the user can click on the button.
      Me.Cursor = System.Windows.Input.Cursors.Hand
      e.Handled = True
   End Sub

   Private Sub ButtonExpandedScreen_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnExpandedScreen.MouseLeave
      ' Change the mouse cursor back to the default.
      Me.Cursor = System.Windows.Input.Cursors.Arrow
      e.Handled = True
   End Sub

   Private Sub ButtonExpandedScreen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnExpandedScreen.Click
      Dim wndLargeScript As ScriptViewerWindow = New ScriptViewerWindow
      Dim ssSettings As SettingsStore = New SettingsStore()

      ' The stored structure is used here, not the editor text. SQL_SCRIPT is Nothing after an
      ' object type change until a row loads.
      If (Me.gSmoSqlScriptStructure.SQL_SCRIPT IsNot Nothing) Then
         wndLargeScript.SCRIPT_TEXT = Me.gSmoSqlScriptStructure.SQL_SCRIPT.Trim
         ' The owner window comes from the shared settings. ShowDialog blocks until the viewer
         ' closes.
         wndLargeScript.Owner = CType(ssSettings.CustomValue, Window)
         wndLargeScript.ShowDialog()
      Else
         Me.Display_Message(StringResolver.GetString(17745), "No Script to Display")
      End If
   End Sub
#End Region

#End Region

#Region "Do Procedures"
   ''' <summary>
   ''' Runs first on load. The stored route key is upper-cased and trimmed before routing.
   ''' </summary>
   Private Sub Do_RoutePage()
      Dim ssSettings As SettingsStore
      Dim vrRouter As ViewRouter
      Dim pgPage As System.Windows.Controls.Page = Me

      ' Route the page according to the stored setting.
      vrRouter = New ViewRouter(pgPage)
      ssSettings = New SettingsStore()
      vrRouter.Route(ssSettings.Comments.ToUpper.Trim)
   End Sub

   Private Sub Do_ClearTextArea()
      Me.aeteDatabaseObjectScript.Text = ""
   End Sub

   ''' <summary>
   ''' Loads the highlighting definition from the location in resource string 24401 and sets default
   ''' indentation. It runs again for every grid row selected.
   ''' </summary>
   Private Sub Do_InitializeControl_Avalon()
      Dim strAvalonLanguageType As String = ""
      Dim ixrAvalon As System.Xml.XmlTextReader

      Select Case strAvalonLanguageType
         Case Else
            ixrAvalon = New System.Xml.XmlTextReader(StringResolver.GetString(24401))
            ' With no resolver, the reader does not fetch external entities or DTDs referenced by
            ' the highlighting file.
            ixrAvalon.XmlResolver = Nothing
            Try
               Me.aeteDatabaseObjectScript.SyntaxHighlighting = ICSharpCode.AvalonEdit.Highlighting.Xshd.HighlightingLoader.Load(ixrAvalon, ICSharpCode.AvalonEdit.Highlighting.HighlightingManager.Instance)
            Finally
               ixrAvalon.Close()
            End Try
            Me.aeteDatabaseObjectScript.TextArea.IndentationStrategy = New ICSharpCode.AvalonEdit.Indentation.DefaultIndentationStrategy
      End Select
   End Sub
#End Region

#Region "Get and Set Procedures"

   Private Sub Set_LabelCurrentlySelectedRepository(ByVal pstrRepositoryName As String)
      Me.lblCurrentlySelectedRepository.Content = pstrRepositoryName
   End Sub

   ''' <summary>
   ''' An empty source leaves the list cleared and disabled, with no blank row. Otherwise a blank
   ''' row goes at index 0 and the values start at index 1. Selecting index 0 raises
   ''' SelectionChanged. Items must stay ListBoxItem because the handlers cast SelectedItem to
   ''' ListBoxItem.
   ''' </summary>
   Private Sub Fill_ComboBoxServer(ByVal palServers As ArrayList)
      Dim lbiItem As ListBoxItem

      Select Case palServers.Count
         Case 0
            ' Disable the combobox.
            Me.clstServers.IsEnabled = False

            ' Remove all server names
            Me.clstServers.Items.Clear()
         Case Else
            ' Enable the combobox.
            Me.clstServers.IsEnabled = True

            ' Remove all server names
            Me.clstServers.Items.Clear()

            ' Add a blank row to the combobox
            lbiItem = New ListBoxItem
            lbiItem.Content = StringResolver.GetString(18668)
            Me.clstServers.Items.Add(lbiItem)

            ' Each element must be a String, or the loop throws InvalidCastException.
            For Each strValue As String In palServers
               ' Add a row to the combobox
               lbiItem = New ListBoxItem
               lbiItem.Content = strValue
               Me.clstServers.Items.Add(lbiItem)
            Next

            Me.clstServers.SelectedIndex = 0
      End Select
   End Sub

   Private Sub Fill_ComboBoxInstance(ByVal palValues As ArrayList)
      Dim lbiItem As ListBoxItem

      Select Case palValues.Count
         Case 0
            ' Disable the combobox.
            Me.clstSqlServerInstances.IsEnabled = False

            ' Remove all instance names
            Me.clstSqlServerInstances.Items.Clear()
         Case Else
            ' Enable the combobox.
            Me.clstSqlServerInstances.IsEnabled = True

            ' Remove all instance names
            Me.clstSqlServerInstances.Items.Clear()

            ' Add a blank row to the combobox
            lbiItem = New ListBoxItem
            lbiItem.Content = StringResolver.GetString(18668)
            Me.clstSqlServerInstances.Items.Add(lbiItem)

            For Each strValue As String In palValues
               ' Add a row to the combobox
               lbiItem = New ListBoxItem
               lbiItem.Content = strValue
               Me.clstSqlServerInstances.Items.Add(lbiItem)
            Next

            Me.clstSqlServerInstances.SelectedIndex = 0
      End Select
   End Sub

   Private Sub Fill_ComboBoxDatabase(ByVal palValues As ArrayList)
      Dim lbiItem As ListBoxItem

      Select Case palValues.Count
         Case 0
            ' Disable the combobox.
            Me.clstDatabases.IsEnabled = False

            ' Remove all database names
            Me.clstDatabases.Items.Clear()
         Case Else
            'Enable the combobox.
            Me.clstDatabases.IsEnabled = True

            ' Remove all database names
            Me.clstDatabases.Items.Clear()

            'Add a blank row to the combobox
            lbiItem = New ListBoxItem
            lbiItem.Content = StringResolver.GetString(18668)
            Me.clstDatabases.Items.Add(lbiItem)

            ' Label goes to Tag as the database id, and TEXT is what the user sees.
            For Each ltDatabase As LabelledText In palValues
               ' Add a value to the combobox
               lbiItem = New ListBoxItem
               lbiItem.Tag = ltDatabase.Label
               lbiItem.Content = ltDatabase.TEXT

               Me.clstDatabases.Items.Add(lbiItem)
            Next

            Me.clstDatabases.SelectedIndex = 0
      End Select
   End Sub

   Private Sub Fill_ComboBoxStoredDatabaseObjectTypes(ByVal palValues As ArrayList)
      Dim lbiItem As ListBoxItem

      Select Case palValues.Count
         Case 0
            ' Disable the combobox.
            Me.clstStoredDatabaseObjectTypes.IsEnabled = False

            ' Remove all stored database type names
            Me.clstStoredDatabaseObjectTypes.Items.Clear()

         Case Else
            'Enable the combobox.
            Me.clstStoredDatabaseObjectTypes.IsEnabled = True

            ' Remove all stored database type names
            Me.clstStoredDatabaseObjectTypes.Items.Clear()

            ' Add a blank row to the combobox
            lbiItem = New ListBoxItem
            lbiItem.Content = StringResolver.GetString(18668)
            Me.clstStoredDatabaseObjectTypes.Items.Add(lbiItem)

            For Each ltDatabaseObjectType As LabelledText In palValues
               ' Add a value to the combobox
               lbiItem = New ListBoxItem
               lbiItem.Tag = ltDatabaseObjectType.Label
               lbiItem.Content = ltDatabaseObjectType.TEXT

               Me.clstStoredDatabaseObjectTypes.Items.Add(lbiItem)
            Next

            Me.clstStoredDatabaseObjectTypes.SelectedIndex = 0
      End Select
   End Sub

   Private Sub Fill_DataGridDatabaseObjectNames(ByVal alValues As ArrayList)

      ' The ArrayList raises no change notifications, so Refresh makes the grid read it again.
      Me.dgDatabaseObjectNames.ItemsSource = alValues

      ' Force the datagrid to update itself.
      Me.dgDatabaseObjectNames.Items.Refresh()
   End Sub

   Private Sub Set_Defaults()
      Me.clstServers.SelectedIndex = 0
   End Sub

   Private Sub ControlEmpty(ByVal penumType As Integer)
      ' Disable the functions triggered by changing the list box value
      Me.gblnSelectedItemChanged = True
      Me.gblnDataGridLoading = True

      Select Case penumType
         Case 1
            ' Servers
            Me.clstServers.Items.Clear()
         Case 2
            ' Instances
            Me.clstSqlServerInstances.Items.Clear()
         Case 3
            ' Databases
            Me.clstDatabases.Items.Clear()
         Case 4
            ' Database Object Types
            Me.clstStoredDatabaseObjectTypes.Items.Clear()
      End Select

      ' Enable the functions triggered by changing the list box value
      Me.gblnSelectedItemChanged = False
      Me.gblnDataGridLoading = False
   End Sub

   Private Sub Empty_DataGridDatabaseObjectNames()
      Me.gblnDataGridLoading = True
      Me.dgDatabaseObjectNames.ItemsSource = Nothing
      ' ItemsSource is detached first because the Items collection cannot be cleared while a
      ' source is bound. The loading flag makes DataGrid_SelectionChanged ignore the selection
      ' changes this causes.
      Me.dgDatabaseObjectNames.Items.Clear()
      Me.gblnDataGridLoading = False
   End Sub

   Private Sub ControlMakeInvisible()
      Me.chkLatestversion.IsEnabled = False
   End Sub

   Private Sub Make_AvalonControlsVisible()
      ' Make the database object text area buttons available
      Me.btnCopyToClipboard.IsEnabled = True
      Me.btnExpandedScreen.IsEnabled = True
   End Sub

   Private Sub ControlEnable(ByVal penumType As Integer)
      ' Assigning IsEnabled in code replaces the HasItems binding that the XAML sets on the first
      ' three lists. After the first assignment, their enabled state follows only code.
      Select Case penumType
         Case 1
            Me.clstServers.IsEnabled = True
         Case 2
            Me.clstSqlServerInstances.IsEnabled = True
         Case 3
            Me.clstDatabases.IsEnabled = True
         Case 4
            Me.clstStoredDatabaseObjectTypes.IsEnabled = True
      End Select
   End Sub

   Private Sub ControlMakeVisible()
      Me.chkLatestversion.IsEnabled = True
   End Sub

   Private Sub Make_AvalonControlsInvisible()
      ' Make the database object text area buttons unavailable
      Me.btnCopyToClipboard.IsEnabled = False
      Me.btnExpandedScreen.IsEnabled = False
   End Sub

   Private Sub ControlDisable(ByVal penumType As Integer)
      Select Case penumType
         Case 1
            Me.clstServers.IsEnabled = False
         Case 2
            Me.clstSqlServerInstances.IsEnabled = False
         Case 3
            Me.clstDatabases.IsEnabled = False
         Case 4
            Me.clstStoredDatabaseObjectTypes.IsEnabled = False
      End Select
   End Sub

   Private Sub Empty_TextBoxScripts()
      Me.lblMessage.Content = ""
   End Sub

   Private Sub Display_Message(ByVal pstrMessageType As String, ByVal pstrMessage As String)
      Dim strMessageType As String = pstrMessageType.ToUpper

      ' Only the message type is upper-cased, so a match needs resource strings 17747 and 17745 to
      ' be upper case as well. With no match, the label keeps its previous color.
      Select Case strMessageType
         Case StringResolver.GetString(17747)
            ' An Error
            Me.lblMessage.Foreground = System.Windows.Media.Brushes.Red
         Case StringResolver.GetString(17745)
            ' A Warning
            Me.lblMessage.Foreground = System.Windows.Media.Brushes.DarkBlue
      End Select

      Me.lblMessage.Content = pstrMessage
   End Sub

   ''' <summary>
   ''' Each Retrieve function creates a new data access object on the repository connection string
   ''' and returns its result. Callers treat values above -1 as success and then read the ByRef
   ''' list.
   ''' </summary>
   Private Function Retrieve_AllServers(ByRef palValues As ArrayList) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      Retrieve_AllServers = sdaRepository.ListDatabaseObjectEntries(palValues)

   End Function

   Private Function Retrieve_AllServerInstances(ByVal pstrServerName As String, ByRef palServerInstancesFromRepository As ArrayList) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      Retrieve_AllServerInstances = sdaRepository.FindDatabaseObjects(pstrServerName, palServerInstancesFromRepository)

   End Function

   Private Function Retrieve_AllRepositoryDatabases(ByVal pstrServerName As String, _
                                                    ByVal pstrInstanceName As String, _
                                                    ByRef palValues As ArrayList) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      Retrieve_AllRepositoryDatabases = sdaRepository.FindDatabaseObjectsByKey(pstrServerName, pstrInstanceName, palValues)
   End Function

   Private Function Retrieve_StoredDatabaseObjectTypes(ByVal pifDatabase As IntegerFields, _
                                                       ByRef palValues As ArrayList) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      Retrieve_StoredDatabaseObjectTypes = sdaRepository.ListDatabaseConnectionsByTime(pifDatabase, palValues)

   End Function

   Private Function Retrieve_StoredDatabaseObjectNames(ByVal pstrDatabaseObjectType As String, _
                                                       ByRef palValues As ArrayList) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      ' Passes the Latest Version flag and the database id picked earlier.
      Retrieve_StoredDatabaseObjectNames = sdaRepository.FindObjectsByFilter(pstrDatabaseObjectType, Me.gblnLatestVersion, Me.gintSQLServerDatabaseId, palValues)
   End Function

   Private Function Get_DatabaseObjectSqlScript(ByRef pssSqlScript As Structures.SMO.SqlScriptStructure) As Integer
      Dim sdaRepository As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(19666), Me.gRepositoryDefinitionStructure.REPOSITORY_CONNECTION_STRING)

      ' Depends on the object type and database id stored by the earlier list picks.
      Get_DatabaseObjectSqlScript = sdaRepository.GetSqlScript(Me.gstrDatabaseObjectType, _
                                                               Me.gintSQLServerDatabaseId, _
                                                               pssSqlScript)
   End Function
#End Region

End Class
End Namespace
