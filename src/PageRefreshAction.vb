''' <summary>
''' Recolors a fixed set of WPF controls that belong to a late-bound view object, using one of two
''' colour schemes chosen by a text key. The constructor stores the view. ApplyTheme normalizes the
''' key and hands off to one of two private routines. Each routine first sets one brush property on
''' the view itself, then fetches named controls one at a time through CallByName and assigns their
''' brushes. Both routines visit the same controls in the same order, so a control added to or
''' removed from one must also be changed in the other.
''' </summary>
Class PageRefreshAction
    ''' <summary>
    ''' Untyped, so every member access on it is late-bound: a wrong member name or control name
    ''' fails only at run time, not at compile time.
    ''' </summary>
    Private view
    ''' <summary>
    ''' The field copies the reference as it is at construction, so later reassigning the caller's
    ''' variable does not change what this object recolors.
    ''' </summary>
    Friend Sub New(ByRef e)
        view = e
    End Sub
    ''' <summary>
    ''' The key is upper-cased and trimmed before it is compared. A key that matches neither case
    ''' does nothing, leaving the current colours as they are. A null key throws on ToUpper.
    ''' </summary>
    Friend Sub ApplyTheme(ByVal e As String)
        Select Case e.ToUpper.Trim
            ' The comparison values are resolved at call time and compared exactly as returned, so
            ' a match needs them to be upper-case and untrimmed-safe themselves. If both resolved
            ' to the same text, the first case would win.
            Case StringResolver.GetString(29644)
                ApplyCustomTheme()
            Case StringResolver.GetString(29636)
                ApplyLightTheme()
        End Select
    End Sub
    Private Sub ApplyCustomTheme()
        ' The converter turns resolved colour strings into brushes, and ConvertFrom throws if a
        ' string is not a colour it can parse. The light routine avoids this by using fixed
        ' framework brushes.
        Dim converter As New System.Windows.Media.BrushConverter
        Dim lbl As System.Windows.Controls.Label
        Dim rect As System.Windows.Shapes.Rectangle
        Dim sep As System.Windows.Controls.Separator
        Dim grp As System.Windows.Controls.GroupBox
        ' Late-bound property set on the view. The brush comes from the same resolved string later
        ' used for every background here, so the view and its controls share one background
        ' colour.
        CallByName(view, StringResolver.GetString(45865), CallType.Let, CType(converter.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush))
        ' A Get call with one argument: it invokes the resolved member on the view, passing the
        ' resolved control name, and assigns the result to a typed variable. A result of the wrong
        ' type throws InvalidCastException. A Nothing result makes the next line throw
        ' NullReferenceException.
        grp = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46635))
        grp.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        grp.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        grp.BorderBrush = converter.ConvertFrom(StringResolver.GetString(22215))
        ' Makes this border half-transparent, so it shows more faintly than the text colour it was
        ' parsed from. The light routine has no matching step, so its border stays fully opaque.
        grp.BorderBrush.Opacity = 0.5
        rect = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819))
        ' The rectangle gets the same gray one-unit stroke in both routines, so switching themes
        ' never changes it.
        rect.Stroke = System.Windows.Media.Brushes.Gray
        rect.StrokeThickness = 1
        ' From here the routine repeats the same fetch-then-paint pair for each label. Each label
        ' gets the scheme's background and text colour, and each ConvertFrom call parses the
        ' string again.
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45317))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46815))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45428))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46764))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45329))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        ' Separators are painted gray in both routines. Their look does not depend on the chosen
        ' theme.
        sep = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474))
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47088))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46749))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47059))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46663))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46695))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46604))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46777))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        ' This second separator gets the same fixed gray as the first.
        sep = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47046))
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray
        ' The last two labels follow the same pattern. A failed fetch or cast anywhere above stops
        ' the routine, so controls after that point keep their old colours.
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458))
        lbl.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        lbl.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
    End Sub
    Private Sub ApplyLightTheme()
        Dim converter As New System.Windows.Media.BrushConverter
        Dim lbl As System.Windows.Controls.Label
        Dim rect As System.Windows.Shapes.Rectangle
        Dim sep As System.Windows.Controls.Separator
        Dim grp As System.Windows.Controls.GroupBox
        ' The light scheme assigns shared framework brushes directly instead of parsing strings,
        ' so no colour lookup can fail here.
        CallByName(view, StringResolver.GetString(45865), CallType.Let, System.Windows.Media.Brushes.White)
        ' Fetches the same group control as the custom routine. It gets a white background, black
        ' text and a gray border at full opacity.
        grp = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46635))
        grp.Background = System.Windows.Media.Brushes.White
        grp.Foreground = System.Windows.Media.Brushes.Black
        grp.BorderBrush = System.Windows.Media.Brushes.Gray
        ' The rectangle is treated exactly as in the custom routine.
        rect = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819))
        rect.Stroke = System.Windows.Media.Brushes.Gray
        rect.StrokeThickness = 1
        ' Labels are visited in the same order as in the custom routine and set to white
        ' background and black text.
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45317))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46815))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45428))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46764))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45329))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        ' The separator stays gray, matching the custom routine.
        sep = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474))
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47088))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46749))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47059))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46663))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46695))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46604))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46777))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        ' The second separator is also gray in both themes.
        sep = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47046))
        sep.Foreground = System.Windows.Media.Brushes.Gray
        sep.BorderBrush = System.Windows.Media.Brushes.Gray
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
        ' This is the final control. It must stay in step with the last entry of the custom
        ' routine, or switching themes leaves it in the other scheme's colours.
        lbl = CallByName(view, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458))
        lbl.Background = System.Windows.Media.Brushes.White
        lbl.Foreground = System.Windows.Media.Brushes.Black
    End Sub
End Class
