''' <summary>
''' Holds an Integer Key, default 0, with Code and Description strings.
''' </summary>
Friend Structure KeyedRecord
#Region "Properties"
    Public Property Key As Integer

    Public Property Code As String

    Public Property Description As String

#End Region

End Structure
