''' <summary>
''' One batch statement with its parameters; RowsAffected is filled in after it runs.
''' </summary>
Class CommandRequest
    Property Index As Integer = 0
    Property RowsAffected As Integer = 0
    Property IsActive As Boolean = False
    Property CommandText As String
    Property Parameters As ArrayList

End Class
