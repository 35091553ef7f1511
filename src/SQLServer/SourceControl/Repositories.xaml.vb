' Code-behind for a WPF page where the user creates, edits and deletes source-control repository
' definitions kept in a database through SourceControlDataAccess. On load it routes to the view
' named in SettingsStore, shows the repository stored in SettingsStore.ExtraValue as the current
' one, and fills a list with a placeholder entry at index 0 followed by one entry per stored
' repository. Choosing an entry loads it into the edit fields and records its key in
' _intRepositoryKey, which later makes Save update rather than insert. Save and Delete each run a
' chain of data-access calls in which each step runs only if the one before it returned a value
' above -1, then rebuild the list and reset the form.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports SQLServer.SourceControl.Structures

Namespace SQLServer.SourceControl
Partial Public Class RepositoryManagementPage

#Region "Class Level Members"

    ''' <summary>
    ''' True only while PopulateExistingRepositoriesListBox rebuilds the list, so the
    ''' SelectionChanged handler ignores the selection changes that the rebuild causes.
    ''' </summary>
    Private _screenChanged As Boolean = False
    ''' <summary>
    ''' Key of the repository being edited; 0 means the form holds a new repository, which sends
    ''' Save down the insert path and Delete handling resets it.
    ''' </summary>
    Private _intRepositoryKey As Integer = 0
    ''' <summary>
    ''' Set from SettingsStore.ServerName when the page loads and passed as the second argument to
    ''' every SourceControlDataAccess this page creates, so data-access calls made before the Loaded
    ''' event get the initial empty value.
    ''' </summary>
    Private _strEncryptionPassword As String = ""

#End Region

#Region "Constructors"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Page Events"

    ''' <summary>
    ''' Routes to the configured view first, then shows the current repository and fills the list; a
    ''' list result below 0 shows an error and leaves the list untouched.
    ''' </summary>
    Private Sub RepositoriesLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim oRepositorySetting As RepositoryDefinitionStructure = Nothing
        Dim oSettingsStore As SettingsStore = Nothing
        Dim arrRepositories As New ArrayList

        'Initialisation.
        oSettingsStore = New SettingsStore
        oRepositorySetting = Nothing

        'Show the screen requested in the settings.
        Me.RouteToConfiguredView()

        'Populate the server name used by the data access.
        _strEncryptionPassword = oSettingsStore.ServerName

        'Show the currently selected repository.
        oRepositorySetting = DirectCast(oSettingsStore.ExtraValue, RepositoryDefinitionStructure)

        ' A stored setting with no REPOSITORY_NAME is shown as the NOTSET text, so the label
        ' always holds either a name or that marker.
        If oRepositorySetting.REPOSITORY_NAME IsNot Nothing Then
            SetTheCurrentlySelectedRepositoryDisplay(oRepositorySetting.REPOSITORY_NAME)
        Else
            SetTheCurrentlySelectedRepositoryDisplay(Messager.fstrNOTSET)
        End If

        'Load the repositories
        If LoadExistingRepositoryObjectList(arrRepositories) > -1 Then
            ' A successful load that returns no rows disables the list, leaving only the
            ' informational message.
            If arrRepositories.Count > 0 Then
                PopulateExistingRepositoriesListBox(arrRepositories)

            Else
                Me.clstExistingRepositories.IsEnabled = False
                ShowMessage(Messager.fstrINFORMATION, Messager.fstrREPOSITORIESLOADED)
            End If

        Else
            ShowMessage(Messager.fstrERROR, Messager.fstrREPOSITORIESLOADEDERROR)

        End If

    End Sub

#End Region

#Region "Private Subs"

    ''' <summary>
    ''' Builds a ViewRouter around this page and passes it the SettingsStore Comments value,
    ''' upper-cased and trimmed, so stored view names match regardless of case or surrounding
    ''' spaces.
    ''' </summary>
    Private Sub RouteToConfiguredView()
        'Declaration
        Dim oSettingsStore As SettingsStore = Nothing
        Dim oViewRouter As ViewRouter = Nothing
        Dim oPage As Page = Me

        'Initialisation
        oViewRouter = New ViewRouter(oPage)
        oSettingsStore = New SettingsStore

        'Show the screen named in the settings.
        oViewRouter.Route(oSettingsStore.Comments.ToUpper.Trim)
    End Sub

    ''' <summary>
    ''' Rebuilds the list from an ArrayList of RepositoryDefinitionStructure: the placeholder item
    ''' goes at index 0 and each repository follows with its KEY as Tag and its name as Content. For
    ''' example, two stored repositories give three items, and index 2 is the second repository.
    ''' </summary>
    Private Sub PopulateExistingRepositoriesListBox(ByVal e As ArrayList)
        'Declaration
        Dim oObject As RepositoryDefinitionStructure
        Dim oComboBoxItem As System.Windows.Controls.ComboBoxItem

        'Initialisation.
        _screenChanged = True

        'Use the ItemCollection To bind the category data.
        With clstExistingRepositories.Items

            'Clear existing item from the repository.
            .Clear()

            'Add the item used for a new repository.
            oComboBoxItem = New System.Windows.Controls.ComboBoxItem
            ' The placeholder's Tag and Content come from resource strings; other code treats
            ' index 0 as "new repository" and never parses this Tag.
            oComboBoxItem.Tag = StringResolver.GetString(18568)
            oComboBoxItem.Content = StringResolver.GetString(22228)
            Me.clstExistingRepositories.Items.Add(oComboBoxItem)

            'Add each item in the persistent class.
            For Each oObject In e
                oComboBoxItem = New System.Windows.Controls.ComboBoxItem
                ' The Tag holds the key as trimmed text; the selection and delete handlers turn it
                ' back into an Integer with Convert.ToInt32.
                oComboBoxItem.Tag = oObject.KEY.ToString.Trim
                oComboBoxItem.Content = oObject.REPOSITORY_NAME
                Me.clstExistingRepositories.Items.Add(oComboBoxItem)
            Next

        End With

        'Set the index back to the top.
        clstExistingRepositories.SelectedIndex = 0

        ' Clearing the flag only after SelectedIndex is set to 0 keeps the SelectionChanged
        ' handler from resetting the form or loading a record during the rebuild.
        _screenChanged = False
    End Sub

    ''' <summary>
    ''' Sets the form up for a new repository: key 0, message cleared, fields emptied and the name
    ''' field unlocked.
    ''' </summary>
    Private Sub NewRepositoryClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNewRepository.Click
        'Get the ready for the new instance.
        _intRepositoryKey = 0
        ClearMessage()
        ResetRepositoryDefinitionScreen()
        e.Handled = True

    End Sub

    ''' <summary>
    ''' If selecting index 0 changes the selection, the SelectionChanged handler also runs, sees
    ''' index 0 and calls this method again after zeroing _intRepositoryKey; clearing the fields
    ''' twice leaves them the same.
    ''' </summary>
    Private Sub ResetRepositoryDefinitionScreen()
        'Select the new instance.
        If clstExistingRepositories.Items.Count > 0 Then
            clstExistingRepositories.SelectedIndex = 0
        End If

        txtRepositoryName.Text = ""
        txtRepositoryPassword.Text = ""
        txtRepositoryDescription.Text = ""
        ' Unlocks and recolours the name box that PopulateFromRepository locked, because a new
        ' repository needs a name typed in.
        txtRepositoryName.IsEnabled = True
        txtRepositoryName.Background = System.Windows.Media.Brushes.White
        txtRepositoryName.Foreground = System.Windows.Media.Brushes.Black

    End Sub

    Private Sub ResetTheCurrentlySelectedRepositoryDisplay()
        'Initialisation
        SetTheCurrentlySelectedRepositoryDisplay(Messager.fstrNOTSET)
    End Sub

    Private Sub SetTheCurrentlySelectedRepositoryDisplay(ByVal e As String)
        'Initialisation
        lblCurrentlySelectedRepository.Content = e
    End Sub

    Private Sub ClearMessage()
        'Initialisation
        lblMessage.Content = ""
    End Sub

    ''' <summary>
    ''' Sets the message colour from the type, which is upper-cased before it is compared with the
    ''' Messager constants. Error gives red, information gives a brush converted from a resource
    ''' string, and any other type keeps the previous colour. The text is set in every case.
    ''' </summary>
    Private Sub ShowMessage(ByVal e As String, ByVal p_strMessageText As String)
        'Declaration
        Dim strMessageType As String
        Dim oBrushConverter As New System.Windows.Media.BrushConverter

        'Initialisation
        strMessageType = e.ToUpper

        Select Case strMessageType
            Case Messager.fstrERROR
                lblMessage.Foreground = System.Windows.Media.Brushes.Red
            Case Else
                If strMessageType = Messager.fstrINFORMATION Then
                    lblMessage.Foreground = CType(oBrushConverter.ConvertFrom(StringResolver.GetString(22215)), Brush)
                End If
        End Select

        lblMessage.Content = p_strMessageText

    End Sub

    ''' <summary>
    ''' Replaces SettingsStore.ExtraValue with an empty setting, so the page no longer keeps the
    ''' deleted repository as the current one.
    ''' </summary>
    Private Sub ClearCurrentRepositorySetting()
        'Declaration
        Dim oRepositorySetting As RepositoryDefinitionStructure
        Dim oSettingsStore As New SettingsStore

        'Forget the currently selected repository.
        oRepositorySetting = Nothing
        oSettingsStore.ExtraValue = oRepositorySetting
    End Sub

    ''' <summary>
    ''' Loads an existing record into the form and locks and greys the name box, so only the
    ''' password and description can change. The name identifies the repository in the
    ''' current-repository checks made after save and delete.
    ''' </summary>
    Private Overloads Sub PopulateFromRepository(ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure)
        'Initialisation
        txtRepositoryName.IsEnabled = False
        txtRepositoryName.Background = System.Windows.Media.Brushes.LightGray
        txtRepositoryName.Foreground = System.Windows.Media.Brushes.DarkSlateGray
        txtRepositoryName.Text = p_conSourceControlRepositoryStructure.REPOSITORY_NAME
        txtRepositoryPassword.Text = p_conSourceControlRepositoryStructure.REPOSITORY_PASSWORD
        txtRepositoryDescription.Text = p_conSourceControlRepositoryStructure.REPOSITORY_DESCRIPTION
    End Sub

    ''' <summary>
    ''' The hand cursor shows the button is clickable, and marking the event handled stops it
    ''' bubbling further.
    ''' </summary>
    Private Sub NewRepositoryMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnNewRepository.MouseEnter
        'Set the cursor
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub NewRepositoryMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnNewRepository.MouseLeave
        'Set the cursor
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Saves the form. It validates, then inserts when _intRepositoryKey is 0 and updates
    ''' otherwise. After that it either creates the repository in the database or updates it,
    ''' reloads the list, resets the form, and refreshes the stored current repository if it was the
    ''' one saved. The wait cursor stays on until the end of the method.
    ''' </summary>
    Private Sub SaveRepositoryClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSaveRepository.Click
        'Declaration
        Dim conSourceControlRepositoryStructure As RepositoryDefinitionStructure
        Dim arrListOfExistingRepositories As ArrayList
        Dim oSettingsStore As SettingsStore
        Dim strCurrentlySelectedRepository As String
        Dim intKey As Integer = 0

        'Initialisation.
        strCurrentlySelectedRepository = lblCurrentlySelectedRepository.Content.ToString.Trim
        arrListOfExistingRepositories = New ArrayList
        oSettingsStore = New SettingsStore
        conSourceControlRepositoryStructure = Nothing
        ClearMessage()
        Me.Cursor = Cursors.Wait

        ' The directory path comes from SettingsStore.Password rather than from a form field;
        ' InsertRepositoryDefinition sets the same value again.
        conSourceControlRepositoryStructure.REPOSITORY_DIRECTORY_PATH = oSettingsStore.Password.Trim
        conSourceControlRepositoryStructure.REPOSITORY_NAME = txtRepositoryName.Text.Trim
        conSourceControlRepositoryStructure.REPOSITORY_PASSWORD = txtRepositoryPassword.Text.Trim
        conSourceControlRepositoryStructure.REPOSITORY_DESCRIPTION = txtRepositoryDescription.Text.Trim

        'If the object validates then save it to the repository, otherwise return and indicate errors.
        If ValidateProperties(conSourceControlRepositoryStructure) Then
            If _intRepositoryKey = 0 Then
                ' A new repository gets an informational dialog before the insert; editing an
                ' existing one shows no dialog.
                MessageBox.Show(StringResolver.GetString(19824),
                                Messager.fstrAPPLICATION_TITLE,
                                MessageBoxButton.OK,
                                MessageBoxImage.Asterisk)
            End If

            'Save the record.   
            If _intRepositoryKey = 0 Then
                intKey = InsertRepositoryDefinition(conSourceControlRepositoryStructure)

            Else
                ' The key chosen in the list is copied into the structure so that the update
                ' targets that record.
                conSourceControlRepositoryStructure.KEY = _intRepositoryKey
                intKey = UpdateRepositoryDefinition(conSourceControlRepositoryStructure)

            End If

            ' The second step depends on the first: a new definition is followed by
            ' CreateRepository, an edited one by UpdateRepository. Each result replaces intKey, so
            ' the checks below test the second step's result.
            If intKey > -1 Then
                Select Case _intRepositoryKey
                    Case 0
                        intKey = CreateRepositoryWithinDatabase(conSourceControlRepositoryStructure)

                    Case Else
                        intKey = ChangeUserRepositoryPassword(conSourceControlRepositoryStructure)

                End Select

                ' -2 from the second step shows a resource error string, and -1 shows its own
                ' message below.
                If intKey > -1 Then
                    If LoadExistingRepositoryObjectList(arrListOfExistingRepositories) > -1 Then
                        If arrListOfExistingRepositories.Count > 0 Then
                            PopulateExistingRepositoriesListBox(arrListOfExistingRepositories)
                            Me.clstExistingRepositories.IsEnabled = True

                        Else
                            Me.clstExistingRepositories.IsEnabled = False
                        End If

                        ResetRepositoryDefinitionScreen()
                        ' Zeroed after the reset so that the next Save inserts unless the user
                        ' picks another repository.
                        _intRepositoryKey = 0

                        ' Refreshes the stored current repository only when the saved name matches
                        ' the captured label exactly, after trimming; a result below 0 reports a
                        ' partial save.
                        If ValidateRepositoryName(strCurrentlySelectedRepository, conSourceControlRepositoryStructure) > -1 Then
                            ShowMessage(Messager.fstrINFORMATION, "Repository saved successfully.")

                        Else
                            ShowMessage(Messager.fstrERROR, "Repository saved partially.")

                        End If

                    Else
                        ShowMessage(Messager.fstrERROR, "Repository saved partially.")

                    End If
                ElseIf intKey = -2 Then
                    ShowMessage(Messager.fstrERROR, StringResolver.GetString(21093))

                End If

                If intKey = -1 Then
                    ShowMessage(Messager.fstrERROR, "Repository successfully.")

                End If

            ElseIf intKey = -2 Then
                ShowMessage(Messager.fstrERROR, "Repository already exists.")

            ElseIf intKey = -1 Then
                ShowMessage(Messager.fstrERROR, "Repository successfully.")

            End If
        End If

        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    Private Sub SaveRepositoryMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnSaveRepository.MouseEnter
        'Set the cursor
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub SaveRepositoryMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnSaveRepository.MouseLeave
        'Set the cursor
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Deletes the selected repository after a Yes/No confirmation. It looks up the repository key
    ''' by name, deletes the record by the list item's key, clears the stored current repository if
    ''' it was the one deleted, then reloads the list and resets the form.
    ''' </summary>
    Private Sub DeleteRepositoryClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDeleteRepository.Click
        'Declaration
        Dim arrListOfExistingRepositories As ArrayList
        Dim conComboBoxItem As System.Windows.Controls.ComboBoxItem
        Dim conSourceControlRepositoryStructure As RepositoryDefinitionStructure
        Dim conMessageBoxResult As MessageBoxResult
        Dim oSettingsStore As SettingsStore
        Dim intKey As Integer = 0
        Dim strSelectedItemValue As String = ""

        'Initialisation.
        arrListOfExistingRepositories = New ArrayList
        oSettingsStore = New SettingsStore
        conSourceControlRepositoryStructure = Nothing
        ClearMessage()
        ' The stored current repository is read before deleting, so ValidateUniqueName can tell
        ' whether the deleted one was current.
        conSourceControlRepositoryStructure = DirectCast(oSettingsStore.ExtraValue, RepositoryDefinitionStructure)

        'Don't attempt to delete an item of the actual instance is selected.
        If clstExistingRepositories.SelectedIndex <= 0 Then
            ShowMessage(Messager.fstrERROR, StringResolver.GetString(21282))
            Exit Sub
        End If

        conMessageBoxResult = MessageBox.Show(Messager.Confirm_DeleteRepository,
                                              Messager.fstrAPPLICATION_TITLE,
                                              MessageBoxButton.YesNo,
                                              MessageBoxImage.Question)

        ' Any answer other than No continues; the dialog only offers Yes and No.
        If conMessageBoxResult.Equals(MessageBoxResult.No) Then
            Exit Sub
        End If

        Me.Cursor = Cursors.Wait
        ' The form will no longer be editing an existing record, so a Save after deletion takes
        ' the insert path.
        _intRepositoryKey = 0
        conComboBoxItem = CType(clstExistingRepositories.SelectedItem, System.Windows.Controls.ComboBoxItem)
        ' The key comes from the list item's Tag and the name from its Content, both set in
        ' PopulateExistingRepositoriesListBox.
        intKey = Convert.ToInt32(conComboBoxItem.Tag.ToString.Trim)
        strSelectedItemValue = conComboBoxItem.Content.ToString.Trim

        'Delete the repository from the database.
        If DeleteRepository(strSelectedItemValue) > -1 Then
            'Delete the user repository.
            If DeleteUserRepository(intKey) > -1 Then
                ' ValidateUniqueName returns 0 on every path, so this test always passes once the
                ' key deletion succeeds.
                If ValidateUniqueName(strSelectedItemValue, conSourceControlRepositoryStructure) > -1 Then
                    If LoadExistingRepositoryObjectList(arrListOfExistingRepositories) > -1 Then
                        If arrListOfExistingRepositories.Count > 0 Then
                            PopulateExistingRepositoriesListBox(arrListOfExistingRepositories)

                        Else
                            Me.clstExistingRepositories.IsEnabled = False
                        End If

                        ResetRepositoryDefinitionScreen()
                        ShowMessage(Messager.fstrINFORMATION, "Repository deleted successfully.")

                    Else
                        ShowMessage(Messager.fstrERROR, "Repository saved partially.")

                    End If
                Else
                    ShowMessage(Messager.fstrERROR, "Repository does not exist.")

                End If
            Else
                ShowMessage(Messager.fstrERROR, "Repository not deleted.")

            End If
        Else
            ShowMessage(Messager.fstrERROR, "Repository cannot be deleted because it doesn't exist in the database.")

        End If

        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    Private Sub DeleteRepositoryMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnDeleteRepository.MouseEnter
        'Set the cursor
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub DeleteRepositoryMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnDeleteRepository.MouseLeave
        'Set the cursor
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Loads the chosen repository into the form and remembers its key for Save. Selecting index 0
    ''' resets the form instead. The handler returns at once while the list is being rebuilt.
    ''' </summary>
    Private Sub ListOfExistingRepositoriesSelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstExistingRepositories.SelectionChanged
        'Declaration
        Dim conObjectUsedToLoadRepository As RepositoryDefinitionStructure
        Dim conComboBoxItem As System.Windows.Controls.ComboBoxItem
        Dim intKey As Integer = 0

        'Initialisation
        conObjectUsedToLoadRepository = Nothing

        'If the screen is changing then don't post an event.
        If _screenChanged = True Then
            Exit Sub
        End If

        'Clear the erro message.
        ClearMessage()
        ' Zeroed before the branch so that choosing the placeholder always leaves the form in
        ' new-repository mode.
        _intRepositoryKey = 0

        'If the requesting instance is selected then reset the screen.
        If clstExistingRepositories.SelectedIndex = 0 Then
            'Reset the screen
            ResetRepositoryDefinitionScreen()
            Exit Sub
        End If

        'Load the repository so that it can be used to set the password and description.
        conComboBoxItem = CType(clstExistingRepositories.SelectedItem, System.Windows.Controls.ComboBoxItem)
        intKey = Convert.ToInt32(conComboBoxItem.Tag.ToString.Trim)

        'Save the primary key for later when saving the repository
        _intRepositoryKey = Convert.ToInt32(conComboBoxItem.Tag.ToString.Trim)

        ' The structure is passed ByRef, so a result above -1 means FindRepository has filled it
        ' for PopulateFromRepository.
        If LoadExistingRepositoryDefinitionObject(intKey, conObjectUsedToLoadRepository) > -1 Then
            'Populate the screen with existing data.
            Me.PopulateFromRepository(conObjectUsedToLoadRepository)

            'Repository object failed to load.
        Else
            ShowMessage(Messager.fstrERROR, "Selected repository could not be loaded.")

        End If

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Handles the validating of the object.
    ''' </summary>
    ''' <returns>
    ''' True: If the object validates, otherwise false.
    ''' </returns>
    Private Function ValidateProperties(ByRef p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Boolean
        'Declaration
        Dim oRepositoryValidator As RepositoryValidator
        Dim strErrorMessage As String = ""

        oRepositoryValidator = New RepositoryValidator

        ' The validator fills strErrorMessage, which is shown here, so callers only act on the
        ' Boolean.
        If oRepositoryValidator.ValidateRepository(p_conSourceControlRepositoryStructure, strErrorMessage) = False Then
            ShowMessage(Messager.fstrERROR, strErrorMessage)
            Return False
        End If

        'If control arrives here then everything passed.
        Return True

    End Function

    ''' <summary>
    ''' Compares the label captured before the save with the saved name, case-sensitively after
    ''' trimming. On a match it returns the result of re-reading the stored definition into
    ''' SettingsStore; otherwise it returns 0, which callers treat as success.
    ''' </summary>
    Private Function ValidateRepositoryName(ByVal p_strRepositoryName As String, ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer

        If p_strRepositoryName.Trim.Equals(p_conSourceControlRepositoryStructure.REPOSITORY_NAME.Trim) = True Then
            Return ReturnNumberOfRecordsWithRepositoryName()
        End If

        Return 0
    End Function

    ''' <summary>
    ''' If the deleted name matches the stored current repository's name, ignoring case and spaces,
    ''' and CountRepositories returns 0 or more, it resets the label to NOTSET and clears the stored
    ''' setting. A null stored name skips the check.
    ''' </summary>
    Private Function ValidateUniqueName(ByVal p_strCurrentlySelectedRepositoryName As String,
                                        ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim strRepositoryNameAlreadyAdded As String

        'Initialisation
        strRepositoryNameAlreadyAdded = p_conSourceControlRepositoryStructure.REPOSITORY_NAME

        'Only continue if not null
        If strRepositoryNameAlreadyAdded IsNot Nothing Then

            'If the current repository is the one being deleted then forget it.
            If p_strCurrentlySelectedRepositoryName.ToUpper.Trim.Equals(
                p_conSourceControlRepositoryStructure.REPOSITORY_NAME.ToUpper.Trim) = True Then

                ' A failed count leaves the label and setting as they are.
                If CountExistingRepositories(p_conSourceControlRepositoryStructure) <= -1 Then
                    Return 0
                End If

                ResetTheCurrentlySelectedRepositoryDisplay()
                ClearCurrentRepositorySetting()

            End If

        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sets the directory path from SettingsStore.Password and calls PrepareRepository, passing the
    ''' structure ByRef so the data layer can change it; the error text is not shown.
    ''' </summary>
    Private Function InsertRepositoryDefinition(ByRef p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess = Nothing
        Dim oSettingsStore As SettingsStore = Nothing
        Dim strErrorMessage As String = ""

        'Initialisation
        oSettingsStore = New SettingsStore
        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        p_conSourceControlRepositoryStructure.REPOSITORY_DIRECTORY_PATH = oSettingsStore.Password.Trim

        Return oDataAccess.PrepareRepository(p_conSourceControlRepositoryStructure, strErrorMessage)
    End Function

    ''' <summary>
    ''' Loads the stored record for _intRepositoryKey to get its connection string. It returns -1 if
    ''' that load fails; otherwise CompactRepository receives the old connection string together
    ''' with the edited structure.
    ''' </summary>
    Private Function UpdateRepositoryDefinition(ByRef p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess = Nothing
        Dim conExistingRepository As RepositoryDefinitionStructure
        Dim strErrorMessage As String = ""

        'Initialisation
        conExistingRepository = Nothing
        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)

        If LoadExistingRepositoryDefinitionObject(_intRepositoryKey, conExistingRepository) <= -1 Then
            Return -1
        End If

        Return oDataAccess.CompactRepository(conExistingRepository.REPOSITORY_CONNECTION_STRING, p_conSourceControlRepositoryStructure, strErrorMessage)
    End Function

    ''' <summary>
    ''' Returns the result of looking up the repository key by name and the SettingsStore password;
    ''' the caller only checks that it is above -1.
    ''' </summary>
    Private Function DeleteRepository(ByRef p_strRepositoryName As String) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess = Nothing
        Dim oSettingsStore As SettingsStore = Nothing
        Dim strErrorMessage As String
        Dim strPassword As String = ""

        'Initialisation
        strErrorMessage = ""
        oSettingsStore = New SettingsStore
        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        strPassword = oSettingsStore.Password.Trim

        Return oDataAccess.GetRepositoryKey(p_strRepositoryName, strPassword, strErrorMessage)
    End Function

    ''' <summary>
    ''' Every data-access wrapper below builds a new SourceControlDataAccess from the same resource
    ''' string and _strEncryptionPassword. Each returns the integer result and drops the error text.
    ''' </summary>
    Private Function LoadExistingRepositoryDefinitionObject(ByVal p_intKey As Integer, ByRef p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess
        Dim strErrorMessage As String = ""

        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        Return oDataAccess.FindRepository(p_intKey, p_conSourceControlRepositoryStructure, strErrorMessage)
    End Function

    ''' <summary>
    ''' Fills the caller's ArrayList with RepositoryDefinitionStructure items; a result below 0
    ''' means the list could not be read.
    ''' </summary>
    Private Function LoadExistingRepositoryObjectList(ByRef p_arrRepositories As ArrayList) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess
        Dim strErrorMessage As String = ""

        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        Return oDataAccess.ListRepositoryPaths(p_arrRepositories, strErrorMessage)
    End Function

    Private Function CreateRepositoryWithinDatabase(ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess
        Dim strErrorMessage As String = ""

        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        Return oDataAccess.CreateRepository(p_conSourceControlRepositoryStructure, strErrorMessage)
    End Function

    Private Function ChangeUserRepositoryPassword(ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess
        Dim strErrorMessage As String = ""

        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        Return oDataAccess.UpdateRepository(p_conSourceControlRepositoryStructure, strErrorMessage)
    End Function

    Private Function DeleteUserRepository(ByVal p_intKey As Integer) As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess
        Dim strErrorMessage As String = ""

        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        Return oDataAccess.DeleteRepository(p_intKey, strErrorMessage)
    End Function

    ''' <summary>
    ''' Fetches the repository definition and, when the result is above -1, stores it in
    ''' SettingsStore.ExtraValue as the current repository; the result is returned either way.
    ''' </summary>
    Private Function ReturnNumberOfRecordsWithRepositoryName() As Integer
        'Declaration
        Dim oDataAccess As SourceControlDataAccess = Nothing
        Dim conRepository As RepositoryDefinitionStructure
        Dim oSettingsStore As SettingsStore = Nothing
        Dim intKey As Integer = 0
        Dim strErrorMessage As String

        'Initialisation
        strErrorMessage = ""
        oDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)
        oSettingsStore = New SettingsStore
        conRepository = Nothing

        intKey = oDataAccess.GetRepositoryDefinition(conRepository)

        'Remember the repository as the current one.
        If intKey > -1 Then
            oSettingsStore.ExtraValue = conRepository
        End If

        Return intKey
    End Function

    ''' <summary>
    ''' Returns CountRepositories from the data access; ValidateUniqueName uses only whether the
    ''' result is above -1.
    ''' </summary>
    Private Function CountExistingRepositories(ByVal p_conSourceControlRepositoryStructure As RepositoryDefinitionStructure) As Integer
        'Declaration
        Dim oDataAccess As New SourceControlDataAccess(StringResolver.GetString(18610), _strEncryptionPassword)

        Return oDataAccess.CountRepositories()
    End Function

#End Region

End Class
End Namespace
