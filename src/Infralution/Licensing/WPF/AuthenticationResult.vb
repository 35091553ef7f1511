Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Represents the result of authenticating a license
    ''' </summary>
    Public Enum AuthenticationResult
        ''' <summary>
        ''' Succeeded is the first member, so it has value 0 and is what an unassigned
        ''' AuthenticationResult holds; reordering members would change that default and any stored
        ''' numeric values.
        ''' </summary>
        Succeeded

        ''' <summary>
        ''' The license key / identifier is incorrect
        ''' </summary>
        InvalidKey

        ''' <summary>
        ''' The authentication key has been revoked (the number
        ''' of activations has been exceeded on this computer)
        ''' </summary>
        AuthenticationRevoked

        ''' <summary>
        ''' It was detected that this computer has been cloned from a licensed
        ''' computer without a license authentication being performed on cloned
        ''' image
        ''' </summary>
        ClonedComputerDetected

        ''' <summary>
        ''' Maximum number of authentications has been exceeded (or session count would be exceeded)
        ''' </summary>
        MaxAuthenticationsExceeded

        ''' <summary>
        ''' The license has expired
        ''' </summary>
        LicenseExpired
        ApplicationData
    End Enum

End Namespace
