''' <summary>
''' Restyles a fixed set of named elements on a host object, choosing one of two colour schemes from
''' a text switch. The constructor keeps the host, and SetLayout sends "NO" or "YES" to a private
''' method that sets the host's background and then looks up each child by name and assigns its
''' brushes. Members are reached by late binding on Object, so a missing name or a child of another
''' type fails only at run time, partway through, leaving earlier elements already restyled. The NO
''' scheme builds brushes from colour strings through a BrushConverter, while the YES scheme uses
''' the shared named brushes.
''' </summary>
Friend Class LayoutStyler
    Dim uc As Object

    ''' <summary>
    ''' The host must expose Background and FindName; nothing is checked here, so a wrong object
    ''' fails only when SetLayout runs.
    ''' </summary>
    Sub New(ByRef c As Object)
        uc = c
    End Sub

    Friend Sub SetLayout(ByVal i As String)
        ' Case and surrounding spaces are ignored, so " yes " selects YES; any other text, empty
        ' included, changes nothing, and Nothing throws on ToUpper.
        Select Case i.ToUpper.Trim
            Case "NO"
                Call NO()
            Case "YES"
                Call YES()
        End Select
    End Sub

    Private Sub NO()
        Dim chk As System.Windows.Controls.CheckBox
        Dim gb As System.Windows.Controls.GroupBox
        Dim occ As System.Windows.Controls.Label
        Dim sb As System.Windows.Controls.Separator
        Dim converter As New System.Windows.Media.BrushConverter

        uc.Background = CType(converter.ConvertFrom("#FFFF"), System.Windows.Media.Brush)

        ' A name FindName cannot resolve yields Nothing, and the next property assignment then
        ' throws; a child of another type fails the conversion to the typed local.
        gb = uc.FindName("GroupBox1")
        gb.Background = converter.ConvertFrom("#FFFF")
        gb.Foreground = converter.ConvertFrom("#FF000000")
        gb.BorderBrush = converter.ConvertFrom("#FF000000")
        ' Sets Opacity on the border brush the converter just built, so the border draws at half
        ' strength.
        gb.BorderBrush.Opacity = 0.5

        occ = uc.FindName("label3")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        chk = uc.FindName("ComboBox1")
        chk.Foreground = converter.ConvertFrom("#FF000000")

        chk = uc.FindName("ComboBox2")
        chk.Foreground = converter.ConvertFrom("#FF000000")

        occ = uc.FindName("label6")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        sb = uc.FindName("Sep")
        sb.Foreground = System.Windows.Media.Brushes.Gray
        sb.BorderBrush = System.Windows.Media.Brushes.Gray

        occ = uc.FindName("label9")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        occ = uc.FindName("label7")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")
    End Sub

    Private Sub YES()
        Dim gb As System.Windows.Controls.GroupBox
        Dim occ As System.Windows.Controls.Label
        Dim sb As System.Windows.Controls.Separator
        Dim converter As New System.Windows.Media.BrushConverter
        Dim chk As System.Windows.Controls.CheckBox

        uc.Background = System.Windows.Media.Brushes.White

        gb = uc.FindName("GroupBox1")
        gb.Background = System.Windows.Media.Brushes.White
        gb.Foreground = System.Windows.Media.Brushes.Black
        ' There is no opacity step here because Brushes.Gray is a frozen shared brush, and setting
        ' its Opacity would throw.
        gb.BorderBrush = System.Windows.Media.Brushes.Gray

        occ = uc.FindName("label3")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        chk = uc.FindName("ComboBox1")
        chk.Foreground = System.Windows.Media.Brushes.Black

        chk = uc.FindName("ComboBox2")
        chk.Foreground = System.Windows.Media.Brushes.Black

        occ = uc.FindName("label6")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        sb = uc.FindName("Sep")
        sb.Foreground = System.Windows.Media.Brushes.Gray
        sb.BorderBrush = System.Windows.Media.Brushes.Gray

        occ = uc.FindName("label9")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        occ = uc.FindName("label7")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black
    End Sub
End Class
