Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports SQLServer.SourceControl.Structures

Namespace SQLServer.SourceControl
Partial Public Class MessageLogPage2

    ''' <summary>
    ''' These flags make the SelectionChanged handlers return early while code clears or refills the
    ''' lists. Items.Clear and setting SelectedIndex can both raise SelectionChanged, which would
    ''' otherwise start repository queries partway through a fill.
    ''' </summary>
    Private m_bIsFilteringByServer As Boolean = False
    Private m_bIsFilteringByDatabase As Boolean = False
    Private m_bIsFilteringByPage As Boolean = False

    ''' <summary>
    ''' 0 means no database is chosen. The value is set from the selected item's Tag and reset to 0
    ''' after a per-database delete.
    ''' </summary>
    Private m_intSelecteddatabaseId As Integer = 0

    ''' <summary>
    ''' This is set from settings when the log is loaded. It is passed as the page size to every
    ''' page read and used to move the row offset.
    ''' </summary>
    Private m_intNumberOfResultsPerPage As Integer = 0
    ''' <summary>
    ''' The zero-based first row of the page in the grid. Previous clamps it at 0, and Next steps it
    ''' back when it runs past the end.
    ''' </summary>
    Private m_intCurrentMessageLogRow As Integer = 0

    ''' <summary>
    ''' An empty string means all dates; otherwise this is the date code held in the selected item's
    ''' Tag.
    ''' </summary>
    Private m_strDateFilterDateCode As String = ""
    ''' <summary>
    ''' An empty string means no severity filter. It is empty when both boxes or neither box is
    ''' ticked.
    ''' </summary>
    Private m_strMessageSeverity As String = ""

    ''' <summary>
    ''' Holds the repository name and the connection string that every data-access call in this page
    ''' uses. It is set when the log is loaded.
    ''' </summary>
    Private m_IsRepositorySelected As RepositoryDefinitionStructure = Nothing

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

#Region "METHODS TRIGGERED BY EVENTS"

    ''' <summary>
    ''' Routing runs before loading. Loading passes database id 0, the same value the page uses when
    ''' no database is selected.
    ''' </summary>
    Private Sub REPOSITORY_MESSAGE_LOG_LOADED(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Intialize the page items
        INITIALIZE_COMPONENTS()

        'Display the data to the page
        LOAD_SQLSERVER_INSTANCES_MESSAGE_LOGS(0)

    End Sub

    ''' <summary>
    ''' The severity is worked out from both boxes, not just this one. Errors only gives the 17747
    ''' string, information only gives the 17745 string, and both or neither gives no filter. The
    ''' count is read first so the page list matches, then the page at row 0 is shown.
    ''' </summary>
    Private Sub chkErrorsOnly_Click(sender As Object, e As RoutedEventArgs) Handles chkErrorsOnly.Click

        Dim arlMessageList As ArrayList
        Dim checkboxStatus As Boolean?

        'Initialize the counter that will be used to know the total number of records that matches the filter
        Dim intNumberOfRecords As Integer = 0

        'List that wille contain the MESSAGE LOG
        arlMessageList = New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Opt for not filtering by default
        m_strMessageSeverity = ""

        'Retrieve the type of history to filter
        checkboxStatus = chkErrorsOnly.IsChecked

        'If Error check box is selected
        If checkboxStatus Then
            ' IsChecked is Boolean?. The checkboxes are two-state, so here it is True or False and
            ' If treats it as a plain Boolean.
            m_strMessageSeverity = StringResolver.GetString(17747)
        End If

        'If only the info check box is selected
        checkboxStatus = Not chkErrorsOnly.IsChecked AndAlso chkInformationOnly.IsChecked
        If checkboxStatus Then
            m_strMessageSeverity = StringResolver.GetString(17745)
        End If

        'If both checkbox are selected
        If chkErrorsOnly.IsChecked AndAlso chkInformationOnly.IsChecked Then
            'Opt for not filtering
            m_strMessageSeverity = ""
        End If

        'Search the records at the database
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_strDateFilterDateCode, m_strMessageSeverity, intNumberOfRecords) > -1 Then

            ' A zero count is reported as information, not as an error. The grid and the page list
            ' keep their previous content.
            If intNumberOfRecords > 0 Then

                'Add the pages to the selection
                ADD_PAGES_SELECTION(intNumberOfRecords)

                'Start from the first row
                m_intCurrentMessageLogRow = 0

                'Retrieve the first page of the message log
                If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, m_strDateFilterDateCode, m_strMessageSeverity, arlMessageList) > -1 Then
                    If arlMessageList.Count > 0 Then
                        FILL_MESSAGE_LOG_GRID(arlMessageList)
                    End If
                End If

            Else
                ' Both boxes ticked means no severity filter, so it gets its own message.
                If chkErrorsOnly.IsChecked AndAlso chkInformationOnly.IsChecked Then
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(19265))
                Else
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(29627))
                End If
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(29533))
        End If

    End Sub

    ''' <summary>
    ''' This uses the same rules as chkErrorsOnly_Click, so the result depends only on the two
    ''' boxes' states, not on which box was clicked.
    ''' </summary>
    Private Sub chkInformationOnly_Click(sender As Object, e As RoutedEventArgs) Handles chkInformationOnly.Click
        Dim arlMessageList As ArrayList
        Dim checkboxStatus As Boolean?

        'Initialize the counter that will be used to know the total number of records that matches the filter
        Dim intNumberOfRecords As Integer = 0

        'List that wille contain the MESSAGE LOG
        arlMessageList = New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Opt for not filtering by default
        m_strMessageSeverity = ""

        'Retrieve the type of history to filter
        checkboxStatus = chkInformationOnly.IsChecked

        'If info check box is selected
        If checkboxStatus Then
            m_strMessageSeverity = StringResolver.GetString(17745)
        End If

        'If only the error check box is selected
        checkboxStatus = chkErrorsOnly.IsChecked AndAlso Not chkInformationOnly.IsChecked
        If checkboxStatus Then
            m_strMessageSeverity = StringResolver.GetString(17747)
        End If

        'If both checkbox are selected
        If chkInformationOnly.IsChecked AndAlso chkErrorsOnly.IsChecked Then
            'Opt for not filtering
            m_strMessageSeverity = ""
        End If

        'Search the records at the database
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_strDateFilterDateCode, m_strMessageSeverity, intNumberOfRecords) > -1 Then

            If intNumberOfRecords > 0 Then

                'Add the pages to the selection
                ADD_PAGES_SELECTION(intNumberOfRecords)

                'Start from the first row
                m_intCurrentMessageLogRow = 0

                'Retrieve the first page of the message log
                If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, m_strDateFilterDateCode, m_strMessageSeverity, arlMessageList) > -1 Then
                    If arlMessageList.Count > 0 Then
                        FILL_MESSAGE_LOG_GRID(arlMessageList)
                    End If
                End If

            Else
                If chkErrorsOnly.IsChecked AndAlso chkInformationOnly.IsChecked Then
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(19265))
                Else
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(28894))
                End If
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28906))
        End If

    End Sub

    'Sets the Sql server to be browsed
    Private Sub clstServers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstServers.SelectionChanged

        Dim lstSqlInstances As ArrayList,
            tmpListboxItem As ListBoxItem,
            strSelectedServerName As String = ""

        'Initialize the list of instances
        lstSqlInstances = New ArrayList
        tmpListboxItem = New ListBoxItem

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Clear the filters below the servers
        CLEAR_FILTERING_OPTIONS(1)

        'Disable Instance and database lists untill a server is selected
        DISABLE_INSTANCES_AFTER_A_FILTER_HAS_CHANGED()
        DISABLE_DATABASES_AFTER_A_FILTER_HAS_CHANGED()

        'If a server was selected
        If clstServers.SelectedIndex > 0 Then

            'Get the name of the selected server
            tmpListboxItem = CType(clstServers.SelectedItem, ListBoxItem)
            ' Content is the plain server name string set by FILL_SERVERS_LIST.
            strSelectedServerName = CStr(tmpListboxItem.Content)

            'Retrieve the list of instances for that server from the database
            If SEARCH_SQL_SERVER_REPOSITORY_INSTANCES(strSelectedServerName, lstSqlInstances) > -1 Then

                'Flag the filling of the lists
                m_bIsFilteringByServer = True

                ' m_bIsFilteringByServer is already up here, so the instance handler ignores the
                ' Clear and the placeholder selection that FILL_INSTANCES_LIST causes.
                If lstSqlInstances.Count > 0 Then

                    'Enable the instances combobox as a server has been selected
                    RESET_INSTANCE_LIST_FILTERING()

                    'Fill the instances
                    FILL_INSTANCES_LIST(lstSqlInstances)

                Else

                    'No instance: list the databases of the server directly
                    DISABLE_INSTANCES_AFTER_A_FILTER_HAS_CHANGED()

                    ' A server without instances is searched with an empty instance name. Its
                    ' databases go straight into the database list, and the instance list stays
                    ' disabled.
                    If SEARCH_SQL_SERVER_REPOSITORY_DATABASES(strSelectedServerName, "", lstSqlInstances) > -1 Then
                        RESET_DATABASE_LIST_FILTERING()
                        FILL_DATABASES_LIST(lstSqlInstances)
                    Else
                        DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28793))
                    End If

                End If

                ' Lowered so that later user picks in the instance list run their handler.
                m_bIsFilteringByServer = False

            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(22465))
            End If

        End If

    End Sub

    'Sets iftering criterias for the instance to be serached
    Private Sub clstSqlServerInstances_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstSqlServerInstances.SelectionChanged

        Dim lstDatabases As ArrayList,
            tmpListboxItem As ListBoxItem,
            strSelectedServerName As String = "",
            strSelectedInstanceName As String = ""

        lstDatabases = New ArrayList
        tmpListboxItem = New ListBoxItem

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'If the lists are being filled
        If m_bIsFilteringByServer Then Exit Sub

        'Clear the filters below the instances
        CLEAR_FILTERING_OPTIONS(2)

        'if Sql Server instance is selected
        If clstSqlServerInstances.SelectedIndex > 0 Then

            'Get the name of the server selected
            tmpListboxItem = CType(clstServers.SelectedItem, ListBoxItem)
            ' The server name is read again from the server list, which must still have a real
            ' selection when an instance is picked.
            strSelectedServerName = CStr(tmpListboxItem.Content)

            'Get the name of the sql server instance selected
            tmpListboxItem = CType(clstSqlServerInstances.SelectedItem, ListBoxItem)
            ' The Tag holds the real instance name, which may be blank even when the item shows the
            ' 29914 string.
            strSelectedInstanceName = CStr(tmpListboxItem.Tag)

            'Retrieve the list of databases for that sql server instance from the database
            If SEARCH_SQL_SERVER_REPOSITORY_DATABASES(strSelectedServerName, strSelectedInstanceName, lstDatabases) > -1 Then

                'Enable the databases combobox
                RESET_DATABASE_LIST_FILTERING()

                'Fill the databases
                FILL_DATABASES_LIST(lstDatabases)

            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28793))
            End If

        End If

    End Sub

    'Sets fitering for the database selected
    Private Sub clstDatabases_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstDatabases.SelectionChanged

        Dim intNumberOfRecords As Integer = 0

        Dim lstHistoryRecords As ArrayList
        Dim tmpListboxItem As New ListBoxItem

        'INITIALIZE THE LIST THAT WIL CONTAIN THE HISTORY OF THE DATABASE
        lstHistoryRecords = New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Clear the filters below the databases
        CLEAR_FILTERING_OPTIONS(3)

        'Reset the date and severity filters
        m_strDateFilterDateCode = ""
        m_strMessageSeverity = ""

        'If a database is selected
        If clstDatabases.SelectedIndex > 0 Then

            'Enable the date filter
            RESET_DATE_FILTER_LISTBOX()

            'Get the selected database
            tmpListboxItem = CType(clstDatabases.SelectedItem, ListBoxItem)

            'Start from the first row
            m_intCurrentMessageLogRow = 0

            'Store the id of the database
            m_intSelecteddatabaseId = Convert.ToInt32(tmpListboxItem.Tag.ToString.Trim)

            'Search for the history records for database selected
            If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, "", "", lstHistoryRecords) > -1 Then

                'No history for that database
                If lstHistoryRecords.Count = 0 Then
                    ' A first-page read at row 0 with no filters shows whether the database has
                    ' any history. If it has none, the handler stops here, before paging is set
                    ' up.
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(29174))
                    Exit Sub
                End If

                'Empty the list before it receives the date codes
                lstHistoryRecords.Clear()

                'Retrieve the dates available for filtering
                If SEARCH_REPOSITORY_DATE_FILTERS(m_intSelecteddatabaseId, lstHistoryRecords) > 0 Then

                    ' Filling the date list clears it and selects the placeholder. With this flag
                    ' up, clstFilterDates_SelectionChanged returns before it queries.
                    m_bIsFilteringByDatabase = True

                    'Fill the date filter
                    FILL_DATE_FILTER_LIST(lstHistoryRecords)

                    m_bIsFilteringByDatabase = False

                    'Get the number of records
                    If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, "", "", intNumberOfRecords) > -1 Then

                        If intNumberOfRecords > 0 Then

                            'Enable the navigation buttons
                            ENABLE_NAVIGATION_BUTTONS()

                            'Add the pages to the selection
                            ADD_PAGES_SELECTION(intNumberOfRecords)

                            'Enable the deletion buttons
                            RESET_DELETION_BUTTONS()

                            ' The list still holds the date codes from
                            ' SEARCH_REPOSITORY_DATE_FILTERS, so it must be emptied before it
                            ' receives the first page.
                            lstHistoryRecords.Clear()

                            'Display the first page of the message log
                            If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, "", "", lstHistoryRecords) > 0 Then
                                If lstHistoryRecords.Count > 0 Then
                                    FILL_MESSAGE_LOG_GRID(lstHistoryRecords)
                                End If
                            End If

                        Else
                            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(19265))
                        End If

                    Else
                        DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(29533))
                    End If

                Else
                    DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(29061))
                End If

            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
            End If

        End If

    End Sub

    'Sets the date filter selected
    Private Sub clstFilterDates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles clstFilterDates.SelectionChanged

        Dim intNumberOfRecords As Integer = 0

        Dim lstHistoryRecords As ArrayList

        'Tempory Listbox item
        Dim tmpListboxItem As New ListBoxItem

        lstHistoryRecords = New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'If the date filter is being filled
        If m_bIsFilteringByDatabase Then Exit Sub

        'If no database is selected
        If clstDatabases.SelectedIndex = 0 Then
            ' A date pick with no database chosen only resets the date code; no query is made.
            m_strDateFilterDateCode = ""
            Exit Sub
        End If

        'Get the selected date filter
        tmpListboxItem = CType(clstFilterDates.SelectedItem, ListBoxItem)

        'If some date filter available
        If clstFilterDates.SelectedIndex <> 0 Then

            'Store the selected date by storing the DATE CODE USE FOR FILTERING
            m_strDateFilterDateCode = CStr(tmpListboxItem.Tag)

        Else  'SET TO "ALL DATES"

            ' The placeholder at index 0 carries no Tag, so it is mapped to the empty code here
            ' instead of being read.
            m_strDateFilterDateCode = ""

        End If

        'Search for the history records for database selected
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_strDateFilterDateCode, m_strMessageSeverity, intNumberOfRecords) > -1 Then

            If intNumberOfRecords > 0 Then

                'Add the pages to the selection
                ADD_PAGES_SELECTION(intNumberOfRecords)

                'Enable the deletion buttons
                RESET_DELETION_BUTTONS()

                'Start from the first row
                m_intCurrentMessageLogRow = 0

                'Display the first page of the message log
                If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, m_strDateFilterDateCode, m_strMessageSeverity, lstHistoryRecords) > 0 Then
                    If lstHistoryRecords.Count > 0 Then
                        FILL_MESSAGE_LOG_GRID(lstHistoryRecords)
                    End If
                Else
                    DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
                End If

            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(19265))
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(29533))
        End If

    End Sub

    ''' <summary>
    ''' Page n starts at zero-based row (n - 1) * page size, so page 3 at 10 per page starts at row
    ''' 20. The Tag holds the page number as text and is read with CInt. The header's Tag is a
    ''' resolved string rather than a number, so index 0 must be skipped before CInt.
    ''' </summary>
    Private Sub lstPages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstPages.SelectionChanged

        'Page that shall be displayed
        Dim intPageSelected As Integer = 0

        'Records of the page
        Dim lstRecordset As ArrayList

        'Selected page item
        Dim tmpCurrentListboxItem As New ListBoxItem

        lstRecordset = New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'If the pages are being filled
        If m_bIsFilteringByPage Then Exit Sub

        'If the user selects the header, just ignore that value
        If lstPages.SelectedIndex = 0 Then Exit Sub

        'Retrieve the selected page
        tmpCurrentListboxItem = CType(lstPages.SelectedItem, ListBoxItem)

        'Get the page select by the combobox
        intPageSelected = CInt(tmpCurrentListboxItem.Tag)

        'Set the first row of the page
        m_intCurrentMessageLogRow = intPageSelected * m_intNumberOfResultsPerPage - m_intNumberOfResultsPerPage

        'Get the specific records to be shown
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_intCurrentMessageLogRow, m_strDateFilterDateCode, m_strMessageSeverity, lstRecordset) > -1 Then
            If lstRecordset.Count > 0 Then
                FILL_MESSAGE_LOG_GRID(lstRecordset)
            End If
        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
        End If

    End Sub

    Private Sub btnPrev_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnPrev.MouseEnter
        Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnPrev_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnPrev.MouseLeave
        Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' SELECT_FIRST_PAGE moves the selector back to its header. lstPages_SelectionChanged then
    ''' exits at index 0, so the page read here stays in the grid. Going back from row 0 reads row 0
    ''' again.
    ''' </summary>
    Private Sub btnPrev_Click(sender As Object, e As RoutedEventArgs) Handles btnPrev.Click

        'Recordset containing the records to be added to the grid
        Dim lstRecordset As New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Go back one page
        m_intCurrentMessageLogRow = m_intCurrentMessageLogRow - m_intNumberOfResultsPerPage

        'Do not go before the first row
        If m_intCurrentMessageLogRow < 0 Then
            m_intCurrentMessageLogRow = 0
        End If

        'Get the specific records to be shown
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_intCurrentMessageLogRow, m_strDateFilterDateCode, m_strMessageSeverity, lstRecordset) > -1 Then

            'Initialize the page selector
            SELECT_FIRST_PAGE()

            If lstRecordset.Count > 0 Then
                FILL_MESSAGE_LOG_GRID(lstRecordset)
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
        End If

    End Sub

    Private Sub btnNext_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles btnNext.MouseEnter
        Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnNext_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles btnNext.MouseLeave
        Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click

        'Recordset containing the records to be added to the grid
        Dim lstRecordset As New ArrayList

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Go to the next page
        m_intCurrentMessageLogRow = m_intCurrentMessageLogRow + m_intNumberOfResultsPerPage

        'Get the specific records to be shown
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_intCurrentMessageLogRow, m_strDateFilterDateCode, m_strMessageSeverity, lstRecordset) > -1 Then

            'If past the last page, stay on the current one
            If lstRecordset.Count = 0 Then

                ' Stepping past the last page returns no rows. The offset is then stepped back and
                ' the same page read again, so the offset never stays beyond the data and no page
                ' count is needed to find the end.
                m_intCurrentMessageLogRow = m_intCurrentMessageLogRow - m_intNumberOfResultsPerPage

                If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, m_intCurrentMessageLogRow, m_strDateFilterDateCode, m_strMessageSeverity, lstRecordset) < 0 Then
                    DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
                    Exit Sub
                End If

            End If

            'Initialize the page selector
            SELECT_FIRST_PAGE()

            If lstRecordset.Count > 0 Then
                FILL_MESSAGE_LOG_GRID(lstRecordset)
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(28930))
        End If

    End Sub

    Private Sub btnDeleteMessageLogByDatabase_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnDeleteMessageLogByDatabase.MouseEnter
        Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnDeleteMessageLogByDatabase_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnDeleteMessageLogByDatabase.MouseLeave
        Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The id survives CLEAR_FILTERING_OPTIONS, which touches only controls and flags, so the
    ''' delete below still targets the selected database.
    ''' </summary>
    Private Sub btnDeleteMessageLogByDatabase_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteMessageLogByDatabase.Click

        'Result of the deletion
        Dim intDeletionResult As Integer = 0

        'Prevent page requests
        m_bIsFilteringByPage = True

        'Hide any previous message
        CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'If the user confirms the deletion
        If ASK_USER_IF_WOULD_LIKE_TO_PROCEED_WITH_DELETIION(StringResolver.GetString(30354)) Then

            'Clear the filters
            CLEAR_FILTERING_OPTIONS(1)

            'Delete the message log of the database
            intDeletionResult = SEARCH_DELETE_REPOSITORY_ERROR_DETAILS_BY_SERVER_AND_DATABASE(m_intSelecteddatabaseId)

            ' -2 means the database had no history to delete and -1 means a failure; both are
            ' reported below. Success is handled here.
            If intDeletionResult > -1 Then

                'No database selected anymore
                m_intSelecteddatabaseId = 0

                'Reload the page
                If LOAD_SQLSERVER_INSTANCES_MESSAGE_LOGS(m_intSelecteddatabaseId) > -1 Then
                    ' After the reload only the server list is enabled again, set back on its
                    ' placeholder.
                    DISABLE_ALL_FILTERING_OPTIONS()
                    RESET_SERVER_LIST_FILTERING()
                    DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(30312))
                End If

            End If

            ' Checked after the success branch; non-negative results show no message here.
            If intDeletionResult = -2 Then
                DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(29174))
            ElseIf intDeletionResult = -1 Then
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(30246))
            End If

        Else
            'Allow page requests again
            m_bIsFilteringByPage = False
        End If

    End Sub

    Private Sub btnDeleteEntireMessageLog_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnDeleteEntireMessageLog.MouseEnter
        Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnDeleteEntireMessageLog_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles btnDeleteEntireMessageLog.MouseLeave
        Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Everything is cleared and disabled before the delete, and the page is not reloaded
    ''' afterwards, so the server list stays empty whatever the result.
    ''' </summary>
    Private Sub btnDeleteEntireMessageLog_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteEntireMessageLog.Click

        'If the user confirms the deletion
        If ASK_USER_IF_WOULD_LIKE_TO_PROCEED_WITH_DELETIION(StringResolver.GetString(30640)) Then

            'Clear all the filters
            CLEAR_FILTERING_OPTIONS(0)

            'Disable all the filters
            DISABLE_ALL_FILTERING_OPTIONS()

            'Delete the entire message log
            If DELETE_ENTIRE_MESSAGE_LOG() > -1 Then
                DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(30489))
            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(30246))
            End If

        End If

    End Sub

#End Region

#Region "METHODS FOR THE ON LOADING OF THE WEB PAGE"

    ''' <summary>
    ''' Returns 0 on success, and also when no repository is selected or the log is empty. Returns
    ''' -1 when a repository read fails. The per-database delete reloads through this and treats 0
    ''' as success.
    ''' </summary>
    Private Function LOAD_SQLSERVER_INSTANCES_MESSAGE_LOGS(ByVal intDatabaseId As Integer) As Integer

        'List of servers obtained from the database
        Dim lstSqlServers As ArrayList

        'Settings of the application
        Dim objSettings As SettingsStore

        'Number of records in the message log
        Dim intNumberOfRecords As Integer = 0

        lstSqlServers = New ArrayList
        ' SettingsStore supplies the selected repository through ExtraValue and, further down, the
        ' page size.
        objSettings = New SettingsStore

        'Clear the filters
        CLEAR_FILTERING_OPTIONS(1)

        'Retrieve the selected repository
        m_IsRepositorySelected = CType(objSettings.ExtraValue, RepositoryDefinitionStructure)

        'If no repository is selected
        If m_IsRepositorySelected.REPOSITORY_NAME Is Nothing Then
            ' With no repository name every filter stays disabled and no repository query is made.
            ' Every query needs the connection string held in this structure.
            lblCurrentlySelectedRepository.Content = StringResolver.GetString(18548)
            DISABLE_ALL_FILTERING_OPTIONS()
            Return 0
        End If

        'DISPLAY THE SELECTED REPOSITORY
        lblCurrentlySelectedRepository.Content = m_IsRepositorySelected.REPOSITORY_NAME

        'Reset the date filter
        m_strDateFilterDateCode = ""

        'Disable the filters initially
        DISABLE_ALL_FILTERING_OPTIONS()

        'Get the number of records of the message log
        If SEARCH_REPOSITORY_ERROR_DETAILS(intDatabaseId, "", "", intNumberOfRecords) > -1 Then

            'If the message log is empty
            If intNumberOfRecords <= 0 Then
                ' The page size is assigned only after this check. With an empty log,
                ' m_intNumberOfResultsPerPage keeps its previous value, which is 0 on first load.
                DISABLE_ALL_FILTERING_OPTIONS()
                DISPLAY_MESSAGE(StringResolver.GetString(17745), StringResolver.GetString(19265))
                Return 0
            End If

            'Set the number of elements to be displayed per page
            m_intNumberOfResultsPerPage = objSettings.TimeoutSeconds

            'Retrieve the list of servers in the database
            If SEARCH_SQL_SERVER_REPOSITORY_SERVERS(lstSqlServers) > -1 Then
                FILL_SERVERS_LIST(lstSqlServers)
            Else
                DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(22136))
                Return -1
            End If

        Else
            DISPLAY_MESSAGE(StringResolver.GetString(17747), StringResolver.GetString(29533))
            Return -1
        End If

        Return 0

    End Function

#End Region

#Region "METHODS FOR PAGE INITILIZATION"

    ''' <summary>
    ''' The view name comes from SettingsStore.Comments, upper-cased and trimmed. It must not be
    ''' Nothing, since ToUpper is called on it.
    ''' </summary>
    Private Sub INITIALIZE_COMPONENTS()
        Dim objSettings As SettingsStore
        Dim objRouter As ViewRouter
        Dim objPage As Page = Me

        'Route the page
        objRouter = New ViewRouter(objPage)
        objSettings = New SettingsStore
        objRouter.Route(objSettings.Comments.ToUpper.Trim)

    End Sub

#End Region

#Region "CREATING AND FILLING OUT THE COMBOBOX PROGESSION"

    'Adds the list of Sql servers to the combobox
    Private Sub FILL_SERVERS_LIST(ByVal p_lstLogs As ArrayList)

        'Initialize the listbox items
        Dim itm As ListBoxItem

        'If no server is available
        If p_lstLogs.Count = 0 Then
            ' An empty result leaves the list disabled and without a placeholder. In every other
            ' case, index 0 is the placeholder.
            clstServers.IsEnabled = False
            clstServers.Items.Clear()
            Exit Sub
        End If

        'Enable the list
        clstServers.IsEnabled = True
        clstServers.Items.Clear()

        'Add a default value to the combobox
        itm = New ListBoxItem
        ' The placeholder at index 0 means nothing is chosen; the handlers act only when
        ' SelectedIndex > 0. Selecting it below raises SelectionChanged, which only clears the
        ' lists beneath.
        itm.Content = StringResolver.GetString(18668)
        clstServers.Items.Add(itm)

        'Initialise the collection items
        For Each strSqlServerName As String In p_lstLogs

            '''INITIALIZE A NEW LISTBOX ITEM FOR EACH STRING
            itm = New ListBoxItem
            'Set the name of the server
            itm.Content = strSqlServerName

            'Add this item to the list
            clstServers.Items.Add(itm)
        Next

        'Select the first item
        clstServers.SelectedIndex = 0
        'Enable the list
        clstServers.IsEnabled = True

    End Sub

    'Adds the list of sql instance
    Private Sub FILL_INSTANCES_LIST(ByVal p_lstLogs As ArrayList)

        'Initialize the listbox items
        Dim itm As ListBoxItem

        'If no instance is available
        If p_lstLogs.Count = 0 Then
            clstSqlServerInstances.IsEnabled = False
            clstSqlServerInstances.Items.Clear()
            Exit Sub
        End If

        'Enable the list
        clstSqlServerInstances.IsEnabled = True
        clstSqlServerInstances.Items.Clear()

        'Add a default value to the combobox
        itm = New ListBoxItem
        itm.Content = StringResolver.GetString(18668)
        clstSqlServerInstances.Items.Add(itm)

        'Initialise the collection items
        For Each strSqlServerInstanceName As String In p_lstLogs

            '''INITIALIZE A NEW LISTBOX ITEM FOR EACH STRING
            itm = New ListBoxItem
            'Keep the real name of the instance
            itm.Tag = strSqlServerInstanceName
            'Set the name of the instance
            If strSqlServerInstanceName.Trim.Length = 0 Then
                ' Blank or whitespace names get a display text so the item is not empty.
                itm.Content = StringResolver.GetString(29914)
            Else
                itm.Content = strSqlServerInstanceName
            End If

            'Add this item to the list
            clstSqlServerInstances.Items.Add(itm)
        Next

        'Select the first item
        clstSqlServerInstances.SelectedIndex = 0
        'Enable the list
        clstSqlServerInstances.IsEnabled = True

    End Sub

    'Adds the list of database
    Private Sub FILL_DATABASES_LIST(ByVal p_lstLogs As ArrayList)

        'Initialize the listbox items
        Dim itm As ListBoxItem

        'Temporary item
        Dim tmpLog As LabelledText

        'If no database is available
        If p_lstLogs.Count = 0 Then
            clstDatabases.IsEnabled = False
            clstDatabases.Items.Clear()
            Exit Sub
        End If

        'Enable the list
        clstDatabases.IsEnabled = True
        clstDatabases.Items.Clear()

        'Add a default value to the combobox
        itm = New ListBoxItem
        ' The placeholder has no Tag. Every other item's Tag is the LabelledText Label, which the
        ' database handler parses with Convert.ToInt32, so it must be numeric text. Items of any
        ' other type fail the For Each cast.
        itm.Content = StringResolver.GetString(18668)
        clstDatabases.Items.Add(itm)

        'Initialise the collection items
        For Each tmpLog In p_lstLogs

            '''INITIALIZE A NEW LISTBOX ITEM FOR EACH STRING
            itm = New ListBoxItem

            '''SET THE TAG FOR EACH DATABASE
            itm.Tag = tmpLog.Label

            'Set the name of the database
            itm.Content = tmpLog.TEXT

            'Add this item to the list
            clstDatabases.Items.Add(itm)

        Next

        'Select the first item
        clstDatabases.SelectedIndex = 0
        'Enable the list
        clstDatabases.IsEnabled = True

    End Sub

    'Adds the list of dates available for filtering
    Private Sub FILL_DATE_FILTER_LIST(ByVal p_lstLogs As ArrayList)

        ' There is no empty check here, so the placeholder is added even when no dates came back.
        ' Each code is both Tag and Content, and the Tag is passed to searches unchanged.
        Dim tmplog As ListBoxItem

        'ENABLE THE DATE FILTER COMBOBOX
        clstFilterDates.IsEnabled = True
        clstFilterDates.Items.Clear()

        'Add a default value to the combobox
        tmplog = New ListBoxItem
        tmplog.Content = StringResolver.GetString(18668)
        clstFilterDates.Items.Add(tmplog)

        'Initialise the collection items
        For Each strDateCode As String In p_lstLogs

            '''INITIALIZE A NEW LISTBOX ITEM FOR EACH STRING
            tmplog = New ListBoxItem

            '''SET THE TAG FOR EACH DATE
            tmplog.Tag = strDateCode

            'Set the name of the date
            tmplog.Content = strDateCode

            'Add this item to the list
            clstFilterDates.Items.Add(tmplog)

        Next

        'Select the first item
        clstFilterDates.SelectedIndex = 0

        'Enable the list
        clstFilterDates.IsEnabled = True

    End Sub

    'Adds the list of database message log
    Private Sub FILL_MESSAGE_LOG_GRID(ByVal p_lstLogs As ArrayList)

        'Fill the grid
        dgMessageLog.ItemsSource = p_lstLogs
        ' ArrayList raises no change notifications, so Refresh makes the grid read it again.
        ' Columns are generated from the item properties.
        dgMessageLog.Items.Refresh()

    End Sub

#End Region

#Region "CREATING AND FILLING OUT THE PAGES FILTER COMBOBOX"

    ''' <summary>
    ''' For example, 45 records at 10 per page gives DivRem 4 remainder 5, so 5 pages, while 40
    ''' records gives exactly 4. The page size read here has to match m_intNumberOfResultsPerPage,
    ''' which sets the row offsets; both come from SettingsStore.TimeoutSeconds. DivRem throws
    ''' DivideByZeroException when the setting is 0.
    ''' </summary>
    Private Sub ADD_PAGES_SELECTION(ByVal p_intNumberOfRecords As Integer)
        Dim intNumberOfPages As Integer = 0
        Dim resultOfDivision As Integer = 0
        Dim remainder As Integer = 0
        Dim intNumberOfResults As Integer = 0
        Dim intNumberOfResultsPerPage As Integer = 0

        'Item for the pages
        Dim itmPageItem As ListBoxItem

        'Settings holding the number of results per page
        Dim objSettings As New SettingsStore

        Try
            intNumberOfResultsPerPage = objSettings.TimeoutSeconds
        Catch ex As Exception
            ' 10 is used only when reading the setting throws.
            intNumberOfResultsPerPage = 10
        End Try

        'Calculate the number of available pages
        '----------------------------------------------
        resultOfDivision = System.Math.DivRem(Convert.ToInt32(p_intNumberOfRecords), intNumberOfResultsPerPage, remainder)
        'GET THE NUMBER OF REMAINING PAGES
        If remainder > 0 Then
            intNumberOfPages = resultOfDivision + 1
        Else
            intNumberOfPages = resultOfDivision
        End If

        'MAKE SURE NO PAGE REQUESTS GET TRIGGERED WHILE FILLING
        m_bIsFilteringByPage = True

        'Clear the pages
        lstPages.Items.Clear()

        'ADD A "PAGE" HEADING
        '----------------------------------------
        itmPageItem = New ListBoxItem

        'SET A NEW ATTRIBUTE ITEM
        itmPageItem.Tag = StringResolver.GetString(18568)

        'Set the name of the heading
        itmPageItem.Content = StringResolver.GetString(18590)

        'Add this item to the list
        lstPages.Items.Add(itmPageItem)

        'Add a page
        For intPageNumberCounter As Integer = 0 To intNumberOfPages - 1
            'Number of the page
            intNumberOfResults = intPageNumberCounter + 1

            'SET A NEW ATTRIBUTE
            itmPageItem = New ListBoxItem
            'SET A NEW ATTRIBUTE
            itmPageItem.Tag = intNumberOfResults.ToString.Trim
            'Set the name of the page
            itmPageItem.Content = intNumberOfResults.ToString.Trim
            'Add this item to the list
            lstPages.Items.Add(itmPageItem)

        Next

        'SELECT THE FIRST ONE
        lstPages.SelectedIndex = 0

        'Enable the page selector
        lstPages.IsEnabled = True

        'Enable navigation if more than one page
        If intNumberOfPages > 1 Then
            ' The buttons are only ever enabled here. A result with a single page leaves them as
            ' earlier code set them.
            ENABLE_NAVIGATION_BUTTONS()
        End If

        ' The flag is lowered only after the header is selected, so building the list never runs a
        ' page query.
        m_bIsFilteringByPage = False

    End Sub

#End Region

#Region "METHODS USED to CLEAR Or DISABLE/ENABLE THE CONTENT WITHIN THE COMBOBOXES"

    'Clears the filtering options from the given level
    Private Sub CLEAR_FILTERING_OPTIONS(ByVal p_intFilterLevel As Integer)

        'Prevent the date filter from reacting while clearing
        m_bIsFilteringByDatabase = True

        ' Each level clears from one point downwards. Level 0 clears everything including servers,
        ' 1 everything below servers, 2 everything below instances, 3 everything below databases.
        ' Levels 1 and 3 leave the navigation and deletion buttons as they were. Level 1 also
        ' leaves the instance and database lists enabled.
        Select Case p_intFilterLevel
            Case 0
                m_bIsFilteringByPage = True
                m_bIsFilteringByDatabase = True
                clstServers.Items.Clear()
                clstServers.IsEnabled = False
                clstSqlServerInstances.Items.Clear()
                clstSqlServerInstances.IsEnabled = False
                clstDatabases.Items.Clear()
                clstDatabases.IsEnabled = False
                clstFilterDates.Items.Clear()
                clstFilterDates.IsEnabled = False
                chkErrorsOnly.IsChecked = False
                chkErrorsOnly.IsEnabled = False
                chkInformationOnly.IsChecked = False
                chkInformationOnly.IsEnabled = False
                lstPages.Items.Clear()
                lstPages.IsEnabled = False
                btnNext.IsEnabled = False
                btnPrev.IsEnabled = False
                lstPages.IsEnabled = False
                btnDeleteMessageLogByDatabase.IsEnabled = False
            Case 1
                m_bIsFilteringByPage = True
                m_bIsFilteringByDatabase = True
                clstSqlServerInstances.Items.Clear()
                clstDatabases.Items.Clear()
                clstFilterDates.Items.Clear()
                clstFilterDates.IsEnabled = False
                chkErrorsOnly.IsChecked = False
                chkErrorsOnly.IsEnabled = False
                chkInformationOnly.IsChecked = False
                chkInformationOnly.IsEnabled = False
                lstPages.Items.Clear()
                lstPages.IsEnabled = False
            Case 2
                m_bIsFilteringByPage = True
                m_bIsFilteringByDatabase = True
                clstDatabases.Items.Clear()
                clstFilterDates.Items.Clear()
                clstFilterDates.IsEnabled = False
                chkErrorsOnly.IsChecked = False
                chkErrorsOnly.IsEnabled = False
                chkInformationOnly.IsChecked = False
                chkInformationOnly.IsEnabled = False
                lstPages.Items.Clear()
                lstPages.IsEnabled = False
                btnNext.IsEnabled = False
                btnPrev.IsEnabled = False
                lstPages.IsEnabled = False
                btnDeleteMessageLogByDatabase.IsEnabled = False
            Case 3
                m_bIsFilteringByPage = True
                m_bIsFilteringByDatabase = True
                clstFilterDates.Items.Clear()
                clstFilterDates.IsEnabled = False
                chkErrorsOnly.IsChecked = False
                chkErrorsOnly.IsEnabled = False
                chkInformationOnly.IsChecked = False
                chkInformationOnly.IsEnabled = False
                lstPages.Items.Clear()
                lstPages.IsEnabled = False
        End Select

        ' Both flags are cleared here whatever their earlier value, so a caller that set
        ' m_bIsFilteringByPage before calling finds it False once this returns.
        m_bIsFilteringByPage = False
        m_bIsFilteringByDatabase = False

        'Clear the message log grid
        dgMessageLog.ItemsSource = Nothing
        ' ItemsSource is cleared first because WPF throws InvalidOperationException when
        ' Items.Clear is called on a grid that still has an ItemsSource.
        dgMessageLog.Items.Clear()

    End Sub

    'Clears the page selector
    Private Sub CLEAR_PAGE_SELECTORS()
        m_bIsFilteringByPage = True

        'Clear pages selector
        lstPages.Items.Clear()

    End Sub

    Private Sub SELECT_FIRST_PAGE()

        ' Errors from the selection change are swallowed, so a failure here never stops the caller
        ' from filling the grid.
        Try
            With lstPages
                .SelectedIndex = 0
            End With
        Catch ex As Exception

        End Try

    End Sub

    'Disables the servers, instances and databases lists
    Private Sub DISABLE_SERVERS_AFTER_A_FILTER_HAS_CHANGED()

        clstServers.Items.Clear()
        clstSqlServerInstances.Items.Clear()
        clstDatabases.Items.Clear()
        clstServers.IsEnabled = False
        clstSqlServerInstances.IsEnabled = False
        clstDatabases.IsEnabled = False

    End Sub

    'Disables the following filtering options
    Private Sub DISABLE_INSTANCES_AFTER_A_FILTER_HAS_CHANGED()

        With clstSqlServerInstances
            .Items.Clear()
            .IsEnabled = False
        End With

    End Sub

    'Disables the following filtering options
    Private Sub DISABLE_DATABASES_AFTER_A_FILTER_HAS_CHANGED()

        With clstDatabases
            .Items.Clear()
            .IsEnabled = False
        End With

    End Sub

    Private Sub DISABLE_AND_CLEAR_DATE_FILTER_LISTBOX()

        'Clear all the items within the combobox
        clstFilterDates.Items.Clear()

        'Disable the combobox
        clstFilterDates.IsEnabled = False

        'Disable the message type checkboxes
        chkErrorsOnly.IsEnabled = False
        chkInformationOnly.IsEnabled = False

    End Sub

    'Disables all the filtering options
    Private Sub DISABLE_ALL_FILTERING_OPTIONS()

        ' Only the enabled states change; the items stay in the lists, and the entire-log delete
        ' button is left enabled.
        clstServers.IsEnabled = False
        clstSqlServerInstances.IsEnabled = False
        clstFilterDates.IsEnabled = False
        clstDatabases.IsEnabled = False
        chkErrorsOnly.IsEnabled = False
        chkInformationOnly.IsEnabled = False
        btnNext.IsEnabled = False
        btnPrev.IsEnabled = False
        lstPages.IsEnabled = False
        btnDeleteMessageLogByDatabase.IsEnabled = False

    End Sub

#End Region

#Region "METHODS USED FOR ENABLING ORS DISABLING FILTERS AND SELECTING THEIR VALUES"

    'Sets the server list to its original state
    Private Sub RESET_SERVER_LIST_FILTERING()
        clstServers.SelectedIndex = 0
        clstServers.IsEnabled = True
    End Sub

    Private Sub RESET_INSTANCE_LIST_FILTERING()
        clstSqlServerInstances.SelectedIndex = 0
        clstSqlServerInstances.IsEnabled = True
    End Sub

    'Sets the databases list to its original state
    Private Sub RESET_DATABASE_LIST_FILTERING()
        clstDatabases.SelectedIndex = 0
        clstDatabases.IsEnabled = True
    End Sub

    'SETS THE DATE FILTER LISTBOX TO ITS DEFAULT STATE
    Private Sub RESET_DATE_FILTER_LISTBOX()

        'Select the first date filter
        clstFilterDates.SelectedIndex = 0

        'Set the combobox to its initial state
        clstFilterDates.IsEnabled = True

        'Enable the message type checkboxes
        chkErrorsOnly.IsEnabled = True
        chkInformationOnly.IsEnabled = True
    End Sub

    Private Sub ENABLE_NAVIGATION_BUTTONS()
        btnNext.IsEnabled = True
        btnPrev.IsEnabled = True
    End Sub

    Private Sub RESET_PAGE_SELECTION_COMBOBOX()
        lstPages.SelectedIndex = 0
        lstPages.IsEnabled = True
    End Sub

    Private Sub RESET_DELETION_BUTTONS()
        'Enable the deletion buttons
        btnDeleteMessageLogByDatabase.IsEnabled = True
        btnDeleteEntireMessageLog.IsEnabled = True
    End Sub

    'Hide the error links to the serach results
    Private Sub CLEAR_ERROR_INFORMATION_INCASE_OF_FAILURE()

        'Hide the error link
        lblMessage.Content = ""

    End Sub

    'Displays the error message 
    Private Sub DISPLAY_MESSAGE(ByVal p_strMessageTitle As String, ByVal p_strMessage As String)

        ' A title matches only if the resolved string equals its own upper-case form. Any other
        ' title keeps the previous colour.
        Select Case p_strMessageTitle.ToUpper
            Case StringResolver.GetString(17747)
                lblMessage.Foreground = Brushes.Red
            Case StringResolver.GetString(17745)
                lblMessage.Foreground = Brushes.DarkBlue
        End Select

        'Show the message
        lblMessage.Content = p_strMessage

    End Sub

    'Asks the user to confirm the deletion
    Private Function ASK_USER_IF_WOULD_LIKE_TO_PROCEED_WITH_DELETIION(ByVal p_strMessage As String) As Boolean
        'Message box to display the user response
        Dim response As MessageBoxResult = Nothing

        'Use this variable in the message box and prompt the user with a yes / no answer
        response = MessageBox.Show(p_strMessage, StringResolver.GetString(18574), MessageBoxButton.YesNo, MessageBoxImage.Question)

        ' Any result other than Yes counts as a refusal.
        Select Case response
            Case MessageBoxResult.Yes
                'Return true as the user wishes to delete the item
                Return True

            Case Else
                'Return false as the user does not wish to delete the item
                Return False

        End Select

    End Function
#End Region

#Region "METHODS ACCESSING THE REPOSITORY"

    'Retrieves from the database the name of the servers
    Private Function SEARCH_SQL_SERVER_REPOSITORY_SERVERS(ByRef p_lstSqlServers As ArrayList) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.ListDatabaseObjectEntries(p_lstSqlServers)

    End Function

    'Retrieves the list of instances available for the selected server
    Private Function SEARCH_SQL_SERVER_REPOSITORY_INSTANCES(ByVal p_strServerName As String, ByRef p_lstSqlInstances As ArrayList) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.FindDatabaseObjects(p_strServerName, p_lstSqlInstances)

    End Function

    'Retrieves the list of databases available for the selected server and instance
    Private Function SEARCH_SQL_SERVER_REPOSITORY_DATABASES(ByVal p_strServerName As String, ByVal p_strInstanceName As String, ByRef p_lstDatabases As ArrayList) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.FindDatabaseObjectsByKey(p_strServerName, p_strInstanceName, p_lstDatabases)

    End Function

    'Retrieves the dates available for filtering the message log of the database
    Private Function SEARCH_REPOSITORY_DATE_FILTERS(ByVal p_intDatabaseId As Integer, ByRef p_lstDateFilters As ArrayList) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.ListSecondaryMessages(p_intDatabaseId, p_lstDateFilters)

    End Function

    'Retrieves the number of message log records that match the filters
    Private Function SEARCH_REPOSITORY_ERROR_DETAILS(ByVal p_intDatabaseId As Integer, ByVal p_strDateFilter As String, ByVal p_strMessageSeverity As String, ByRef p_intNumberOfDatabaseRecords As Integer) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.GetSecondaryMessageId(p_intDatabaseId, p_strDateFilter, p_strMessageSeverity, p_intNumberOfDatabaseRecords)

    End Function

    'Retrieves one page of the message log that matches the filters
    Private Function SEARCH_REPOSITORY_ERROR_DETAILS(ByVal p_intDatabaseId As Integer, ByVal p_intStartingRow As Integer, ByVal p_strDateFilter As String, ByVal p_strMessageSeverity As String, ByRef lstDatabaseMessageLog As ArrayList) As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.ListSecondaryMessageEntries(p_intDatabaseId, p_intStartingRow, m_intNumberOfResultsPerPage, p_strDateFilter, p_strMessageSeverity, lstDatabaseMessageLog)

    End Function

    'Delete Message Log by database
    Private Function SEARCH_DELETE_REPOSITORY_ERROR_DETAILS_BY_SERVER_AND_DATABASE(ByVal p_intDatabaseId As Integer) As Integer

        ' A negative result from any read means failure. -2 is returned only when the unfiltered
        ' first page reads back empty, so the caller can report that there is nothing to delete as
        ' information.
        Dim objRepositoryConnectionDetails As SourceControlDataAccess
        Dim lstDatabaseMessageLog As New ArrayList

        'Init a new instance of the object
        objRepositoryConnectionDetails = New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'If the message log could not be read
        If SEARCH_REPOSITORY_ERROR_DETAILS(m_intSelecteddatabaseId, 0, "", "", lstDatabaseMessageLog) > 0 Then
            ' The probe reads m_intSelecteddatabaseId while the delete uses the parameter. The
            ' only caller passes that same field, so both refer to the same database.
            If lstDatabaseMessageLog.Count = 0 Then
                Return -2
            End If
        End If

        'Get and return the results
        Return objRepositoryConnectionDetails.DeleteSecondaryMessage(p_intDatabaseId)

    End Function

    'Delete the entire Message Log
    Private Function DELETE_ENTIRE_MESSAGE_LOG() As Integer

        'Init a new instance of the object
        Dim objRepositoryConnectionDetails As New SourceControlDataAccess(StringResolver.GetString(19666), m_IsRepositorySelected.REPOSITORY_CONNECTION_STRING)

        'Get and return the results
        Return objRepositoryConnectionDetails.CountSecondaryMessages()

    End Function
#End Region

End Class
End Namespace
