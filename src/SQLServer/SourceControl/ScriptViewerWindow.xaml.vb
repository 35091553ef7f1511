' Displays a script string in an AvalonEdit editor that uses a custom highlighting definition, and
' offers copy and close buttons. A caller assigns SCRIPT_TEXT before the window loads. The Loaded
' handler routes a settings value through ViewRouter, loads the highlighting, then puts
' SCRIPT_TEXT into the editor.
Imports ICSharpCode.AvalonEdit.Highlighting
Imports System.Xml
Imports ICSharpCode.AvalonEdit.Indentation
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Input

Namespace SQLServer.SourceControl
Public Class ScriptViewerWindow

#Region "Fields"

    ''' <summary>
    ''' Starts empty, so a window shown without SCRIPT_TEXT set opens with a blank editor.
    ''' </summary>
    Private SCRIPT_TEXT_VALUE As String = ""

#End Region

#Region "Properties"

    Public Property SCRIPT_TEXT As String
        Get
            Return SCRIPT_TEXT_VALUE
        End Get
        Set(value As String)
            SCRIPT_TEXT_VALUE = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' SCRIPT_TEXT is read only here, so anything assigned after Loaded never reaches the editor.
    ''' </summary>
    Private Sub ShowExpandedScript(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        RemoveWhitespaceInString()

        Display_AvalonEditor()
        aeteDatabaseObjectScript.Text = SCRIPT_TEXT

    End Sub

    'MouseEventArgs was abbreviated as MEA
    Private Sub btnCopyToClipboard_MouseEnter(sender As Object, MEA As MouseEventArgs) Handles btnCopyToClipboard.MouseEnter
        Me.Cursor = Cursors.Hand
        ' Marking the event handled stops it routing on to ancestor elements.
        MEA.Handled = True
    End Sub

    'MouseEventArgs was abbreviated as MEA
    Private Sub btnCopyToClipboard_MouseLeave(sender As Object, mea As MouseEventArgs) Handles btnCopyToClipboard.MouseLeave
        Me.Cursor = Cursors.Arrow
        mea.Handled = True
    End Sub

    Private Sub btnCopyToClipboard_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyToClipboard.Click
        ' Copies the editor's current text, including any edits, rather than SCRIPT_TEXT.
        Clipboard.SetDataObject(aeteDatabaseObjectScript.Text)
    End Sub

    'MouseEventArgs was abbreviated as MEA
    Private Sub btnClose_MouseEnter(sender As Object, MEA As MouseEventArgs) Handles btnClose.MouseEnter
        Me.Cursor = Cursors.Hand
        MEA.Handled = True
    End Sub

    'MouseEventArgs was abbreviated as MEA
    Private Sub btnClose_MouseLeave(sender As Object, MEA As MouseEventArgs) Handles btnClose.MouseLeave
        Me.Cursor = Cursors.Arrow
        MEA.Handled = True
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub RemoveWhitespaceInString()
        Dim router As New ViewRouter(Me)
        Dim DB As New SettingsStore
        ' The Comments setting is upper-cased and trimmed before routing, so " yes " arrives as
        ' "YES".
        router.Route(DB.Comments.ToUpper.Trim)
    End Sub

    Private Sub Display_AvalonEditor()
        Dim xmlTextReader As XmlTextReader ' Display SQL with Color syntax in VB.NET 

        ' Load our custom highlighting definition 
        xmlTextReader = New XmlTextReader("anything.xshd")
        ' A DTD in the definition file makes the load throw instead of being processed.
        xmlTextReader.DtdProcessing = DtdProcessing.Prohibit

        ' DESIGN-TIME with XmlReader created from anything.xshd 
        Try
            aeteDatabaseObjectScript.SyntaxHighlighting = ICSharpCode.AvalonEdit.Highlighting.Xshd.HighlightingLoader.Load(xmlTextReader, ICSharpCode.AvalonEdit.Highlighting.HighlightingManager.Instance)
        Finally
            ' Runs even when loading throws, so the file is released before the exception leaves
            ' the Loaded handler.
            xmlTextReader.Close()
        End Try
        aeteDatabaseObjectScript.TextArea.IndentationStrategy = New DefaultIndentationStrategy()

    End Sub

#End Region

End Class
End Namespace
