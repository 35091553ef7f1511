Imports System.IO
Imports System.Reflection.Metadata
Imports System.Reflection.PortableExecutable
Imports Infralution.Licensing.WPF

Public Class LicensingTests

    ''' <summary>
    ''' The licence parameters ShellWindow holds, read from the built program's metadata (the
    ''' window's type itself needs WPF, which Mono lacks).
    ''' </summary>
    Private Shared Function ShellWindowParameters() As String
        ' Reads the field's constant straight from the metadata of the assembly that holds
        ' RijndaelCipher, so ShellWindow's type is never loaded.
        Using stream As FileStream = File.OpenRead(GetType(RijndaelCipher).Assembly.Location), pe As New PEReader(stream)
            Dim metadata As MetadataReader = pe.GetMetadataReader()
            For Each handle As FieldDefinitionHandle In metadata.FieldDefinitions
                Dim field As FieldDefinition = metadata.GetFieldDefinition(handle)
                If metadata.GetString(field.Name) = "mstrLicenseExtract" AndAlso metadata.GetString(metadata.GetTypeDefinition(field.GetDeclaringType()).Name) = "ShellWindow" Then
                    ' A string constant's blob is stored as UTF-16, so reading the whole blob
                    ' length gives the full value. If no field matches, the function falls through
                    ' and returns Nothing.
                    Dim value As BlobReader = metadata.GetBlobReader(metadata.GetConstant(field.GetDefaultValue()).Value)
                    Return value.ReadUTF16(value.Length)
                End If
            Next
        End Using
        Return Nothing
    End Function

    <Fact>
    Public Sub WithoutAnInstalledLicenceAMadeUpKeyIsRefusedAndNothingIsInstalled()
        ' The unique temp folder is never created, so the licence file starts absent. The
        ' File.Exists check at the end then shows that the refused install wrote nothing.
        Dim licenseFile As String = Path.Combine(Path.GetTempPath(), "sctests-" & Guid.NewGuid().ToString("N"), "license.lic")
        Dim provider As New AuthenticatedLicenseProvider(ShellWindowParameters(), licenseFile)
        Assert.False(String.IsNullOrEmpty(provider.Parameters.ProductName))
        Assert.Null(provider.GetLicense())

        Const madeUpKey As String = "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z2345-67ABC-DEFGH"
        Assert.Null(provider.ValidateLicenseKey(madeUpKey))
        ' ThrowsAny passes for ArgumentException or any type derived from it.
        Assert.ThrowsAny(Of ArgumentException)(Sub() provider.InstallLicense(New EncryptedLicense(madeUpKey, 1, "")))
        Assert.False(File.Exists(licenseFile))
        Assert.Null(provider.GetLicense())
    End Sub

    <Fact>
    Public Sub ALicenceSignatureFailsOnceASignedFieldChanges()
        Dim parameters As New AuthenticatedLicenseParameters()
        Dim license As New AuthenticatedLicense("Product", "KEY", "COMPUTER-1", Nothing)
        ' Signing and verifying use the same default parameters. Changing ComputerID afterwards
        ' must make verification fail, which shows that field is covered by the signature.
        license.Sign(parameters)
        Assert.True(license.VerifySignature(parameters))

        license.ComputerID = "COMPUTER-2"
        Assert.False(license.VerifySignature(parameters))
    End Sub

End Class
