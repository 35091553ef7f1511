''' <summary>
''' Stores and reads values by key in the current WPF application's shared Properties dictionary, so
''' any code in the application sees them.
''' </summary>
Friend Class AppStateStore

    Friend Sub New()
    End Sub

    Friend Sub SetProperty(ByVal p_key_ As String, ByVal p_value_ As Object)
        System.Windows.Application.Current.Properties(p_key_) = p_value_
    End Sub

    Friend Function GetProperty(ByVal p_key_ As String) As Object
        Return System.Windows.Application.Current.Properties(p_key_)
    End Function

End Class
