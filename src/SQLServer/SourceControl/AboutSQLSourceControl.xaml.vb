' Shows the application's About window. On load it fills in the version from the running assembly
' and hands a normalized settings string to a view router. It then asks the licensing library's
' provider for a license, which sets both the registration label and a settings flag. The close
' and copy buttons show a hand cursor while hovered and do their action on click. The version,
' routing and license steps depend only on the load event, not on any earlier call.
Imports SQLServer.SourceControl

Namespace SQLServer.SourceControl
Partial Public Class AboutWindow

    Private Const LicenseParameters As String = "<AuthenticatedLicenseParameters>  <EncryptedLicenseParameters>    <ProductName>SQL Server Source Control for Developers</ProductName>    <RSAKeyValue>      <Modulus>n3yrnD3Ju9AJonltG4GLhUa6uGJEe9XVmdllEjrX0dVxv7tlnHf0Zc0xDPBd8ECulCx+8iyYzKrLSZMwGAXLi3JCTZ4NADKTPa+YI5XY71Z5pAHz8jZHaqfYzeu/EDGx7uzXaTVC9mEpM0IIWP8Sgzbsah8FYqMlRfJVOzhiD7M=</Modulus>      <Exponent>AQAB</Exponent>    </RSAKeyValue>    <DesignSignature>RxHzCTLITOfu7Y9IgE7OHsWg5SKLYx2rZBnEiGwBYSZlOFJW8UCu3FBIIvhVKnjfz85Hdyvx1ZLtCFNwEKU7v/7/L2Jjwjy3PTaQa+FhoSfAoWd2bVcQtTb3mv/tzC1pzpSvyhRa7d6GXmVx3JAdKjltsKn4hDkGM52DGgTcR3w=</DesignSignature>    <RuntimeSignature>eXhTTeIVkxWZpAZHSNiqzge/JOmAZ7BDhBU29YPQIVVyf/Qszv8a8moxg5znO7UMNd5kmshduhCdSj31I3STvZKr72rsRh6mBmZ3UN+8lPdz4XOwRZIOU3yC1fCMNKVyWKhak2p6TJNXuhPfS51zw0w4QuAMR36p8M8o7O9HTks=</RuntimeSignature>    <KeyStrength>16</KeyStrength>    <ChecksumProductInfo>True</ChecksumProductInfo>    <TextEncoding>Base32</TextEncoding>  </EncryptedLicenseParameters>  <BlockTerminalServices>True</BlockTerminalServices>  <DisableExpiredLicenses>True</DisableExpiredLicenses>  <AuthenticationServerURL>http://license-server.example/Authenticate/</AuthenticationServerURL>  <ServerRSAKeyValue>    <Modulus>111u5u5jfk6jS7R4kJy9+zS9nFHxjSDvfU+MqHfiAbLhUblzWf8A8xXNZA31X688Ayekh8VqjqWiaaT2uEbR8LyFW71JX453zEp+Z3WsfNmTiX9B8Hku9KvpHxbItk6GtBYUkbeAcJPXGovru5t/ovv5lBTe0iSOHneeOmdBdz8=</Modulus>    <Exponent>AQAB</Exponent>  </ServerRSAKeyValue></AuthenticatedLicenseParameters>"

    ''' <summary>
    ''' Encoded license parameters, passed unchanged to the provider in AboutWindow_Loaded; the
    ''' licensing library reads them, not this class.
    ''' </summary>
    Private encryptedLicenseParameters As String = "n>Tjc6d3m@@VU9SQGzB:G\w:>^?ucb^f[4m`ULiWwM[<R^u+c]o:KHo^q/SF7StFqS%Jt#Mn4A]C=2tPsex*Sm<'ku|B!7AH/\oq@[JdBU/I9#'gBL3i|7\iM-tN64In2VC3lK&o`4rHca-u4yhbxSGpYf+gJFm)?:6lv}{>x`9^YP]qx>eE'GT|:gnC}(ddhpA=e\g=mtoauV]CeGnT<P5i8h3MGd9x})tb4{;i]U<D8bF}6hhEh8<]wfFO{>nA-Z?lNa/x`{K9l/~OaO{kBw[4C=2tPscC>&$_GT|<2;/4Of|ZYg92>J/{\[|}I)L/~>&$_Ilx:Kc@v}<\gN$hJ_JN%BmDMhe4f7s<0;5pbI6%C%Gl:&+AE\r,<oU{E`ffzY&<Xn6yT_'-R3[6SdQ9fFqN.Q+XK\cm={-_GT|<5g-f2pJz<X^VJc1)2I]d1<2K:WWcB$3{=dr#O]5Q(N{a^pQm74{$Q1[}oC}5R:I;eU|qA=}sSCPK,mzv1mi{SgM/X\q}i9[ifk!uB53D:cx9.UG4nF/1`JoH\<3bJc}QM^m3b]N{r(Ff%9V^)^4S<s9=6yPerTX\YFa1UW@J\y_tBkhm:c{3i>YF~<:XPY-L>U{iMoD~O8v)}|AbtykVr7t*E+{uXZ@MAX[ksG[P7b}04UUKt~<&$_GT|<cKa=y$l7YMG/SP,8=OJ:Wy)/mKpeL<$hKJL=Gv/.^7i-wQp][NC6/d<kr{eC`y>w\'=\3>e3k#(Of-[f4:?zJON>2[Ep4;^S_b+uF'I))5.in}\r{27CB]Pj`&me6.{ZX/$dJDd1/SAKi#k%%UAvz_M+_io3obB7DT<0S,<1[{;}aATkdLWIAQ%8#E@NfOaEQ%U)FVhi\ys7_ncA?WL}?7:+#{Kvc}q*NB[VoC:&$_GT|:1Ru>&{sn}}7/|y}qMulbU+0I|4O(;CesnAx~oW(m{]S/l>F~o1Xfp$S:Wu_r6@vy^ZucI <4QI}F\~;}{drQoM)@C08zU:I[+G1:#QgBvcTJO[@v<o9net-v+E6VxJr4B2^eOD^MfQcv{qp9Rm_&O?]!_y`O&]q]Ga|+gY3_H(`vuw;x1J!N>XKQe+tAlRo?z,'$~Rqaj>kp{<Tjc6d3m@@VU9SQGzB:c6Lf3Y)W~5R:n!oM-tN64In2VC3lK&o`4rHca-u4yhbxSGpYf+gJFm)?:6lv}{>xW}ROux&SCsI(GQVIN+/8,<P!cbLh~$zRzKtgJP))g'+ZhU5JN20C6>JkG^Vcl{uESV>L1R@I>a`@c+[jdJExxQ{=j{gwmP_k)V3t<Qo8\H;`!M1_LN~~;\w0|Tbf-1tlc}QM^m3bn|W[AG_*kf&xMWl&/zxBEW08$k$OxKfYia=(Llq4a7qFR'n/V494K^kAxmXW&S]PT@h/dg{-uO_V!aS_%+M1KO~Q'NNT|5t&1M\`xm2xSrkMMldn)_^@?.j:3Vt(qcg|mXW/~wl=W*/]Kbw{L:gxrr93'y6y9LTY*6S2OP&}}o{SF%$mq}kJH4]H]Q*se5 8N<r/bk_}S\%.Sl:&%dX)_.>&}}}9b4ipKZId^A\Q(2E'}AJG&$7ypX(/m9+sXvCrqMo1n*((0`K.3|7.)[/<OvxZH<|)YF~<hhq.'Qnh\~$l:&+F\~;}{drQoM=cTm fo/6W^-OePOQW&EmG{G+y%wB~s]G{xG+\-eJL3u}/IWT+/jeTLDa"".KM4_=1%WomTs`/r;K7/\g?p%KtaHhk_=V'x>hV!5/,'$~R{S?nzO"

    ''' <summary>
    ''' InitializeComponent builds the controls declared in the window's markup, such as the labels
    ''' and buttons used below, so it must run before any handler touches them.
    ''' </summary>
    Public Sub New()

        'This call initializes the components in the form
        InitializeComponent()
         
    End Sub

    Private Sub AboutWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded, Me.Loaded
        Dim objVersionInformation As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim license As Infralution.Licensing.WPF.AuthenticatedLicense
        Dim provider As Infralution.Licensing.WPF.AuthenticatedLicenseProvider
        Dim powerUtilitiesPackageValidation As SettingsStore
        ' A new provider is built on every load from the encoded parameters and a fixed identifier
        ' string, so no license state is kept between openings.
        provider = New Infralution.Licensing.WPF.AuthenticatedLicenseProvider(encryptedLicenseParameters, "00000000-0000-0000-0000-000000000000")
        ' This SettingsStore instance is separate from the one in RouteFromSettings, and only this
        ' one receives the UseWindowsAuthentication flag set below.
        powerUtilitiesPackageValidation = New SettingsStore
        ' Routing runs before the license lookup, so the chosen route never depends on the license
        ' result.
        Me.RouteFromSettings()
        lblApplicationVersionNo.Content = objVersionInformation.Major.ToString.Trim + "." + objVersionInformation.Minor.ToString.Trim + "." + objVersionInformation.Build.ToString.Trim
        license = provider.GetLicense()
        ' A Nothing result is treated as having no license, so the flag becomes False and the
        ' label shows a fixed text; any other result sets the flag True.
        If license Is Nothing Then
            powerUtilitiesPackageValidation.UseWindowsAuthentication = False
            lblApplicationRegistrationNotice.Content = "Unlicensed"
        Else
            powerUtilitiesPackageValidation.UseWindowsAuthentication = True
            ' For a licensed copy the label text comes from the string resolver rather than a
            ' literal.
            lblApplicationRegistrationNotice.Content = StringResolver.GetString(29971)
        End If
    End Sub

    ''' <summary>
    ''' The cursor is set on the whole window, not the button, so the matching MouseLeave handler
    ''' must restore the arrow. Setting Handled stops the routed event from travelling further.
    ''' </summary>
    Private Sub btnEmailAddressClipboardCopy_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnEmailAddressClipboardCopy.MouseEnter
        Me.Cursor = System.Windows.Input.Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnEmailAddressClipboardCopy_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnEmailAddressClipboardCopy.MouseLeave
        Me.Cursor = System.Windows.Input.Cursors.Arrow
        e.Handled = True
    End Sub
    
    Private Sub btnEmailAddressClipboardCopy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEmailAddressClipboardCopy.Click
        ' The label's Content is converted to a String and placed on the clipboard, so the copied
        ' text is whatever the label currently shows.
        System.Windows.Clipboard.SetText(lblEmailAddress.Content)
    End Sub

    ''' <summary>
    ''' These hover handlers work the same way as the copy button's: hand cursor on the window on
    ''' enter, arrow on leave.
    ''' </summary>
    Private Sub btnClose_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseEnter
        Me.Cursor = System.Windows.Input.Cursors.Hand
        e.Handled = True
    End Sub

    Private Sub btnClose_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles btnClose.MouseLeave
        Me.Cursor = System.Windows.Input.Cursors.Arrow
        e.Handled = True
    End Sub
    
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the Comments setting from a fresh SettingsStore, upper-cases and trims it, and passes
    ''' it to a ViewRouter built around this window. For example, " abc " becomes "ABC", so routing
    ''' ignores letter case and surrounding spaces.
    ''' </summary>
    Private Sub RouteFromSettings()
        Dim objSQLHash As ViewRouter = New ViewRouter(Me)
        Dim powerUtilitiesPackageValidation As SettingsStore = New SettingsStore
        Dim strSQLHash As String = powerUtilitiesPackageValidation.Comments.ToUpper.Trim()
        objSQLHash.Route(strSQLHash)
    End Sub
   
End Class
End Namespace
