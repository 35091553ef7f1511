' Stand-in for the texts of the licensing library's evaluation dialog, which the project does not
' hold; in the form of Resources/AuthenticatedLicenseInstallForm.Designer.vb but with plain texts (no
' resource file). Read by EvaluationDialog and ResourceWrapper.
Namespace Infralution.Licensing.WPF.Resources

    ''' <summary>
    ''' The evaluation dialog's texts. {0} is a number of days; in usageLabel_Text {0} is the days
    ''' in use and {1} the number of uses.
    ''' </summary>
    Public Class EvaluationDialog

        Friend Sub New()
            MyBase.New
        End Sub

        Public Shared ReadOnly Property Window_Title As String = "Evaluation"
        Public Shared ReadOnly Property trialLabel_Text As String = "You are evaluating this program. Days left in the trial: {0}."
        Public Shared ReadOnly Property extendedLabel_Text As String = "The trial has ended. It has been extended; days left: {0}."
        Public Shared ReadOnly Property expiredLabel_Text As String = "The trial has ended. Install a license to go on using this program."
        Public Shared ReadOnly Property usageLabel_Text As String = "Days in use: {0}. Times used: {1}."
        Public Shared ReadOnly Property installButton_Content As String = "Install License..."
        Public Shared ReadOnly Property continueButton_Content As String = "Continue"
        Public Shared ReadOnly Property exitButton_Content As String = "Exit"

    End Class
End Namespace
