' Loads the stored settings into the page's theme radio buttons, regex checkbox and two page-size
' text boxes, applies the stored theme, and on submit writes the user's choices back. The submit
' path validates the two text boxes as an integer pair, copies the selections into a
' SettingsStore, then sends the store's values to SourceControlDataAccess with the server name
' captured at load. Each method creates its own SettingsStore, so the save only carries the user's
' changes if those instances share their values.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Sdk.Sfc

Namespace SQLServer.SourceControl
Partial Public Class OptionsPage
    inherits System.Windows.Controls.Page

    #Region "Variables"
    ''' <summary>
    ''' Set when the selected theme differs from the stored one; it decides whether the theme is
    ''' re-routed to the page and shell after a successful save.
    ''' </summary>
    Private _paramatersEdited As Boolean
    Private _onlineServer As String = ""
    #End Region

    #Region "Methods"
    Public Sub New()
        InitializeComponent()
        _paramatersEdited = False

    End Sub
    Private Sub PageLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim existingParameters As New SettingsStore
        ApplyCurrentTheme()
        ' Captured once at load and reused by every later save from this page.
        _onlineServer = existingParameters.ServerName
        SetCurrentThemeRadioOption()
    End Sub

    Private Sub OptionsPage_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnSubmit.MouseEnter
        Cursor = Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub OptionsPage_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnSubmit.MouseLeave
        Cursor = Cursors.Arrow
        e.Handled = True
    End Sub

    Private Sub OptionsPage_OnClick(sender As Object, e As RoutedEventArgs) Handles btnSubmit.Click
        ' Validation runs first so that the CInt conversions in
        ' UpdateParametersWithUserSelectionChanges only receive text that passed
        ' IntegerPairValidator.
        If Not ValidateMaximumLoggedMessages() Then
            Exit Sub
        End If

        UpdateParametersWithUserSelectionChanges()
        ' A result of 0 or more counts as success; -1 or lower shows the error message and leaves
        ' the theme unapplied.
        If SaveParamatersOnline() > -1 Then
            If _paramatersEdited Then
                ApplyThemeToPageAndShell()
            End If
            DisplayMessage(StringResolver.GetString(17745), StringResolver.GetString(29358))
        Else
            DisplayMessage(StringResolver.GetString(17747), StringResolver.GetString(29297))
        End If
    End Sub

    Private Function ValidateMaximumLoggedMessages() As Boolean
        Dim errorMessage As String = ""
        Dim proposedParamaters As New IntegerPairValidator
        If Not proposedParamaters.ValidateIntegerPair(txtApplicationMessageLogPageSize.Text.Trim(),
                                                       txtRepositoryMessageLogPageSize.Text.Trim(), _
                                                       errorMessage) Then
            DisplayMessage(StringResolver.GetString(17747), errorMessage)
            Return False
        End If
        Return True
    End Function 

    Private Sub ApplyThemeToPageAndShell()
        Dim pageRouter As New ViewRouter(Me)
        Dim existingParameters As New SettingsStore
        ' CustomValue must hold a ShellWindow. The shell is re-routed before the page, and both
        ' use the same uppercased, trimmed theme key.
        Dim shell As Window = CType(existingParameters.CustomValue, ShellWindow)
        Dim shellRouter As New ViewRouter(shell)
        shellRouter.Route(existingParameters.Comments.ToUpper().Trim())
        pageRouter.Route(existingParameters.Comments.ToUpper().Trim())
    End Sub

    Private Sub ApplyCurrentTheme()
        Dim pageRouter As New ViewRouter(Me)
        Dim existingParameters As New SettingsStore
        pageRouter.Route(existingParameters.Comments.ToUpper().Trim())
    End Sub

    Private Sub UpdateParametersWithUserSelectionChanges()
        Dim previousTheme As String = ""
        Dim ruleParamaters As New SettingsStore()
        previousTheme = ruleParamaters.Comments

        ' If neither radio is checked, Comments keeps its previous value. Only the previous value
        ' is trimmed before comparing, so a stored value with extra spaces marks the settings as
        ' edited even when the theme is unchanged.
        If radThemeDefault.IsChecked = True Then ruleParamaters.Comments = StringResolver.GetString(29644)
        If radThemeBlackWhite.IsChecked = True Then ruleParamaters.Comments = StringResolver.GetString(29636)
        If Not previousTheme.Trim().Equals(ruleParamaters.Comments) Then _paramatersEdited = True

        ' IsChecked is a nullable Boolean, so an indeterminate state falls to the Else branch.
        If chkRegexValidation.IsChecked Then
            ruleParamaters.DatabaseName = StringResolver.GetString(29683)
        Else 
            ruleParamaters.DatabaseName = StringResolver.GetString(22996)
        End If

        ' The application log size is stored as RetryCount and the repository log size as
        ' TimeoutSeconds.
        ruleParamaters.RetryCount = CInt(txtApplicationMessageLogPageSize.Text.Trim()) 
        ruleParamaters.TimeoutSeconds = CInt(txtRepositoryMessageLogPageSize.Text.Trim()) 
    End Sub

    Private Function SaveParamatersOnline() As Integer
        Dim paramatersOnline As New SourceControlDataAccess(StringResolver.GetString(18610), _onlineServer)
        Dim ruleParamaters As New SettingsStore()
        ' The two integers are turned back into strings because UpdateRepositoryFields takes all
        ' four values as text.
        Return paramatersOnline.UpdateRepositoryFields(ruleParamaters.Comments, ruleParamaters.DatabaseName, CStr(ruleParamaters.RetryCount), CStr(ruleParamaters.TimeoutSeconds))
    End Function 

    Private Sub SetCurrentThemeRadioOption()
        Dim existingParameters As New SettingsStore

        ' The stored value is uppercased and trimmed before comparing, so it matches only when the
        ' resource string has that same form. If neither theme matches, no radio is checked.
        If existingParameters.Comments.ToUpper().Trim().Equals(StringResolver.GetString(29644)) 
            radThemeDefault.IsChecked = True
        End If

        If existingParameters.Comments.ToUpper().Trim().Equals(StringResolver.GetString(29636))
            radThemeBlackWhite.IsChecked = True
        End If

        If existingParameters.DatabaseName.ToUpper().Trim().Equals(StringResolver.GetString(29683)) 
            chkRegexValidation.IsChecked = True
        Else 
            chkRegexValidation.IsChecked = False
        End If

        txtApplicationMessageLogPageSize.Text = existingParameters.RetryCount.ToString().Trim()
        txtRepositoryMessageLogPageSize.Text  = existingParameters.TimeoutSeconds.ToString().Trim()

    End Sub

    Private Sub SetMessageToEmpty()
        lblMessage.Content = ""
    End Sub

    ''' <summary>
    ''' The type is uppercased before matching the error and success keys. Any other type leaves the
    ''' label's colour unchanged and only replaces its text.
    ''' </summary>
    Private Sub DisplayMessage(ByVal type As String, ByVal detail As String)
        Dim messageType As String
        Dim brushConverter As New BrushConverter()
        messageType = type.ToUpper()
        If messageType = StringResolver.GetString(17747)
            lblMessage.Foreground = Brushes.Red
        ElseIf messageType = StringResolver.GetString(17745)
            lblMessage.Foreground = Brushes.DarkBlue
        End If
        lblMessage.Content = detail
    End Sub

       #End Region

End Class
End Namespace
