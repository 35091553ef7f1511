Imports Infralution.Licensing

Namespace Infralution.Licensing.WPF
    ''' <summary>
    ''' Represent the overall status of an authenticated license or trial period 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum AuthenticatedLicenseStatus

        ''' <summary>
        ''' The license has not been validated yet
        ''' </summary>
        Unvalidated

        ''' <summary>
        ''' The computer where the application is running has not yet been
        ''' authenticated.  To authenticate the license a product key is required
        ''' </summary>
        Unauthenticated

        ''' <summary>
        ''' The license / trial period is Valid
        ''' </summary>
        Valid

        ''' <summary>
        ''' The license / trial period has expired
        ''' </summary>
        Expired

        ''' <summary>
        ''' The license has been authenticated on another computer
        ''' </summary>
        InvalidComputer

        ''' <summary>
        ''' The license is valid, but not for use with terminal services 
        ''' </summary>
        ''' <remarks></remarks>
        TerminalServicesNotAllowed

        ''' <summary>
        ''' The license is for a different product
        ''' </summary>
        InvalidProduct

        ''' <summary>
        ''' The license identifier is incorrect (does not identify a license
        ''' for this product)
        ''' </summary>
        InvalidKey

        ''' <summary>
        ''' The validation certificate does not match the license key
        ''' </summary>
        InvalidSignature
    End Enum
End Namespace
