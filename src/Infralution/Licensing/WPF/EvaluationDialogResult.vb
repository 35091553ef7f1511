Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Represents the result of showing the license settings dialog
    ''' </summary>
    Public Enum EvaluationDialogResult

        ''' <summary>
        ''' User wants to exit the application
        ''' </summary>
        [Exit]

        ''' <summary>
        ''' User wants to continue based on the existing status
        ''' </summary>
        [Continue]

        ''' <summary>
        ''' User wants to install a license
        ''' </summary>
        InstallLicense

    End Enum

End Namespace
