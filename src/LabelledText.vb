''' <summary>
''' Holds a Label string and a TEXT string, both initially Nothing.
''' </summary>
Friend Structure LabelledText
#Region "Properties"
    Public Property Label As String
    Public Property TEXT As String

#End Region
End Structure
