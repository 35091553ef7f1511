' Stand-in for AvalonEdit's TextEditor (the real control is not available here): a TextBox that
' shows, edits and copies the script text. It keeps the highlighting definition it is given but
' does not colour the text, and ShowLineNumbers is kept but no margin is drawn.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

<Assembly: System.Windows.Markup.XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")>

Namespace ICSharpCode.AvalonEdit
Public Class TextEditor
    Inherits TextBox

    Public Sub New()
        AcceptsReturn = True
        AcceptsTab = True
        HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    Public ReadOnly Property TextArea As New Editing.TextArea
    Public Property SyntaxHighlighting As Highlighting.IHighlightingDefinition
    Public Property ShowLineNumbers As Boolean

    Public Property WordWrap As Boolean
        Get
            Return TextWrapping = TextWrapping.Wrap
        End Get
        Set(value As Boolean)
            TextWrapping = If(value, TextWrapping.Wrap, TextWrapping.NoWrap)
        End Set
    End Property

    ' Enter starts the new line with the indentation the strategy gives for the current line.
    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso TextArea.IndentationStrategy IsNot Nothing Then
            Dim start As Integer = SelectionStart
            Dim lineStart As Integer = If(start > 0, Text.LastIndexOf(ControlChars.Lf, start - 1) + 1, 0)
            SelectedText = Environment.NewLine & TextArea.IndentationStrategy.IndentLine(Text.Substring(lineStart, start - lineStart))
            CaretIndex = SelectionStart + SelectionLength
            e.Handled = True
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

End Class
End Namespace

Namespace ICSharpCode.AvalonEdit.Editing
Public Class TextArea
    Public Property IndentationStrategy As Indentation.DefaultIndentationStrategy
End Class
End Namespace

Namespace ICSharpCode.AvalonEdit.Indentation
Public Class DefaultIndentationStrategy
    ' A new line takes the leading spaces and tabs of the line before it.
    Public Function IndentLine(previousLine As String) As String
        Return previousLine.Substring(0, previousLine.Length - previousLine.TrimStart(" "c, ControlChars.Tab).Length)
    End Function
End Class
End Namespace
