''' <summary>
''' Class for changing between dark and light themes
''' </summary>
Friend Class ThemeApplier4

    ''' <summary>
    ''' Holds the panel as a plain Object, so every member access on it (Background, and the
    ''' CallByName lookups) is resolved at run time; a missing member only fails when a theme is
    ''' applied, not at compile time.
    ''' </summary>
    Dim LeftPanel As Object

    ''' <summary>
    ''' ByRef only affects the call: the field keeps the object reference that was passed, so
    ''' pointing the caller's variable at another panel later does not change which panel this
    ''' instance themes.
    ''' </summary>
    Friend Sub New(ByRef _LeftPanel As Object)
        LeftPanel = _LeftPanel
    End Sub

    ''' <summary>
    ''' Only "DARK" or "LIGHT" does anything, with case and surrounding spaces ignored; any other
    ''' text leaves the panel unchanged, and a Nothing argument throws on ToUpper.
    ''' </summary>
    Friend Sub SetMode(ByVal Selectedtheme As String)
        ' Normalises before matching, so " dark " becomes "DARK" and picks DarkTheme. ToUpper uses
        ' the current culture.
        Select Case Selectedtheme.ToUpper.Trim
            Case "DARK"
                DarkTheme()
            Case "LIGHT"
                LightTheme()
        End Select
    End Sub

    ''' <summary>
    ''' Change the left panel style to dark theme
    ''' </summary>
    Private Sub DarkTheme()
        Dim grp As System.Windows.Controls.GroupBox
        Dim lbl As System.Windows.Controls.Label
        Dim rect As System.Windows.Shapes.Rectangle
        Dim sep As System.Windows.Controls.Separator
        ' BrushConverter turns an ARGB hex string into a new brush for each call. In "#FF464646"
        ' the leading FF is full opacity, so each coloured surface is opaque.
        Dim brushConvert As New System.Windows.Media.BrushConverter
        Dim rdo As System.Windows.Controls.RadioButton

        'leftpanel
        LeftPanel.Background = brushConvert.ConvertFrom("#FF464646")

        ' Each control is fetched the same way: a late-bound property get on the panel, named by
        ' the first resolved string, with the second resolved string as its argument. CType throws
        ' InvalidCastException if the result is not the expected control type. A Nothing result
        ' makes the next property set throw NullReferenceException.
        grp = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47776)), System.Windows.Controls.GroupBox)
        grp.Background = brushConvert.ConvertFrom("#FF464646")
        grp.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")
        grp.BorderBrush = brushConvert.ConvertFrom("#FFEEEEF2")
        ' Sets opacity on the brush that was just converted, which affects only this border. Doing
        ' the same to a shared brush from Brushes would throw, because those brushes are frozen.
        grp.BorderBrush.Opacity = 0.5

        ' The rectangle gets the same gray 1-pixel stroke in both themes, so switching theme
        ' leaves it unchanged.
        rect = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819)), System.Windows.Shapes.Rectangle)
        rect.Stroke = System.Windows.Media.Brushes.Gray
        rect.StrokeThickness = 1

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46391)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        ' Radio buttons only get a new text colour; their backgrounds are left as they are.
        rdo = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47698)), System.Windows.Controls.RadioButton)
        rdo.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        rdo = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46372)), System.Windows.Controls.RadioButton)
        rdo.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47842)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47752)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47819)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        ' The separator is gray in both themes. It is still set here so that both methods touch
        ' the same controls.
        sep = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474)), System.Windows.Controls.Separator)
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458)), System.Windows.Controls.Label)
        lbl.Background = brushConvert.ConvertFrom("#FF464646")
        lbl.Foreground = brushConvert.ConvertFrom("#FFEEEEF2")
    End Sub

    ''' <summary>
    ''' Change the left panel style to light theme
    ''' </summary>
    Private Sub LightTheme()
        ' Mirrors DarkTheme control for control, with the same lookup keys in the same order. A
        ' control added to or removed from one method must be changed in the other too, or
        ' switching themes will leave it styled for the previous theme.
        Dim grp As System.Windows.Controls.GroupBox
        Dim lbl As System.Windows.Controls.Label
        Dim rdo As System.Windows.Controls.RadioButton
        Dim rect As System.Windows.Shapes.Rectangle
        Dim sep As System.Windows.Controls.Separator
        Dim brushConvert As New System.Windows.Media.BrushConverter

        'leftpanel
        LeftPanel.Background = System.Windows.Media.Brushes.White

        ' Frozen predefined brushes are used throughout. That is why no Opacity is set on
        ' BorderBrush here, unlike the dark branch, and the 0.5 border opacity set there is not
        ' carried over.
        grp = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47776)), System.Windows.Controls.GroupBox)
        grp.Background = System.Windows.Media.Brushes.White
        grp.Foreground = System.Windows.Media.Brushes.Black
        grp.BorderBrush = System.Windows.Media.Brushes.Gray

        rect = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819)), System.Windows.Shapes.Rectangle)
        rect.Stroke = System.Windows.Media.Brushes.Gray
        rect.StrokeThickness = 1

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46391)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black

        rdo = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47698)), System.Windows.Controls.RadioButton)
        rdo.Foreground = System.Windows.Media.Brushes.Black

        rdo = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46372)), System.Windows.Controls.RadioButton)
        rdo.Foreground = System.Windows.Media.Brushes.Black

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47842)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47752)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47819)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black

        ' Separator styling is the same as in the dark branch, so switching between themes leaves
        ' it unchanged.
        sep = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474)), System.Windows.Controls.Separator)
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray

        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black

        ' This last label finishes the same set of controls as the dark branch, so switching theme
        ' in either direction overwrites every colour the other branch set.
        lbl = CType(CallByName(LeftPanel, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458)), System.Windows.Controls.Label)
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
    End Sub
End Class
