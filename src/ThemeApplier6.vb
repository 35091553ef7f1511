' Recolours a fixed set of named controls on a late-bound WPF element for one of two themes.
' ApplyTheme normalises the theme name and calls either SetYellowprops or SetWhiteprops. Each of
' these sets the host element's Background, then looks up a group box, five labels and a separator
' by name with FindName and assigns their brushes. mObj is the only state and is read on every
' call.
Imports System.Windows.Controls
Imports System.Windows.Media

Friend Class ThemeApplier6
    ''' <summary>
    ''' Held as Object, so Background and FindName are resolved at run time; an object that lacks
    ''' them fails only when a theme is applied.
    ''' </summary>
    Private mObj As Object

    Friend Sub New(ByRef argObj As Object)
        mObj = argObj
    End Sub

    Friend Sub ApplyTheme(propertyvalue As String)
        ' The value is trimmed and upper-cased first, so " yellow " matches YELLOW. Any other
        ' value leaves every control unchanged, and a Nothing value throws.
        Select Case propertyvalue.ToUpper.Trim
            Case "YELLOW"
                SetYellowprops()
            Case "WHITE"
                SetWhiteprops()
        End Select
    End Sub

    Private Sub SetYellowprops()
        Dim grp As GroupBox
        Dim lbl As Label
        Dim sep As Separator
        Dim converter As New BrushConverter

        ' Each ConvertFrom call builds a separate brush, so changing one control's brush cannot
        ' affect another control.
        mObj.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)

        ' When FindName finds no element with this name it returns Nothing, and the next property
        ' assignment throws, leaving the controls set before it already recoloured.
        grp = CType(mObj.FindName("GroupBox_Report"), GroupBox)
        grp.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        grp.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)
        grp.BorderBrush = CType(converter.ConvertFrom("#FF000000"), Brush)
        ' This changes only the border brush just created for this group box; the white theme uses
        ' the shared Brushes.Gray and sets no opacity.
        grp.BorderBrush.Opacity = 0.5

        lbl = CType(mObj.FindName("Label_currentbranchname"), Label)
        lbl.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        lbl.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)

        lbl = CType(mObj.FindName("Label_LabelforTBOutput"), Label)
        lbl.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        lbl.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)

        lbl = CType(mObj.FindName("Label_GetObjectList"), Label)
        lbl.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        lbl.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)

        sep = CType(mObj.FindName("SeparatorReadOnlyWarning"), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(mObj.FindName("Label_GetPassVerificationStatus"), Label)
        lbl.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        lbl.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)

        lbl = CType(mObj.FindName("Label_Connected"), Label)
        lbl.Background = CType(converter.ConvertFrom("#FFFCFDEF"), Brush)
        lbl.Foreground = CType(converter.ConvertFrom("#FF000000"), Brush)
    End Sub

    Private Sub SetWhiteprops()
        Dim grp As GroupBox
        Dim lbl As Label
        Dim sep As Separator

        ' Uses the predefined shared Brushes instead of brushes converted from strings.
        mObj.Background = Brushes.White

        grp = CType(mObj.FindName("GroupBox_Report"), GroupBox)
        grp.Background = Brushes.White
        grp.Foreground = Brushes.Black
        grp.BorderBrush = Brushes.Gray

        lbl = CType(mObj.FindName("Label_LabelforTBOutput"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(mObj.FindName("Label_currentbranchname"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(mObj.FindName("Label_GetObjectList"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        sep = CType(mObj.FindName("SeparatorReadOnlyWarning"), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(mObj.FindName("Label_GetPassVerificationStatus"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(mObj.FindName("Label_Connected"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black
    End Sub

End Class
