''' <summary>
''' Describes one statement parameter; the data-access code copies its name, type, value and size,
''' always with Input direction.
''' </summary>
Class QueryParameter
    Property Tag As String
    Property ParameterName As String
    Property DataType As SqlDbType
    ReadOnly Property Direction As ParameterDirection
        Get
            Return ParameterDirection.Input
        End Get
    End Property
    Property Size As Integer
    Property Value As Object
End Class
