Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts strings with AES-style Rijndael in CBC mode and returns the ciphertext as
''' Base64. The public pair passes the class constants to shared workers, and each worker derives
''' its key the same way from the passphrase, salt and iteration count. Only output produced under
''' the same constants can be decrypted, so changing any constant makes earlier ciphertext
''' unreadable.
''' </summary>
Class RijndaelCipher

    Private Const hash = "PASSPHRASE_PLACEHOLDER"
    Private Const salt = "SALT_PLACEHOLDER"
    Private Const iterations = 5
    Private Const iv = "IV_PLACEHOLDER16"
    Private Const keySize = 256

    ''' <summary>
    ''' Text is UTF-8 encoded before encryption, so any Unicode string round-trips through Decrypt.
    ''' </summary>
    Public Function Encrypt([string] As String) As String
        Return Encrypt([string], hash, salt, iterations, iv, keySize)
    End Function

    Public Function Decrypt(cipherText As String) As String
        Return Decrypt(cipherText, hash, salt, iterations, iv, keySize)
    End Function

    Private Shared Function Encrypt([string] As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String

        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim stringBytes As Byte()
        stringBytes = Encoding.UTF8.GetBytes([string])

        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim password As New Rfc2898DeriveBytes(passPhrase, _
         saltValueBytes, passwordIterations)

        Dim keyBytes As Byte()
        ' With a keySize of 256, keySize / 8 gives 32 key bytes; the IV's ASCII bytes must equal
        ' the block size, 16 bytes by default, or CreateEncryptor throws.
        keyBytes = password.GetBytes(keySize / 8)

        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform
        encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, _
         encryptor, CryptoStreamMode.Write)

        cryptoStream.Write(stringBytes, 0, stringBytes.Length)

        ' Writes the last padded block; without it the final partial block would be missing from
        ' the output.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte()
        cipherTextBytes = memoryStream.ToArray()

        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As String
        ' Default PKCS7 padding rounds up to whole 16-byte blocks, so a 5-byte input gives 16
        ' cipher bytes and a 24-character Base64 string.
        cipherText = Convert.ToBase64String(cipherTextBytes)
        Return cipherText
    End Function

    Private Shared Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String

        Dim initVectorBytes As Byte()
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes As Byte()
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim cipherTextBytes As Byte()
        ' Input that is not valid Base64 throws here, before any key work is done.
        cipherTextBytes = Convert.FromBase64String(cipherText)

        Dim password As New Rfc2898DeriveBytes(passPhrase, _
         saltValueBytes, passwordIterations)

        Dim keyBytes As Byte()
        keyBytes = password.GetBytes(keySize / 8)

        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform
        decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream, _
         decryptor, CryptoStreamMode.Read)

        Dim plainTextBytes As Byte()
        ' ReDim takes an upper bound, so the buffer holds Length + 1 bytes, which is more than the
        ' unpadded plaintext can ever need.
        ReDim plainTextBytes(cipherTextBytes.Length)
        Dim decryptedByteCount As Integer
        decryptedByteCount = cryptoStream.Read(plainTextBytes, _
         0, plainTextBytes.Length)

        memoryStream.Close()
        cryptoStream.Close()

        Dim plainText As String
        ' Only the count actually read is decoded, which drops the unused tail of the oversized
        ' buffer.
        plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plainText
    End Function

End Class
