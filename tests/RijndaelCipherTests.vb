''' <summary>
''' Checks the cipher both ways: two different values encrypt to texts unlike the plain text and
''' unlike each other, and each decrypts back exactly, including a password with a space and a
''' non-ASCII letter. It also opens the built program's configuration from the test's base folder
''' and checks that its encrypted mstrRepositoryName setting decrypts to the application database
''' connection string.
''' </summary>
Public Class RijndaelCipherTests

    <Fact>
    Public Sub EncryptThenDecryptGivesEachValueBack()
        Dim cipher As New RijndaelCipher()
        Dim setting As String = "Data Source=ApplicationDatabase.sdf"
        Dim password As String = "p@ss wörd"

        Dim encryptedSetting As String = cipher.Encrypt(setting)
        Dim encryptedPassword As String = cipher.Encrypt(password)

        Assert.NotEqual(setting, encryptedSetting)
        Assert.NotEqual(encryptedSetting, encryptedPassword)
        Assert.Equal(setting, cipher.Decrypt(encryptedSetting))
        Assert.Equal(password, cipher.Decrypt(encryptedPassword))
    End Sub

    <Fact>
    Public Sub TheShippedRepositorySettingDecryptsToTheApplicationDatabase()
        Dim exePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQLServer.SourceControl.exe")
        Dim config As Configuration.Configuration = Configuration.ConfigurationManager.OpenExeConfiguration(exePath)

        Dim setting As String = config.AppSettings.Settings("mstrRepositoryName").Value

        Assert.Equal("Data Source=ApplicationDatabase.sdf", New RijndaelCipher().Decrypt(setting))
    End Sub

End Class
