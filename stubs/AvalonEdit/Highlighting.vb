' Stand-in for AvalonEdit's highlighting types (the real library is not available here): the loader
' reads an .xshd definition file and keeps its name; colouring text is a renderer's job and is not
' rebuilt.
Imports System.Xml

Namespace ICSharpCode.AvalonEdit.Highlighting
Public Interface IHighlightingDefinition
    ReadOnly Property Name As String
End Interface

Public NotInheritable Class HighlightingManager
    Public Shared ReadOnly Property Instance As New HighlightingManager

    Private Sub New()
    End Sub
End Class
End Namespace

Namespace ICSharpCode.AvalonEdit.Highlighting.Xshd
Public NotInheritable Class HighlightingLoader
    Private Sub New()
    End Sub

    ' Reads the whole definition element, so a malformed file throws here, and keeps its name.
    Public Shared Function Load(reader As XmlReader, resolver As HighlightingManager) As IHighlightingDefinition
        reader.MoveToContent()
        If reader.LocalName <> "SyntaxDefinition" Then
            Throw New XmlException("Not a highlighting definition: the root element is " & reader.LocalName & ".")
        End If
        Dim definition As New XshdDefinition(reader.GetAttribute("name"))
        reader.Skip()
        Return definition
    End Function

    Private Class XshdDefinition
        Implements IHighlightingDefinition

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements IHighlightingDefinition.Name
    End Class
End Class
End Namespace
