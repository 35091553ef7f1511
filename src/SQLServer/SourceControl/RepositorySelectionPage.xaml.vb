' This page lets the user choose which source control repository is active. On load it routes the
' page by a settings value and reads the connection string from SettingsStore.ServerName, which
' every later data call depends on. It then shows the stored choice from SettingsStore.ExtraValue
' and fills the grid from the local repository table. Picking a grid row keeps that record and
' shows its name. Save inserts the kept record, reads the definition back and writes it into
' ExtraValue, so the next load shows it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports SQLServer.SourceControl.Structures

Namespace SQLServer.SourceControl
''' <summary>
''' Interaction logic for RepositorySelectionPage.xaml
''' </summary>
Partial Public Class RepositorySelectionPage
    Inherits Page
    ''' <summary>
    ''' Set only in the Loaded handler; any data access call made before Loaded would be built with
    ''' an empty connection string.
    ''' </summary>
    Private _CONNECTION_STRING As String = ""
    ''' <summary>
    ''' Filled by the grid selection handler and passed unchanged to the insert on Save.
    ''' </summary>
    Private _selectedRepositoryStructure As RepositoryDefinitionStructure = Nothing
    Private Const MSG_TYP_ERR As String = "ERROR"
    Private Const MSG_TYP_INF As String = "INFORMATION"
    Private Const MsgNoRepositorySelected As String = "No repository selected."
    Private Const TBL_CORRUPTED As String = "The repository table could not be read."
    Private Const TBL_NO_SPACE_FOR_NEW_RECORD As String = "The repository selection could not be saved."
    Private Const TBL_NOT_EXISTS_ADD_IT As String = "The repository selection has been saved."
    Private Const TBL_NOT_EXISTS_ADD_FAILED As String = "The repository selection could not be added."
    ' The type tag that selects the application database in SourceControlDataAccess.
    Private ReadOnly TBL_LOCAL_REP As String = StringResolver.GetString(18610)
    'code behind
    Private Sub RepositorySelectionPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Stays -1 unless listRepository reports otherwise, and -1 is read as an unreadable table.
        Dim results As Integer = -1
        Dim _LISTRECORDS As RepositoryDefinitionStructure
        Dim _settings As SettingsStore
        Dim _records As Collections.ArrayList = New Collections.ArrayList()
        _LISTRECORDS = New RepositoryDefinitionStructure()
        _settings = New SettingsStore()
        ' Routing runs before any settings or table reads.
        Me.routePage()
        '-------------------------------------------------------
        '-- Read connection string from settings
        Me._CONNECTION_STRING = _settings.ServerName
        '-------------------------------------------------------
        '-- Show the stored repository
        _LISTRECORDS = CType(_settings.ExtraValue, RepositoryDefinitionStructure)
        ' A stored record without a name shows the placeholder message in place of a repository
        ' name.
        If _LISTRECORDS.REPOSITORY_NAME IsNot Nothing Then
            Me.currentlySelectedRepository(_LISTRECORDS.REPOSITORY_NAME)
        Else
            Me.currentlySelectedRepository(MsgNoRepositorySelected)
        End If
        '-------------------------------------------------------
        '-- List existing repositories from local database
        results = Me.listRepository(_records)
        ' Any non-negative result counts as success, even when no rows were returned.
        If results > -1 Then
            ' Table is ok
            If _records.Count > 0 Then
                ' Both branches bind the list, so an empty table gives an empty grid, not a
                ' message.
                Me.populateGrid(_records)
            Else
                ' no records
                Me.populateGrid(_records)
            End If
        Else
            ' Table is corrupt / bad
            Me.showMessage(MSG_TYP_ERR, TBL_CORRUPTED)
        End If
    End Sub
    Private Sub dgRepositories_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgRepositories.SelectionChanged
        Dim _selected As RepositoryDefinitionStructure
        _selected = New RepositoryDefinitionStructure()
        ' SelectedIndex is -1 when no row is selected, so the last kept record and text stay as
        ' they were.
        If dgRepositories.SelectedIndex <> -1 Then
            ' row selected, save record in global variable
            _selected = DirectCast(dgRepositories.Items(dgRepositories.SelectedIndex), RepositoryDefinitionStructure)
            Me._selectedRepositoryStructure = _selected
            Me.selectedRepositoryText(_selected.REPOSITORY_NAME)
        End If
    End Sub
    Private Sub btnSaveRepositorySelection_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnSaveRepositorySelection.MouseEnter
        Me.Cursor = Cursors.Hand
        e.Handled = True
    End Sub
    Private Sub btnSaveRepositorySelection_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnSaveRepositorySelection.MouseLeave
        Me.Cursor = Cursors.Arrow
        e.Handled = True
    End Sub
    Private Sub btnSaveRepositorySelection_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveRepositorySelection.Click
        Me.clearMessage()
        ' Only the text box is checked here, not whether a record has been kept from the grid.
        If Me.txtSelectedRepository.Text.Trim.Length > 0 Then
            ' Add the repository
            If Me.fmAddINSERTRepository(Me._selectedRepositoryStructure) > -1 Then
                Dim totalRowsAffected As Integer = Me.fmREP_getCountRows()
                Dim rowsAffected As Integer = -1
                ' With rowsAffected fixed at -1, this is true only when the read-back returns a
                ' negative value, so ExtraValue was not updated.
                If totalRowsAffected <= rowsAffected Then
                    Me.showMessage(MSG_TYP_ERR, TBL_NO_SPACE_FOR_NEW_RECORD)
                Else
                    ' The label changes only after the insert and the read-back both succeed.
                    Me.currentlySelectedRepository(Me._selectedRepositoryStructure.REPOSITORY_NAME)
                    Me.showMessage(MSG_TYP_INF, TBL_NOT_EXISTS_ADD_IT)
                End If
            Else
                ' error occured
                Me.showMessage(MSG_TYP_ERR, TBL_NOT_EXISTS_ADD_FAILED)
            End If
        Else
            ' input text box is empty
            Me.showMessage(MSG_TYP_ERR, MsgNoRepositorySelected)
        End If
        e.Handled = True
    End Sub
    ' CODE BEHIND
    Private Sub routePage()
        Dim _settings As SettingsStore
        Dim _router As ViewRouter
        Dim _page As Page = Me
        _router = New ViewRouter(_page)
        _settings = New SettingsStore()
        ' The settings value is upper-cased and trimmed before routing, so case and surrounding
        ' spaces do not change the key.
        _router.Route(_settings.Comments.ToUpper().Trim())
    End Sub
    Private Sub populateGrid(listItems As Collections.ArrayList)
        Me.dgRepositories.ItemsSource = listItems
        ' Refresh redraws the rows even when the same list instance is bound again.
        dgRepositories.Items.Refresh()
    End Sub
    Private Sub currentlySelectedRepository(rep As String)
        Me.lblCurrentlySelectedRepository.Content = rep
    End Sub
    Private Sub selectedRepositoryText(rep As String)
        Me.txtSelectedRepository.Text = rep.Trim()
    End Sub
    Private Sub clearMessage()
        Me.lblMessage.Content = ""
    End Sub
    Private Sub showMessage(type As String, message As String)
        Dim brshConv As System.Windows.Media.BrushConverter = New System.Windows.Media.BrushConverter()
        ' Upper-casing lets "error" match MSG_TYP_ERR, and any other type keeps the label's
        ' previous colour.
        Select Case type.ToUpper()
            Case MSG_TYP_ERR
                ' error message
                ' Red color
                Me.lblMessage.Foreground = System.Windows.Media.Brushes.Red
            Case MSG_TYP_INF
                ' informational message
                Me.lblMessage.Foreground = CType(brshConv.ConvertFrom("#FF5FB282"), Brush)
        End Select
        Me.lblMessage.Content = message
    End Sub
    ''' <summary>
    ''' ListRepositoryPaths fills the caller's list and returns the status, with a negative value
    ''' meaning failure, and its message text is discarded.
    ''' </summary>
    Private Function listRepository(ByRef _records As Collections.ArrayList) As Integer
        Dim output As Integer = -1
        Dim _message As String = ""
        Dim _rep As SourceControlDataAccess = New SourceControlDataAccess(TBL_LOCAL_REP, Me._CONNECTION_STRING)
        output = _rep.ListRepositoryPaths(_records, _message)
        Return output
    End Function
    Private Function fmREP_getCountRows() As Integer
        Dim _rep As SourceControlDataAccess
        Dim _rsouput As RepositoryDefinitionStructure
        Dim _settings As SettingsStore
        Dim selReturnOutput As Integer = 0
        Dim _message As String = ""
        _rep = New SourceControlDataAccess(TBL_LOCAL_REP, Me._CONNECTION_STRING)
        _settings = New SettingsStore()
        _rsouput = New RepositoryDefinitionStructure
        ' GetRepositoryDefinition fills _rsouput and returns a status.
        selReturnOutput = _rep.GetRepositoryDefinition(_rsouput)
        ' The definition is written to settings only on a non-negative status, which keeps the old
        ' stored choice when the read fails.
        If selReturnOutput > -1 Then
            _settings.ExtraValue = _rsouput
        End If
        Return selReturnOutput
    End Function
    Private Function fmAddINSERTRepository(repStruct As RepositoryDefinitionStructure) As Integer
        Dim repSaved As Integer = 0
        Dim rep As SourceControlDataAccess = New SourceControlDataAccess(TBL_LOCAL_REP, Me._CONNECTION_STRING)
        ' A negative return is treated by the Save handler as a failed insert.
        repSaved = rep.AddRepositoryDefinition(repStruct)
        Return repSaved
    End Function
End Class
End Namespace
