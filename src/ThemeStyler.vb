''' <summary>
''' Applies one of two colour schemes to the host object and five named children, using the same
''' text switch and late-bound lookup as the layout styler. SetTheme picks the scheme from "NO" or
''' "YES". Each private method sets the host background first, then the group box, labels and text
''' blocks in a fixed order. A missing or mistyped child stops the method at that point, and the
''' elements before it stay changed.
''' </summary>
Friend Class ThemeStyler
    Dim uc As Object

    Sub New(ByRef c As Object)
        uc = c
    End Sub

    Friend Sub SetTheme(ByVal i As String)
        ' Matching ignores case and outer spaces; unmatched text leaves the theme as it was.
        Select Case i.ToUpper.Trim
            Case "NO"
                Call NO()
            Case "YES"
                Call YES()
        End Select
    End Sub

    Private Sub NO()
        Dim gb As System.Windows.Controls.GroupBox
        Dim occ As System.Windows.Controls.Label
        Dim cb As System.Windows.Controls.TextBlock
        Dim converter As New System.Windows.Media.BrushConverter

        ''
        ' REQUIREMENTS
        ''
        uc.Background = CType(converter.ConvertFrom("#FFFF"), System.Windows.Media.Brush)

        gb = uc.FindName("gbRequirements")
        gb.Background = converter.ConvertFrom("#FFFF")
        gb.Foreground = converter.ConvertFrom("#FF000000")
        gb.BorderBrush = converter.ConvertFrom("#FF000000")
        ' Opacity is changed only on this converter-made brush; YES skips the step because the
        ' shared Brushes.Gray is frozen.
        gb.BorderBrush.Opacity = 0.5

        occ = uc.FindName("label10")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        occ = uc.FindName("lbRequirements")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        ' These elements are held as TextBlock, which has Background and Foreground but no border,
        ' so only those two brushes are set.
        cb = uc.FindName("cbRequirements")
        cb.Background = converter.ConvertFrom("#FFFF")
        cb.Foreground = converter.ConvertFrom("#FF000000")

        occ = uc.FindName("lbProject")
        occ.Background = converter.ConvertFrom("#FFFF")
        occ.Foreground = converter.ConvertFrom("#FF000000")

        cb = uc.FindName("cbProject")
        cb.Background = converter.ConvertFrom("#FFFF")
        cb.Foreground = converter.ConvertFrom("#FF000000")
    End Sub

    Private Sub YES()
        Dim gb As System.Windows.Controls.GroupBox
        Dim occ As System.Windows.Controls.Label
        Dim cb As System.Windows.Controls.TextBlock
        Dim converter As New System.Windows.Media.BrushConverter

        ''
        ' REQUIREMENTS
        ''
        uc.Background = System.Windows.Media.Brushes.White

        gb = uc.FindName("gbRequirements")
        gb.Background = System.Windows.Media.Brushes.White
        gb.Foreground = System.Windows.Media.Brushes.Black
        gb.BorderBrush = System.Windows.Media.Brushes.Gray

        occ = uc.FindName("label10")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        occ = uc.FindName("lbRequirements")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        cb = uc.FindName("cbRequirements")
        cb.Background = System.Windows.Media.Brushes.White
        cb.Foreground = System.Windows.Media.Brushes.Black

        occ = uc.FindName("lbProject")
        occ.Background = System.Windows.Media.Brushes.White
        occ.Foreground = System.Windows.Media.Brushes.Black

        cb = uc.FindName("cbProject")
        cb.Background = System.Windows.Media.Brushes.White
        cb.Foreground = System.Windows.Media.Brushes.Black
    End Sub
End Class
