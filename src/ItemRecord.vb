''' <summary>
''' A mutable class holding an Index, Length and Label; the constructor sets nothing.
''' </summary>
Friend Class ItemRecord

    Public Sub New()

    End Sub

#Region "Properties"
    Public Property Index As Integer

    Public Property Length As Integer

    Public Property Label As String

#End Region

End Class
