' Runs a license check when the application starts, before it opens any ordinary window. It asks
' the licensing provider for a license and starts a background authentication check. While there
' is no license, it shows an evaluation dialog that lets the user continue the trial, install a
' license or exit. After the loop it records in the settings store whether a license was found.
' Shutdown mode stays explicit while the dialogs run and is then restored.
Imports System.Windows
Imports Infralution.Licensing.WPF

Namespace SQLServer.SourceControl
Public Class Application
    Inherits System.Windows.Application
    Private Const Key As String = "<AuthenticatedLicenseParameters>  <EncryptedLicenseParameters>    <ProductName>SQL Server Source Control for Developers</ProductName>    <RSAKeyValue>      <Modulus>YOUR_LICENSE_RSA_MODULUS</Modulus>      <Exponent>AQAB</Exponent>    </RSAKeyValue>    <DesignSignature>YOUR_DESIGN_SIGNATURE</DesignSignature>    <RuntimeSignature>YOUR_RUNTIME_SIGNATURE</RuntimeSignature>    <KeyStrength>16</KeyStrength>    <ChecksumProductInfo>True</ChecksumProductInfo>    <TextEncoding>Base32</TextEncoding>  </EncryptedLicenseParameters>  <BlockTerminalServices>True</BlockTerminalServices>  <DisableExpiredLicenses>True</DisableExpiredLicenses>  <AuthenticationServerURL>http://velnovan.com/Authenticate/</AuthenticationServerURL>  <ServerRSAKeyValue>    <Modulus>YOUR_SERVER_RSA_MODULUS</Modulus>    <Exponent>AQAB</Exponent>  </ServerRSAKeyValue></AuthenticatedLicenseParameters>"

    Private _productName As String = "{3A1D7EA1-5587-47CA-95AA-5DBA01BC4092}"

    ''' <summary>
    ''' Built by the field initializer from Key and _productName when the Application object is
    ''' constructed, before Startup fires.
    ''' </summary>
    Private _LicenseProvider As AuthenticatedLicenseProvider = New AuthenticatedLicenseProvider(Key, _productName)

    Private _license As AuthenticatedLicense




    Private Sub App_Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        CheckEvaluation()
    End Sub
    Private Sub CheckEvaluation()
        Dim shuttingdown As Boolean = False
        Const TrialPeriodDays As Integer = 30
        Const ExtendedTrialPeriodDays As Integer = 1
        Dim licenseSettings As New SettingsStore()
        ' Keeps the application from shutting down on its own while the dialogs open and close and
        ' no main window exists yet.
        Me.ShutdownMode = ShutdownMode.OnExplicitShutdown
        _license = _LicenseProvider.GetLicense()
        ' Runs even when GetLicense returned Nothing, so the check is always passed the license as
        ' it stood before the loop.
        _LicenseProvider.StartBackgroundAuthenticationCheck(_license)
        ' The loop ends only through Continue, through Exit, or when InstallLicense leaves a
        ' non-Nothing license. Any other dialog result has no Case, so the dialog is simply shown
        ' again.
        While _license Is Nothing
            ' A new monitor and a new dialog are built on every pass through the loop.
            Dim monitor As New RegistryEvaluationMonitor("SOFTWARE\JALVIBEX\SourceControl")
            Dim dialog As New EvaluationDialog() With {
                .TrialDays = TrialPeriodDays,
                .ExtendedTrialDays = ExtendedTrialPeriodDays
            }
            Select Case dialog.ShowDialog(monitor)
                Case EvaluationDialogResult.Continue
                    Exit While
                Case EvaluationDialogResult.Exit
                    shuttingdown = True
                    If shuttingdown Then
                        Exit While
                    End If
                Case EvaluationDialogResult.InstallLicense
                    ' If the install form returns Nothing, _license stays Nothing and the
                    ' evaluation dialog appears again.
                    Me.InstallLicense()
            End Select
        End While

        ' Only a found or installed license sets this to True; a user who continues the trial gets
        ' False.
        If _license IsNot Nothing Then
            licenseSettings.UseWindowsAuthentication = True
        Else
            licenseSettings.UseWindowsAuthentication = False
        End If

        Me.ShutdownMode = ShutdownMode.OnLastWindowClose

        ' Runs after the shutdown mode is restored, so choosing Exit ends the application
        ' explicitly here.
        If shuttingdown Then
            Application.Current.Shutdown()
        End If
    End Sub

    Private Sub InstallLicense()
        Dim installForm As New AuthenticatedLicenseInstallForm()

        ' Passes the current license, which may be Nothing, and replaces _license with whatever
        ' the form returns.
        _license = installForm.ShowDialog(_LicenseProvider, _license)
    End Sub

    Friend ReadOnly Property ExecutingAssemblyInfo() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            ' Builds a new AssemblyInfo on every read rather than caching one.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
End Namespace
