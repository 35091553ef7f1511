' Stand-in for the licensing library's evaluation dialog, which the project does not hold; written
' from its caller (Application.CheckEvaluation). It shows how far the trial has run and offers
' Continue only while the trial or its extension lasts; after that only Install License or Exit.
Imports Texts = Infralution.Licensing.WPF.Resources.EvaluationDialog

Namespace Infralution.Licensing.WPF

    Public Class EvaluationDialog

        Private _result As EvaluationDialogResult = EvaluationDialogResult.Exit
        Private _canContinue As Boolean

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Days of the trial, counted from the first use.
        ''' </summary>
        Public Property TrialDays As Integer

        ''' <summary>
        ''' Days the evaluation may go on after the trial.
        ''' </summary>
        Public Property ExtendedTrialDays As Integer

        ''' <summary>
        ''' Shows the evaluation state that monitor keeps and returns the user's choice; closing
        ''' the window is Exit.
        ''' </summary>
        Public Shadows Function ShowDialog(monitor As RegistryEvaluationMonitor) As EvaluationDialogResult
            If monitor Is Nothing Then Throw New ArgumentNullException("monitor")
            Dim daysInUse As Integer = monitor.DaysInUse
            _canContinue = daysInUse < TrialDays + ExtendedTrialDays
            If daysInUse < TrialDays Then
                Me.messageLabel.Text = String.Format(Texts.trialLabel_Text, TrialDays - daysInUse)
            ElseIf _canContinue Then
                Me.messageLabel.Text = String.Format(Texts.extendedLabel_Text, TrialDays + ExtendedTrialDays - daysInUse)
            Else
                Me.messageLabel.Text = Texts.expiredLabel_Text
            End If
            Me.usageLabel.Text = String.Format(Texts.usageLabel_Text, daysInUse, monitor.UsageCount)
            Me.continueButton.Visibility = If(_canContinue, Visibility.Visible, Visibility.Collapsed)
            MyBase.ShowDialog()
            Return _result
        End Function

        Private Sub installButton_Click(sender As Object, e As RoutedEventArgs)
            _result = EvaluationDialogResult.InstallLicense
            Me.Close()
        End Sub

        Private Sub continueButton_Click(sender As Object, e As RoutedEventArgs)
            If _canContinue Then _result = EvaluationDialogResult.Continue
            Me.Close()
        End Sub

    End Class

End Namespace
