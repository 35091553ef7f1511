' Runs the application's shell window. On load it reads and decrypts the repository server name
' from the configuration file, makes sure the data and work folders exist, fills an options table,
' loads the repository definition and settings through SourceControlDataAccess, then routes to the
' start view named in the settings. Startup steps hand results on through the mstrServerName field
' and SettingsStore properties rather than return values, so later steps depend on earlier ones
' and the call order in ShellWindow_Loaded matters. Any startup failure writes a message to
' SettingsStore.LastValue, hides the main menu and shows the shared error page. Menu handlers swap
' pages inside frameMainFrame or open dialogs and external processes.
Imports System.Configuration
Imports System.IO
Imports System.Windows
Imports Infralution.Licensing.WPF
Imports SQLServer.SourceControl.Structures

Namespace SQLServer.SourceControl
Public Class ShellWindow

    ''' <summary>
    ''' License parameter block handed unchanged to AuthenticatedLicenseProvider in the field
    ''' initializer below; the provider checks installed licenses against it, so its content is used
    ''' as a whole and not read anywhere else in this class.
    ''' </summary>
    Private Const mstrLicenseExtract As String = "<AuthenticatedLicenseParameters>" & _
          "  <EncryptedLicenseParameters>" & _
          "    <ProductName>SQL Server Source Control for Developers</ProductName>" & _
          "    <RSAKeyValue>" & _
          "      <Modulus>n3yrnD3Ju9AJonltG4GLhUa6uGJEe9XVmdllEjrX0dVxv7tlnHf0Zc0xDPBd8ECulCx+8iyYzKrLSZMwGAXLi3JCTZ4NADKTPa+YI5XY71Z5pAHz8jZHaqfYzeu/EDGx7uzXaTVC9mEpM0IIWP8Sgzbsah8FYqMlRfJVOzhiD7M=</Modulus>" & _
          "      <Exponent>AQAB</Exponent>" & _
          "    </RSAKeyValue>" & _
          "    <DesignSignature>RxHzCTLITOfu7Y9IgE7OHsWg5SKLYx2rZBnEiGwBYSZlOFJW8UCu3FBIIvhVKnjfz85Hdyvx1ZLtCFNwEKU7v/7/L2Jjwjy3PTaQa+FhoSfAoWd2bVcQtTb3mv/tzC1pzpSvyhRa7d6GXmVx3JAdKjltsKn4hDkGM52DGgTcR3w=</DesignSignature>" & _
          "    <RuntimeSignature>eXhTTeIVkxWZpAZHSNiqzge/JOmAZ7BDhBU29YPQIVVyf/Qszv8a8moxg5znO7UMNd5kmshduhCdSj31I3STvZKr72rsRh6mBmZ3UN+8lPdz4XOwRZIOU3yC1fCMNKVyWKhak2p6TJNXuhPfS51zw0w4QuAMR36p8M8o7O9HTks=</RuntimeSignature>" & _
          "    <KeyStrength>16</KeyStrength>" & _
          "    <ChecksumProductInfo>True</ChecksumProductInfo>" & _
          "    <TextEncoding>Base32</TextEncoding>" & _
          "  </EncryptedLicenseParameters>" & _
          "  <BlockTerminalServices>True</BlockTerminalServices>" & _
          "  <DisableExpiredLicenses>True</DisableExpiredLicenses>" & _
          "  <AuthenticationServerURL>http://vendor.example/Authenticate/</AuthenticationServerURL>" & _
          "  <ServerRSAKeyValue>" & _
          "    <Modulus>111u5u5jfk6jS7R4kJy9+zS9nFHxjSDvfU+MqHfiAbLhUblzWf8A8xXNZA31X688Ayekh8VqjqWiaaT2uEbR8LyFW71JX453zEp+Z3WsfNmTiX9B8Hku9KvpHxbItk6GtBYUkbeAcJPXGovru5t/ovv5lBTe0iSOHneeOmdBdz8=</Modulus>" & _
          "    <Exponent>AQAB</Exponent>" & _
          "  </ServerRSAKeyValue>" & _
          "</AuthenticatedLicenseParameters>"

    ''' <summary>
    ''' Decrypted server name set by LoadCurrentRepository and passed to every
    ''' SourceControlDataAccess built during startup, so it must be assigned before
    ''' LoadRepositoryDefinition and LoadRepositorySettings run.
    ''' </summary>
    Private mstrServerName As String = ""
    Private arReportColumns As New ArrayList
    Private mstrLicenseFile As String = "LICENSE_FILE_PATH"
    ''' <summary>
    ''' Field initializers run in declaration order, so mstrLicenseFile is already assigned when
    ''' this provider is built from it and the license block.
    ''' </summary>
    Private mobjLicenseProvider As New AuthenticatedLicenseProvider(mstrLicenseExtract, mstrLicenseFile)
    ''' <summary>
    ''' Holds the license last returned by the install dialog; it stays Nothing until the user opens
    ''' that dialog from the menu.
    ''' </summary>
    Private mobjLicense As AuthenticatedLicense


    ''' <summary>
    ''' Startup order is required: the server name must be loaded before the two repository loads
    ''' that connect with it, and LoadRepositorySettings must fill SettingsStore.Comments before
    ''' NavigateToStartView reads it. A failing step shows the error page but does not stop the
    ''' later steps.
    ''' </summary>
    Private Sub ShellWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Call Me.LoadCurrentRepository()
        Call Me.CheckApplicationDataFolder()
        Call Me.CreateApplicationDataFolderStructure()
        Call Me.SetMainWindowReference()
        Call Me.PopulateSettingsList()
        Call Me.LoadRepositoryDefinition()
        Call Me.LoadRepositorySettings()
        Call Me.NavigateToStartView()
    End Sub


    ''' <summary>
    ''' Each menu handler below loads a page into frameMainFrame by relative URI, so the shell and
    ''' its menu stay in place and only the framed content changes.
    ''' </summary>
    Private Sub mnuEditRepository_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEditRepository.Click

        'Load the UI to allow the end user to edit the current repository being used
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/Repositories.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuSetRepository_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSetRepository.Click

        'Load the UI to allow the end user to set which repository to use
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/RepositorySelectionPage.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuEditRepositoryDatabaseConnections_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEditRepositoryDatabaseConnections.Click

        'Load the UI to allow the end user to edit the current database connections the repository is using
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/EditRepositoryDatabaseConnections.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuClearRepository_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuClearRepository.Click

        'Load the UI to allow the end user to clear the repository of all data, if that is what is wanted
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/pageAlterRepository.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuViewApplicationMessageLog_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewApplicationMessageLog.Click

        'Load the UI display the current log file contents to the end user
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/MessageLogPage.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuViewRepositoryMessageLog_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewRepositoryMessageLog.Click

        'Load the UI to allow the end user to view the repository message log
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/MessageLogPage2.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuOptions_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuOptions.Click

        'Load the UI to allow the end user to set application settings
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/OptionsPage.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuImportDatabaseObjects_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuImportDatabaseObjects.Click

        ' Opens the page for importing database objects into the frame.
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/filePageDatabaseObjectImport.xaml", UriKind.Relative))

    End Sub

    Private Sub mnuExportDatabaseObjects_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuExportDatabaseObjects.Click

        ' Opens the page for exporting database objects into the frame.
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ExportDatabaseObjects.xaml", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the About window closes; setting Owner first keeps the dialog tied
    ''' to the main window.
    ''' </summary>
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAbout.Click

        'Open the Application About Dialog
        Dim objApplicationAboutDialog As AboutWindow = New AboutWindow

        'Set the owner of the dialog
        objApplicationAboutDialog.Owner = Me.MainWindow

        'Load the dialog as a modal dialog
        objApplicationAboutDialog.ShowDialog()

    End Sub

    Private Sub mnuHelpTopics_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuHelpTopics.Click
        ' Process.Start hands the path to the shell, which opens it with whatever program is
        ' registered for it.
        System.Diagnostics.Process.Start("HELP_TOPICS_PATH")
    End Sub

    ''' <summary>
    ''' Despite the toggle name, the call chain always opens the license dialog, where install or
    ''' uninstall is chosen.
    ''' </summary>
    Private Sub mnuInstallUninstallLicense_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuInstallUninstallLicense.Click

        Me.AuthToggleInstallUninstallLicense()

    End Sub

    Private Sub mnuWebSite_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuWebSite.Click
        ' Passing a web address to Process.Start opens it in the default browser.
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuExit.Click
        ' Shutdown ends the whole application, not just this window.
        System.Windows.Application.Current.Shutdown()
    End Sub


    ''' <summary>
    ''' Reads the view name from SettingsStore.Comments, trims and upper-cases it, and hands it to
    ''' ViewRouter. For example, " start " becomes "START". Comments must not be Nothing here or
    ''' ToUpper throws, which is why LoadRepositorySettings has to run first.
    ''' </summary>
    Private Sub NavigateToStartView()

        Dim objSettings As SettingsStore
        Dim objViewRouter As ViewRouter
        Dim objWindow As Window = Me

        'Create the router for this window
        objViewRouter = New ViewRouter(objWindow)

        objSettings = New SettingsStore

        'Route to the view named in the settings
        objViewRouter.Route(objSettings.Comments.ToUpper.Trim)

    End Sub

    ''' <summary>
    ''' Creates the data folder only if it is absent. Any exception from CreateDirectory (rights,
    ''' bad path) is swallowed, and the error page is shown instead, so startup goes on.
    ''' </summary>
    Private Sub CheckApplicationDataFolder()

        'Check if the application data folder exists
        If Directory.Exists("DATA_FOLDER_PATH") = False Then

            Try

                'Create the directory
                System.IO.Directory.CreateDirectory("DATA_FOLDER_PATH")

            Catch ex As Exception

                'Show the error message
                Me.ShowDataFolderErrorMessage()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the work folder. It runs after the data folder check and fails the same
    ''' way, showing its own message page.
    ''' </summary>
    Private Sub CreateApplicationDataFolderStructure()

        'Check if the work files folder path exists
        If Directory.Exists("WORK_FOLDER_PATH") = False Then

            Try

                'Create the directory
                Directory.CreateDirectory("WORK_FOLDER_PATH")

            Catch ex As Exception

                'Show the error message
                Me.ShowWorkFolderErrorMessage()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Stores this window's MainWindow in SettingsStore.CustomValue so code that only has a
    ''' SettingsStore can reach the main window.
    ''' </summary>
    Private Sub SetMainWindowReference()

        Dim objSettings As New SettingsStore
        objSettings.CustomValue = Me.MainWindow

    End Sub

    ''' <summary>
    ''' Builds a Hashtable keyed by resolved display strings, each mapped to an option value, and
    ''' publishes it as SettingsStore.Options. Hashtable.Add throws ArgumentException if two
    ''' resolved strings are equal and ArgumentNullException if one is Nothing, so the resolved
    ''' texts must be distinct and present.
    ''' </summary>
    Private Sub PopulateSettingsList()

        'Create objects
        Dim objSettings As SettingsStore
        Dim objOptions As New Hashtable

        objSettings = New SettingsStore

        objOptions.Add(StringResolver.GetString(31544), "OPTION_VALUE_01")
        objOptions.Add(StringResolver.GetString(30838), "OPTION_VALUE_02")
        objOptions.Add(StringResolver.GetString(30958), "OPTION_VALUE_03")
        objOptions.Add(StringResolver.GetString(30730), "OPTION_VALUE_04")
        objOptions.Add(StringResolver.GetString(31532), "OPTION_VALUE_05")
        objOptions.Add(StringResolver.GetString(30940), "OPTION_VALUE_06")
        objOptions.Add(StringResolver.GetString(30820), "OPTION_VALUE_07")
        objOptions.Add(StringResolver.GetString(31506), "OPTION_VALUE_08")
        objOptions.Add(StringResolver.GetString(30910), "OPTION_VALUE_09")
        objOptions.Add(StringResolver.GetString(30914), "OPTION_VALUE_10")
        objOptions.Add(StringResolver.GetString(30886), "OPTION_VALUE_11")
        objOptions.Add(StringResolver.GetString(30858), "OPTION_VALUE_12")

        ' Options is assigned only after every entry is added, so a throw partway leaves it unset.
        objSettings.Options = objOptions

    End Sub

    ''' <summary>
    ''' Reads the encrypted repository setting from appSettings, decrypts it with RijndaelCipher and
    ''' keeps the result both in mstrServerName and SettingsStore.ServerName.
    ''' </summary>
    Private Sub LoadCurrentRepository()

        Dim objCipher As RijndaelCipher
        Dim objSettings As SettingsStore
        Dim strServerName As String
        Dim strSettingValue As String = ""

        strServerName = ""
        objCipher = New RijndaelCipher
        objSettings = New SettingsStore

        'Get the encrypted setting from the applications configuration file
        strSettingValue = ConfigurationManager.AppSettings("mstrRepositoryName")

        'Check if the setting has been found in the applications configuration file
        If strSettingValue Is Nothing Then
            ' A missing key yields Nothing. The error page is shown and mstrServerName keeps its
            ' prior value.
            Me.ShowMissingSettingMessage()
            Return
        End If

        ' A value of only spaces, e.g. "   ", trims to length 0 and is treated the same as a
        ' missing key.
        If strSettingValue.Trim.Length = 0 Then
            Me.ShowMissingSettingMessage()
            Return
        End If

        'Decrypt the setting
        strServerName = objCipher.Decrypt(strSettingValue)

        ' Kept in the field for the data access calls later in startup, and in SettingsStore for
        ' other pages.
        Me.mstrServerName = strServerName

        objSettings.ServerName = strServerName

    End Sub

    ''' <summary>
    ''' Loads the repository definition into a new RepositoryDefinitionStructure and publishes it as
    ''' SettingsStore.ExtraValue. The resource string at 18610 and the server name together
    ''' configure the data access object.
    ''' </summary>
    Private Sub LoadRepositoryDefinition()

        Dim objDataAccess As SourceControlDataAccess
        Dim objRepositoryDefinition As RepositoryDefinitionStructure
        Dim objSettings As SettingsStore

        objSettings = New SettingsStore
        objRepositoryDefinition = New RepositoryDefinitionStructure
        objDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.mstrServerName)

        ' The return code decides the case: 0 or more counts as success, and -1 or below shows the
        ' definition error page instead. For example, a result of 0 stores the definition, and -1
        ' leaves ExtraValue untouched.
        If objDataAccess.GetRepositoryDefinition(objRepositoryDefinition) > -1 Then
            objSettings.ExtraValue = objRepositoryDefinition
        Else
            Me.ShowRepositoryDefinitionErrorMessage()
        End If

    End Sub

    ''' <summary>
    ''' Lists the repository's settings as TextPair entries and copies the recognised ones onto
    ''' SettingsStore properties. A negative result from ListRepositories shows the list error page
    ''' and sets nothing.
    ''' </summary>
    Private Sub LoadRepositorySettings()

        Dim arRepositorySettings As ArrayList
        Dim objDataAccess As SourceControlDataAccess
        Dim objSettings As SettingsStore
        Dim strKey As String

        arRepositorySettings = New ArrayList
        objDataAccess = New SourceControlDataAccess(StringResolver.GetString(18610), Me.mstrServerName)
        objSettings = New SettingsStore

        If objDataAccess.ListRepositories(arRepositorySettings) > -1 Then

            For Each objPair As TextPair In arRepositorySettings

                ' Keys are trimmed and upper-cased before matching, so " setting_key_2 " with
                ' Secondary "3" becomes "SETTING_KEY_2" and sets RetryCount to 3. Unmatched keys
                ' are ignored, and a repeated key overwrites the earlier value.
                strKey = objPair.Primary.Trim.ToUpper

                Select Case strKey
                    Case "SETTING_KEY_1"
                        objSettings.DatabaseName = objPair.Secondary
                    Case "SETTING_KEY_2"
                        ' CInt throws on non-numeric text such as "abc", and nothing here catches
                        ' it, so RetryCount and TimeoutSeconds rows must hold whole numbers.
                        objSettings.RetryCount = CInt(objPair.Secondary)
                    Case "SETTING_KEY_3"
                        objSettings.TimeoutSeconds = CInt(objPair.Secondary)
                    Case "SETTING_KEY_4"
                        objSettings.Password = objPair.Secondary
                    Case "SETTING_KEY_5"
                        objSettings.InstanceName = objPair.Secondary
                    ' This case compares against the resolved string as given, not upper-cased, so
                    ' it matches only if that string is already upper-case with no outer spaces.
                    ' The value it sets is the view name NavigateToStartView routes by.
                    Case StringResolver.GetString(31102)
                        objSettings.Comments = objPair.Secondary
                End Select

            Next

        Else
            Me.ShowRepositoryListErrorMessage()
        End If

    End Sub

    ''' <summary>
    ''' Every Show...Message method follows the same steps: build a NameValuePair, store it in
    ''' SettingsStore.LastValue for the error page to read, hide the main menu so no other page can
    ''' be opened, then navigate to ApplicationError.xaml.
    ''' </summary>
    Private Sub ShowDataFolderErrorMessage()

        Dim objMessage As NameValuePair
        Dim objSettings As New SettingsStore

        objMessage = New NameValuePair
        objMessage.Key = "MESSAGE_KEY_1"
        objMessage.Value = "MESSAGE_TEXT_FOLDER_1" & Environment.NewLine & Environment.NewLine & "MESSAGE_TEXT_FOLDER_2"
        ' LastValue must be set before the navigation below, because the error page gets its
        ' message from there.
        objSettings.LastValue = objMessage

        Me.mnuMasterMenu.Visibility = System.Windows.Visibility.Hidden
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ApplicationError.xaml", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Same message body as the data folder error; only the key differs, so the error page can tell
    ''' the two apart.
    ''' </summary>
    Private Sub ShowWorkFolderErrorMessage()

        Dim objMessage As NameValuePair
        Dim objSettings As New SettingsStore

        objMessage = New NameValuePair
        objMessage.Key = "MESSAGE_KEY_2"
        objMessage.Value = "MESSAGE_TEXT_FOLDER_1" & Environment.NewLine & Environment.NewLine & "MESSAGE_TEXT_FOLDER_2"
        objSettings.LastValue = objMessage

        Me.mnuMasterMenu.Visibility = System.Windows.Visibility.Hidden
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ApplicationError.xaml", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Shown when the repository setting is absent or blank in the configuration file.
    ''' </summary>
    Private Sub ShowMissingSettingMessage()

        Dim objMessage As NameValuePair
        Dim objSettings As New SettingsStore

        objMessage = New NameValuePair
        objMessage.Key = "MESSAGE_KEY_3"
        objMessage.Value = "MESSAGE_TEXT_SETTING_1" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_SETTING_2" & Environment.NewLine & _
            "MESSAGE_TEXT_SETTING_3" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_SETTING_4"
        objSettings.LastValue = objMessage

        Me.mnuMasterMenu.Visibility = System.Windows.Visibility.Hidden
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ApplicationError.xaml", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Shown when GetRepositoryDefinition returns a negative result. Its text begins with the same
    ''' four repository lines as the list error.
    ''' </summary>
    Private Sub ShowRepositoryDefinitionErrorMessage()

        Dim objMessage As NameValuePair
        Dim objSettings As New SettingsStore

        objMessage = New NameValuePair
        objMessage.Key = "MESSAGE_KEY_4"
        objMessage.Value = "MESSAGE_TEXT_REPOSITORY_1" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_2" & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_3" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_4" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_DEFINITION_1" & Environment.NewLine & _
            "MESSAGE_TEXT_DEFINITION_2" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_DEFINITION_3" & Environment.NewLine & _
            "MESSAGE_TEXT_DEFINITION_4" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_DEFINITION_5"
        objSettings.LastValue = objMessage

        Me.mnuMasterMenu.Visibility = System.Windows.Visibility.Hidden
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ApplicationError.xaml", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' Shown when ListRepositories returns a negative result.
    ''' </summary>
    Private Sub ShowRepositoryListErrorMessage()

        Dim objMessage As NameValuePair
        Dim objSettings As New SettingsStore

        objMessage = New NameValuePair
        objMessage.Key = "MESSAGE_KEY_5"
        objMessage.Value = "MESSAGE_TEXT_REPOSITORY_1" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_2" & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_3" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_REPOSITORY_4" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_1" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_2" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_3" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_4" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_5" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_6" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_7" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_8" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_9" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_10" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_11" & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_12" & Environment.NewLine & Environment.NewLine & _
            "MESSAGE_TEXT_LIST_13"
        objSettings.LastValue = objMessage

        Me.mnuMasterMenu.Visibility = System.Windows.Visibility.Hidden
        Me.frameMainFrame.NavigationService.Navigate(New System.Uri("/SQLServer/SourceControl/ApplicationError.xaml", UriKind.Relative))

    End Sub

#Region " Licensing "

    ''' <summary>
    ''' Only forwards to the install dialog; install versus uninstall is left to the dialog itself.
    ''' </summary>
    Private Sub AuthToggleInstallUninstallLicense()

        Me.ShowLicenseInstallDialog()

    End Sub

    ''' <summary>
    ''' Fetches the currently installed license first so the dialog can show it, then replaces
    ''' mobjLicense with whatever the dialog returns once it closes.
    ''' </summary>
    Private Sub ShowLicenseInstallDialog()

        'Create a license form object to hold the license panel
        Dim objLicenseForm As New AuthenticatedLicenseInstallForm

        'Get the license information
        Me.mobjLicense = Me.mobjLicenseProvider.GetLicense()

        'Set up the license dialog to show what license is currently used
        Me.mobjLicense = objLicenseForm.ShowDialog(Me.mobjLicenseProvider, Me.mobjLicense)

    End Sub

#End Region

End Class
End Namespace
