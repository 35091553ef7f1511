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

End Class
