''' <summary>
''' Holds a string Key and a string Value, both initially Nothing.
''' </summary>
Friend Structure NameValuePair
#Region "Properties"
    Public Property Key As String
    Public Property Value As String

#End Region
End Structure
