' Shows a paged, filterable message log in a WPF page, reading rows through
' SourceControlDataAccess. On load it routes the page, then LoadMessageLog gets the total count,
' the date list and the first page, and fills the date list, grid and page list. The check boxes,
' date list, page list and Prev/Next buttons all share the fields strSQLWhereClause,
' strFilterCriteria, iPageNumber and iRowsPerPage, and each calls back into the same
' count-then-fetch helpers. Every data call returns an Integer where a negative value means
' failure, which the page shows in lblMessage. The delete button asks for confirmation, calls
' truncateMessageLog and reloads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace SQLServer.SourceControl
Public Class MessageLogPage
    Inherits Page

    ''' <summary>
    ''' Not read anywhere in the page's own code.
    ''' </summary>
    Private bLoadingPageValues As Boolean
    ''' <summary>
    ''' While True, clstFilterDates_SelectionChanged returns at once, so clearing the date list in
    ''' ResetMessageLog does not start a reload.
    ''' </summary>
    Private bLoadingComboBoxValues As Boolean
    ''' <summary>
    ''' While True, lstPages_SelectionChanged returns at once, so rebuilding the page list in
    ''' LoadPagination does not fetch rows.
    ''' </summary>
    Private bLoadingListBoxValues As Boolean
    ''' <summary>
    ''' Holds the row offset of the first row shown, not a page index, and always moves in steps of
    ''' iRowsPerPage. For example, page 3 at 25 rows per page gives an offset of 50.
    ''' </summary>
    Private iPageNumber As Integer
    ''' <summary>
    ''' Stays 0 until LoadMessageLog copies it from SettingsStore.RetryCount, so every fetch and
    ''' LoadPagination relies on that load having run first.
    ''' </summary>
    Private iRowsPerPage As Integer
    ''' <summary>
    ''' Only reset here and in LoadMessageLog. The handlers and LoadMessageLog count into a local of
    ''' the same name that hides this field.
    ''' </summary>
    Private iTotalMessages As Integer
    ''' <summary>
    ''' Holds the Tag of the chosen date item, or an empty string when the first "all" entry is
    ''' chosen. It is passed unchanged to every data call.
    ''' </summary>
    Private strSQLWhereClause As String
    ''' <summary>
    ''' Holds one of two resource strings, or an empty string when both check boxes or neither are
    ''' ticked.
    ''' </summary>
    Private strFilterCriteria As String
    ''' <summary>
    ''' Copied from SettingsStore.ServerName in LoadMessageLog and given to every
    ''' SourceControlDataAccess that this page builds.
    ''' </summary>
    Private strConnectionStringName As String

    Public Sub New()

        ' The fields are set before InitializeComponent, so any handler raised while the XAML
        ' loads sees empty filters and a zero offset.
        Me.bLoadingPageValues = False
        Me.bLoadingComboBoxValues = False
        Me.bLoadingListBoxValues = False
        Me.iPageNumber = 0
        Me.iRowsPerPage = 0
        Me.iTotalMessages = 0
        Me.strSQLWhereClause = ""
        Me.strFilterCriteria = ""
        Me.strConnectionStringName = ""

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Routing runs before loading, so the view chosen by PopulateInitialPage is in place before
    ''' the grid is filled.
    ''' </summary>
    Private Sub ApplicationMessageLog_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        PopulateInitialPage()
        LoadMessageLog()

    End Sub

    ''' <summary>
    ''' Rebuilds strFilterCriteria from both check boxes, counts the matching rows, then loads the
    ''' first page and rebuilds the page list.
    ''' </summary>
    Private Sub chkErrorsOnly_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkErrorsOnly.Click

        Dim aryMessages As ArrayList = Nothing
        Dim iTotalMessages As Integer = 0
        Dim strPage As String = ""

        aryMessages = New ArrayList

        HideLoadErrorMessage()

        ' Index 0 is the "all" entry that LoadFilterDates adds first, so no date clause applies.
        If Me.clstFilterDates.SelectedIndex = 0 Then
            Me.strSQLWhereClause = ""
        End If

        Me.strFilterCriteria = ""

        ' IsChecked is Nullable(Of Boolean). Comparing with True makes an unset value take the
        ' false branch.
        If Me.chkErrorsOnly.IsChecked = True Then
            Me.strFilterCriteria = StringResolver.GetString(17747)
        End If

        ' When only the information box is ticked, the information criterion replaces the empty
        ' one.
        If (Not Me.chkErrorsOnly.IsChecked And Me.chkInformationOnly.IsChecked) = True Then
            Me.strFilterCriteria = StringResolver.GetString(17745)
        End If

        ' When both boxes are ticked, the criterion is cleared so both kinds of message match.
        ' This check runs last, so it overrides the two before it.
        If (Me.chkErrorsOnly.IsChecked And Me.chkInformationOnly.IsChecked) = True Then
            Me.strFilterCriteria = ""
        End If

        ' A changed filter always restarts at row offset 0.
        Me.iPageNumber = 0

        ' The count is fetched first because LoadPagination needs the total. If the count fails,
        ' the grid keeps its old rows.
        If translateClickEventFilter(Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     iTotalMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(19195))
        Else
            If loadMessageLogUsingFilter(0, _
                                         Me.iRowsPerPage, _
                                         Me.strSQLWhereClause, _
                                         Me.strFilterCriteria, _
                                         aryMessages) <= -1 Then

                displayLoadErrorMessage(StringResolver.GetString(17747), _
                                        StringResolver.GetString(17770))
            Else
                ' The page list is rebuilt only when rows came back. An empty result clears the
                ' grid and leaves the old page list.
                If aryMessages.Count > 0 Then
                    PopulateMessageLog(aryMessages)
                    LoadPagination(iTotalMessages)
                Else
                    ClearMessageLog()

                    displayLoadErrorMessage(StringResolver.GetString(17745), _
                                            StringResolver.GetString(17751))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors chkErrorsOnly_Click with the roles of the two boxes swapped. The resulting criterion
    ''' for any pair of box states is the same in both handlers.
    ''' </summary>
    Private Sub chkInformationOnly_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkInformationOnly.Click

        Dim aryMessages As ArrayList = Nothing
        Dim iTotalMessages As Integer = 0
        Dim strPage As String = ""

        aryMessages = New ArrayList

        HideLoadErrorMessage()

        If Me.clstFilterDates.SelectedIndex = 0 Then
            Me.strSQLWhereClause = ""
        End If

        Me.strFilterCriteria = ""

        If Me.chkInformationOnly.IsChecked = True Then
            Me.strFilterCriteria = StringResolver.GetString(17745)
        End If

        If (Me.chkErrorsOnly.IsChecked And Not Me.chkInformationOnly.IsChecked) = True Then
            Me.strFilterCriteria = StringResolver.GetString(17747)
        End If

        If (Me.chkInformationOnly.IsChecked And Me.chkErrorsOnly.IsChecked) = True Then
            Me.strFilterCriteria = ""
        End If

        Me.iPageNumber = 0

        If translateClickEventFilter(Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     iTotalMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(19195))
        Else
            If loadMessageLogUsingFilter(0, _
                                         Me.iRowsPerPage, _
                                         Me.strSQLWhereClause, _
                                         Me.strFilterCriteria, _
                                         aryMessages) <= -1 Then

                displayLoadErrorMessage(StringResolver.GetString(17747), _
                                        StringResolver.GetString(17770))
            Else
                If aryMessages.Count > 0 Then
                    PopulateMessageLog(aryMessages)
                    LoadPagination(iTotalMessages)
                Else
                    ClearMessageLog()

                    displayLoadErrorMessage(StringResolver.GetString(17745), _
                                            StringResolver.GetString(17751))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Takes the date clause from the chosen item, keeps the current check-box criterion, then
    ''' recounts and reloads from offset 0.
    ''' </summary>
    Private Sub clstFilterDates_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles clstFilterDates.SelectionChanged

        Dim aryMessages As ArrayList = Nothing
        Dim objItem As ListBoxItem = Nothing
        Dim iTotalMessages As Integer = 0
        Dim strFilterDate As String = ""

        objItem = New ListBoxItem
        aryMessages = New ArrayList

        HideLoadErrorMessage()

        ' Skipped while the list is being refilled, so no half-built selection is used.
        If Me.bLoadingComboBoxValues = True Then Return

        If Me.clstFilterDates.SelectedIndex > 0 Then
            objItem = CType(Me.clstFilterDates.SelectedItem, ListBoxItem)

            ' LoadFilterDates stores the same date string in both Tag and Content, so the clause
            ' is that displayed date.
            Me.strSQLWhereClause = CStr(objItem.Tag)
        Else
            Me.strSQLWhereClause = ""
        End If

        Me.iPageNumber = 0

        If translateClickEventFilter(Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     iTotalMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(19195))
        Else
            If loadMessageLogUsingFilter(0, _
                                         Me.iRowsPerPage, _
                                         Me.strSQLWhereClause, _
                                         Me.strFilterCriteria, _
                                         aryMessages) <= -1 Then

                displayLoadErrorMessage(StringResolver.GetString(17747), _
                                        StringResolver.GetString(17770))
            Else
                If aryMessages.Count > 0 Then
                    PopulateMessageLog(aryMessages)
                    LoadPagination(iTotalMessages)
                Else
                    ClearMessageLog()

                    displayLoadErrorMessage(StringResolver.GetString(17745), _
                                            StringResolver.GetString(17751))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Jumps to a chosen page number and keeps the page list as it is, because the total is not
    ''' counted again.
    ''' </summary>
    Private Sub lstPages_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstPages.SelectionChanged

        Dim aryMessages As ArrayList = Nothing
        Dim iPage As Integer = 0
        Dim strPage As String = ""
        Dim objListBoxItem As ListBoxItem

        objListBoxItem = New ListBoxItem
        aryMessages = New ArrayList

        HideLoadErrorMessage()

        If Me.bLoadingListBoxValues = True Then Return
        ' Index 0 is the placeholder entry from LoadPagination, and it is also where
        ' removeSeclectedFilter resets the list, so choosing it loads nothing.
        If Me.lstPages.SelectedIndex = 0 Then Return

        objListBoxItem = CType(Me.lstPages.SelectedItem, ListBoxItem)
        ' Page items carry their 1-based page number as a string Tag.
        iPage = CInt(objListBoxItem.Tag)

        ' Turns the page into a row offset. For example, page 4 at 20 rows gives 4*20-20 = 60.
        Me.iPageNumber = (iPage * Me.iRowsPerPage) - Me.iRowsPerPage

        If loadMessageLogUsingFilter(Me.iPageNumber, _
                                     Me.iRowsPerPage, _
                                     Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     aryMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(17770))

            Exit Sub
        End If

        ' The page list is not rebuilt here, so it still shows every page number from the last
        ' count.
        If aryMessages.Count > 0 Then
            PopulateMessageLog(aryMessages)
        Else
            ClearMessageLog()

            displayLoadErrorMessage(StringResolver.GetString(17745), _
                                    StringResolver.GetString(17751))
        End If

    End Sub

    Private Sub imgPrev_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnPrev.MouseEnter

        ' Only the cursor changes on hover. Marking the event handled stops it from bubbling to
        ' parent elements.
        Me.Cursor = Cursors.Hand
        e.Handled = True

    End Sub

    Private Sub imgPrev_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnPrev.MouseLeave

        Me.Cursor = Cursors.Arrow
        e.Handled = True

    End Sub

    Private Sub btnPrev_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrev.Click

        Dim aryMessages As ArrayList = Nothing
        Dim strPage As String = ""

        aryMessages = New ArrayList

        HideLoadErrorMessage()

        ' Steps back one page of rows and clamps at 0, so Prev on the first page reloads offset 0.
        Me.iPageNumber = Me.iPageNumber - Me.iRowsPerPage

        If Me.iPageNumber < 0 Then
            Me.iPageNumber = 0
        End If

        If loadMessageLogUsingFilter(Me.iPageNumber, _
                                     Me.iRowsPerPage, _
                                     Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     aryMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(17770))
        Else
            ' Resets the page list to its placeholder, so no page number stays highlighted after
            ' Prev or Next moves the offset.
            removeSeclectedFilter()

            ' An empty result leaves the grid unchanged rather than clearing it.
            If aryMessages.Count > 0 Then
                PopulateMessageLog(aryMessages)
            End If
        End If

    End Sub

    Private Sub btnNext_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnNext.MouseEnter

        Me.Cursor = Cursors.Hand
        e.Handled = True

    End Sub

    Private Sub btnNext_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnNext.MouseLeave

        Me.Cursor = Cursors.Arrow
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Steps forward one page of rows. If that page is empty, it steps back and fetches the last
    ''' non-empty page again.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click

        Dim aryMessages As ArrayList = Nothing
        Dim strPage As String = ""

        aryMessages = New ArrayList

        HideLoadErrorMessage()

        Me.iPageNumber = Me.iPageNumber + Me.iRowsPerPage

        If loadMessageLogUsingFilter(Me.iPageNumber, _
                                     Me.iRowsPerPage, _
                                     Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     aryMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(17770))
            Exit Sub
        End If

        ' Past the last row the offset is undone. For example, with 50 rows at 25 per page, offset
        ' 50 returns nothing and the code refetches offset 25.
        If aryMessages.Count = 0 Then
            Me.iPageNumber = Me.iPageNumber - Me.iRowsPerPage

            If loadMessageLogUsingFilter(Me.iPageNumber, _
                                         Me.iRowsPerPage, _
                                         Me.strSQLWhereClause, _
                                         Me.strFilterCriteria, _
                                         aryMessages) < 0 Then

                displayLoadErrorMessage(StringResolver.GetString(17747), _
                                        StringResolver.GetString(17770))
                Exit Sub
            End If
        End If

        removeSeclectedFilter()

        If aryMessages.Count > 0 Then
            PopulateMessageLog(aryMessages)
        End If

    End Sub

    Private Sub btnDeleteMessageLog_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnDeleteMessageLog.MouseEnter

        Me.Cursor = Cursors.Hand
        e.Handled = True

    End Sub

    Private Sub btnDeleteMessageLog_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnDeleteMessageLog.MouseLeave

        Me.Cursor = Cursors.Arrow
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Runs only after the user answers Yes. On a non-negative result it reloads the whole page and
    ''' then shows an information message over it.
    ''' </summary>
    Private Sub btnDeleteMessageLog_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDeleteMessageLog.Click

        Dim bConfirmed As Boolean = displayTruncationWarning(StringResolver.GetString(19008))

        If bConfirmed = True Then
            If truncateMessageLog() <= -1 Then

                displayLoadErrorMessage(StringResolver.GetString(17747), _
                                        StringResolver.GetString(19441))
            Else
                ' LoadMessageLog reports its own failures, so a success message is shown only when
                ' it returns a value that is not negative.
                If LoadMessageLog() > -1 Then

                    displayLoadErrorMessage(StringResolver.GetString(17745), _
                                            StringResolver.GetString(18979))
                End If
            End If
        End If

    End Sub

#Region "Display Functions"

    ''' <summary>
    ''' Creates a ViewRouter for this page and routes it by the SettingsStore Comments value,
    ''' trimmed and upper-cased.
    ''' </summary>
    Private Sub PopulateInitialPage()

        Dim objSettings As SettingsStore = Nothing
        Dim objRouter As ViewRouter = Nothing
        Dim objPage As Page = Me

        objRouter = New ViewRouter(objPage)
        objSettings = New SettingsStore

        objRouter.Route(objSettings.Comments.ToUpper().Trim())

    End Sub

    ''' <summary>
    ''' Full reload. It reads settings, clears the grid, counts the rows, fetches the date list and
    ''' the first page, and then fills the controls and enables them. It returns -1 when any data
    ''' call fails and 0 otherwise, including when nothing is found.
    ''' </summary>
    Private Function LoadMessageLog() As Integer

        Dim aryHeaders As ArrayList = Nothing
        Dim aryMessageLog As ArrayList = Nothing
        Dim objSettings As SettingsStore = Nothing
        Dim strErrorMessage As String = Nothing
        Dim iTotalMessages As Integer = 0

        strErrorMessage = ""
        aryHeaders = New ArrayList
        aryMessageLog = New ArrayList
        objSettings = New SettingsStore

        ' Settings are read again on every reload, so a changed page size or connection name takes
        ' effect here.
        Me.iTotalMessages = 0
        Me.strConnectionStringName = objSettings.ServerName
        Me.iRowsPerPage = objSettings.RetryCount

        ClearMessageLog()

        ' Counts with whatever filter clause and criterion are current, so a reload after delete
        ' keeps the user's filters.
        If translateClickEventFilter(Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     iTotalMessages) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(19195))
            Return -1
        End If

        ' With no rows, every filter and paging control is disabled and only a message is shown.
        If iTotalMessages = 0 Then
            disableFilter()

            displayLoadErrorMessage(StringResolver.GetString(17745), _
                                    StringResolver.GetString(19265))
            Return 0
        End If

        If retrieveFilterDateList(aryHeaders) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(19297))
            Return -1
        End If

        ' An empty date list is handled like an empty log, even when the count was not zero.
        If aryHeaders.Count = 0 Then
            disableFilter()

            displayLoadErrorMessage(StringResolver.GetString(17745), _
                                    StringResolver.GetString(19265))
            Return 0
        End If

        If loadMessageLogUsingFilter(0, _
                                     Me.iRowsPerPage, _
                                     Me.strSQLWhereClause, _
                                     Me.strFilterCriteria, _
                                     aryMessageLog) <= -1 Then

            displayLoadErrorMessage(StringResolver.GetString(17747), _
                                    StringResolver.GetString(17770))
            Return -1
        End If

        ' Controls are filled and enabled only when the first page has rows. Otherwise they keep
        ' their previous state.
        If aryMessageLog.Count > 0 Then
            LoadFilterDates(aryHeaders)
            PopulateMessageLog(aryMessageLog)
            LoadPagination(iTotalMessages)
            enableFilter()
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Rebuilds the date list with an untagged "all" entry first, followed by one entry per date
    ''' from aryHeaders.
    ''' </summary>
    Private Sub LoadFilterDates(ByVal aryHeaders As ArrayList)

        Dim objListBoxItem As ListBoxItem = Nothing
        Dim strCreatedDate As String

        Me.clstFilterDates.IsEnabled = True

        Me.clstFilterDates.Items.Clear()

        objListBoxItem = New ListBoxItem
        objListBoxItem.Content = StringResolver.GetString(18668)
        Me.clstFilterDates.Items.Add(objListBoxItem)

        ' Each element is cast to String by For Each, so aryHeaders must hold strings.
        For Each strCreatedDate In aryHeaders
            objListBoxItem = New ListBoxItem
            objListBoxItem.Tag = strCreatedDate
            objListBoxItem.Content = strCreatedDate
            Me.clstFilterDates.Items.Add(objListBoxItem)
        Next

        ' Selects "all". This raises SelectionChanged, and no loading flag is set around it.
        Me.clstFilterDates.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Rounds the total up to whole pages. For example, 53 messages at 25 per page gives quotient 2
    ''' and remainder 3, so 3 pages, plus the placeholder entry at index 0.
    ''' </summary>
    Private Sub LoadPagination(ByVal iTotalMessages As Integer)

        Dim objListBoxItem As ListBoxItem = Nothing
        Dim iIndex As Integer
        Dim iPageCount As Integer = 0
        Dim iQuotient As Integer = 0
        Dim iRemainder As Integer = 0
        Dim iPage As Integer = 0
        Dim iItemCount As Integer = 0
        Dim decPages As Decimal = 0

        ' iRowsPerPage must not be zero, because Math.DivRem divides by it.
        iQuotient = Math.DivRem(Convert.ToInt32(iTotalMessages), Me.iRowsPerPage, iRemainder)

        If iRemainder > 0 Then
            iPageCount = iQuotient + 1
        Else
            iPageCount = iQuotient
        End If

        ' The flag stays set across the clear, the add and the select, so none of these raises a
        ' fetch in lstPages_SelectionChanged.
        Me.bLoadingListBoxValues = True

        Me.lstPages.Items.Clear()

        objListBoxItem = New ListBoxItem
        objListBoxItem.Tag = StringResolver.GetString(18568)
        objListBoxItem.Content = StringResolver.GetString(18590)
        Me.lstPages.Items.Add(objListBoxItem)

        ' A total of 0 gives a page count of 0, so only the placeholder entry is added.
        For iIndex = 0 To iPageCount - 1
            iPage = iIndex + 1

            objListBoxItem = New ListBoxItem
            objListBoxItem.Tag = iPage.ToString().Trim()
            objListBoxItem.Content = iPage.ToString().Trim()
            Me.lstPages.Items.Add(objListBoxItem)
        Next

        Me.lstPages.SelectedIndex = 0

        Me.bLoadingListBoxValues = False

    End Sub

    ''' <summary>
    ''' Used when there is nothing to show. It also disables the delete button.
    ''' </summary>
    Private Sub disableFilter()

        Me.clstFilterDates.IsEnabled = False

        Me.chkErrorsOnly.IsEnabled = False
        Me.chkInformationOnly.IsEnabled = False
        Me.btnNext.IsEnabled = False
        Me.btnPrev.IsEnabled = False
        Me.lstPages.IsEnabled = False
        Me.btnDeleteMessageLog.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Enables the same controls that disableFilter disables, so the two always act as a pair.
    ''' </summary>
    Private Sub enableFilter()

        Me.clstFilterDates.IsEnabled = True

        Me.chkErrorsOnly.IsEnabled = True
        Me.chkInformationOnly.IsEnabled = True
        Me.btnNext.IsEnabled = True
        Me.btnPrev.IsEnabled = True
        Me.lstPages.IsEnabled = True
        Me.btnDeleteMessageLog.IsEnabled = True

    End Sub

#End Region

#Region "Message Log Table Functions"

    ''' <summary>
    ''' Binds the fetched list directly as the grid's ItemsSource, then refreshes the grid so it
    ''' redraws.
    ''' </summary>
    Private Sub PopulateMessageLog(ByVal aryMessages As ArrayList)

        dgMessageLog.ItemsSource = aryMessages
        dgMessageLog.Items.Refresh()

    End Sub

    ''' <summary>
    ''' Clears the date list under bLoadingComboBoxValues, so its SelectionChanged handler does
    ''' nothing, then empties the grid and the message. The iValue argument is not read.
    ''' </summary>
    Private Sub ResetMessageLog(ByVal iValue As Integer)

        Me.bLoadingComboBoxValues = True

        Me.clstFilterDates.Items.Clear()
        Me.clstFilterDates.IsEnabled = False

        Me.bLoadingComboBoxValues = False

        dgMessageLog.ItemsSource = Nothing
        dgMessageLog.Items.Clear()

        Me.lblMessage.Content = ""

    End Sub

    Private Sub ClearMessageLog()

        ' ItemsSource is set to Nothing before Items.Clear, because WPF refuses to clear Items
        ' while a source is bound.
        dgMessageLog.ItemsSource = Nothing
        dgMessageLog.Items.Clear()
        dgMessageLog.Items.Refresh()

    End Sub

#End Region

#Region "Common Functions"

    ''' <summary>
    ''' Returns the page list to its placeholder entry. Any exception raised while the selection
    ''' changes is swallowed.
    ''' </summary>
    Private Sub removeSeclectedFilter()

        Try
            Me.lstPages.SelectedIndex = 0
        Catch objException As Exception
        End Try

    End Sub

    Private Sub HideLoadErrorMessage()

        Me.lblMessage.Content = ""

    End Sub

    ''' <summary>
    ''' Upper-cases the type and compares it with the two resource strings: one turns the text red,
    ''' the other dark blue. Any other type keeps the previous colour.
    ''' </summary>
    Private Sub displayLoadErrorMessage(ByVal strMessageType As String, _
                                        ByVal strMessage As String)

        Dim strMessageTypeValue As String = strMessageType.ToUpper()

        If strMessageTypeValue = StringResolver.GetString(17747) Then
            Me.lblMessage.Foreground = Brushes.Red
        ElseIf strMessageTypeValue = StringResolver.GetString(17745) Then
            Me.lblMessage.Foreground = Brushes.DarkBlue
        End If

        Me.lblMessage.Content = strMessage

    End Sub

    ''' <summary>
    ''' Shows a Yes/No question box and returns True only for Yes. Closing the box any other way
    ''' counts as No.
    ''' </summary>
    Private Function displayTruncationWarning(ByVal strMessage As String) As Boolean

        Dim result As MessageBoxResult = Nothing

        result = MessageBox.Show(strMessage, _
                                 StringResolver.GetString(18574), _
                                 MessageBoxButton.YesNo, _
                                 MessageBoxImage.Question)

        If result = MessageBoxResult.Yes Then
            Return True
        End If

        Return False

    End Function

#End Region

#Region "Database Access Functions"

    ''' <summary>
    ''' Fills aryHeaders through ListMessageLogs and returns its status code. Callers treat a
    ''' negative value as failure.
    ''' </summary>
    Private Function retrieveFilterDateList(ByRef aryHeaders As ArrayList) As Integer

        Dim objMessageLog As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.strConnectionStringName)

        Return objMessageLog.ListMessageLogs(aryHeaders)

    End Function

    ''' <summary>
    ''' Despite the method name, it returns the total number of matching rows through
    ''' iTotalMessages. The return value is GetMessageLogId's status code, where a negative value is
    ''' a failure.
    ''' </summary>
    Private Function translateClickEventFilter(ByVal strSQLWhereClause As String, _
                                               ByVal strFilterCriteria As String, _
                                               ByRef iTotalMessages As Integer) As Integer

        Dim objMessageLog As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.strConnectionStringName)

        Return objMessageLog.GetMessageLogId(strSQLWhereClause, _
                                             strFilterCriteria, _
                                             iTotalMessages)

    End Function

    ''' <summary>
    ''' iPageNumber here is the row offset kept in the field, not a page index. Matching rows are
    ''' placed into aryMessages.
    ''' </summary>
    Private Function loadMessageLogUsingFilter(ByVal iPageNumber As Integer, _
                                               ByVal iRowsPerPage As Integer, _
                                               ByVal strSQLWhereClause As String, _
                                               ByVal strFilterCriteria As String, _
                                               ByRef aryMessages As ArrayList) As Integer

        Dim objMessageLog As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.strConnectionStringName)

        Return objMessageLog.ListMessageLogEntries(iPageNumber, _
                                                   iRowsPerPage, _
                                                   strSQLWhereClause, _
                                                   strFilterCriteria, _
                                                   aryMessages)

    End Function

    ''' <summary>
    ''' Returns whatever CountMessageLogs returns. btnDeleteMessageLog_Click treats a negative value
    ''' as failure and anything else as success.
    ''' </summary>
    Private Function truncateMessageLog() As Integer

        Dim objMessageLog As SourceControlDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.strConnectionStringName)

        Return objMessageLog.CountMessageLogs()

    End Function

#End Region

End Class
End Namespace
