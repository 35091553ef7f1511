''' <summary>
''' Holds two strings, Primary and Secondary, both initially Nothing.
''' </summary>
Friend Structure TextPair
#Region "Properties"
    Public Property Primary As String
    Public Property Secondary As String

#End Region
End Structure
