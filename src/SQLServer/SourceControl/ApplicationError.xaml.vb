' Shows an error page whose message and fix-it instructions come from SettingsStore.LastValue,
' read as a NameValuePair. On load it first hands this page to a ViewRouter with a key taken from
' SettingsStore.Comments, then fills the two text blocks. The copy button puts the instructions on
' the clipboard, the close button ends the application, and hover handlers swap the cursor between
' hand and arrow.
Namespace SQLServer.SourceControl
Partial Public Class ApplicationErrorPage
    Inherits System.Windows.Controls.Page
    Private Sub ApplicationError_Loaded(ByVal e As Object, ByVal o As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim DE As NameValuePair
        Dim store As New SettingsStore()
        DE = Nothing
        Call LoadFixItImage()
        ' CType fails if LastValue is not a NameValuePair, and both Key and Value must be non-null
        ' because each is trimmed.
        DE = CType(store.LastValue, NameValuePair)
        Me.txtbGeneralMessage.Text = DE.Key.Trim()
        Me.txtbFixItInstructions.Text = DE.Value.Trim()

    End Sub
    Private Sub btnCopyToClipboard_MouseEnter(ByVal e As Object, ByVal o As System.Windows.Input.MouseEventArgs) Handles btnCopyToClipboard.MouseEnter
        ' Setting Cursor on the whole page gives the hand cursor while over the button.
        DirectCast(Me, ApplicationErrorPage).Cursor = System.Windows.Input.Cursors.Hand
        o.Handled = True
    End Sub

    Private Sub btnCopyToClipboard_MouseLeave(ByVal e As Object, ByVal o As System.Windows.Input.MouseEventArgs) Handles btnCopyToClipboard.MouseLeave
        DirectCast(Me, ApplicationErrorPage).Cursor = System.Windows.Input.Cursors.Arrow
        o.Handled = True
    End Sub

    Private Sub btnCopyToClipboard_Click(ByVal e As Object, ByVal o As System.Windows.RoutedEventArgs) Handles btnCopyToClipboard.Click

        ' Copies the instructions text as displayed, already trimmed at load.
        System.Windows.Clipboard.SetDataObject(Me.txtbFixItInstructions.Text)

    End Sub
    Private Sub btnExit_MouseEnter(ByVal e As Object, ByVal o As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseEnter
        DirectCast(Me, ApplicationErrorPage).Cursor = System.Windows.Input.Cursors.Hand
        o.Handled = True
    End Sub

    Private Sub btnExit_MouseLeave(ByVal e As Object, ByVal o As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseLeave
        DirectCast(Me, ApplicationErrorPage).Cursor = System.Windows.Input.Cursors.Arrow
        o.Handled = True
    End Sub

    Private Sub btnExit_Click(ByVal e As Object, ByVal o As System.Windows.RoutedEventArgs) Handles btnClose.Click
        ' Shuts down the whole application, not just this page.
        System.Windows.Application.Current.Shutdown()
    End Sub
    Private Sub LoadFixItImage()

        Dim router As New ViewRouter(DirectCast(Me, System.Windows.Controls.Page))
        Dim store As New SettingsStore()
        ' The key passed to Route is upper-cased and stripped of outer spaces.
        router.Route(store.Comments.ToUpper().Trim())

    End Sub
End Class
End Namespace
