''' <summary>
''' Writes one message to a new log file, named from the date and time, under the folder stored in
''' SettingsStore.InstanceName.
''' </summary>
Friend Class LogWriter
    Public Sub New()
    End Sub

    Friend Sub WriteLogEntry(ByVal Msg As String)
        Dim FilePath As String = ""
        Dim RsltFName As String = ""
        Dim Setting As New SettingsStore()
        FilePath = Setting.InstanceName
        ' Appends the separator only when the trimmed path does not already end with it; an empty
        ' path makes Substring throw.
        If FilePath.Trim().Substring(FilePath.Trim().Length - 1, 1).Equals(StringResolver.GetString(12097)) = False Then
            FilePath = FilePath & StringResolver.GetString(12097)
        End If
        Dim FN(4) As String
        FN(0) = StringResolver.GetString(86297)
        FN(1) = Date.Now.ToShortDateString.Replace("/", "")
        FN(2) = StringResolver.GetString(86283)
        ' For example, 13:05:07.1234567 yields "1305071234567"; at 10:20:30.5 each "0:" is
        ' dropped, giving "12305".
        FN(3) = Date.Now.TimeOfDay.ToString().Trim().Replace("0:", "").Replace(":", "").Replace(".", "")
        FN(4) = StringResolver.GetString(86294)
        RsltFName = String.Concat(FN)

        ' Any file with the same name is removed first, so the new file holds only Msg.
        If IO.File.Exists(FilePath & RsltFName) = True Then IO.File.Delete(FilePath & RsltFName)

        Dim o As New IO.StreamWriter(FilePath & RsltFName)
        Try
            o.WriteLine(Msg)
        Finally
            o.Close()
        End Try
    End Sub

End Class
