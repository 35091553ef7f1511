Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media

Friend Class ThemeApplier

    ''' <summary>
    ''' Typed as Object, so Background and FindName are resolved at run time; the object must expose
    ''' both, or the first use throws.
    ''' </summary>
    Private _about As Object

    Friend Sub New(ByRef about As Object)
        _about = about
    End Sub

    ''' <summary>
    ''' The name is trimmed and upper-cased before matching, so " dark " selects the dark palette.
    ''' Any other text matches no case and leaves every color unchanged. A Nothing argument throws
    ''' at ToUpper.
    ''' </summary>
    Friend Sub SetTheme(theme As String)

        ' fix elements that don't change too well

        Select Case theme.ToUpper().Trim()

            Case "DARK"
                DarkTheme()
            Case "LIGHT"
                LightTheme()

        End Select

    End Sub

    Private Sub DarkTheme()

        Dim focus As GroupBox
        Dim lbl As Label
        Dim rect As Rectangle
        Dim sepCopyright As Separator
        ' One converter parses every "#RRGGBB" string below into a brush; DirectCast narrows its
        ' Object result to Brush.
        Dim colorConverter As New BrushConverter()

        ' The window body and every label share the same dark background, so the controls blend
        ' into one surface.
        _about.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)

        ' If a name is absent, FindName returns Nothing, and the property set on the next line
        ' throws.
        focus = DirectCast(_about.FindName("FocusGroup"), GroupBox)
        focus.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        focus.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)
        focus.BorderBrush = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)
        ' The border uses the same color as the text, so halving its opacity makes it a softer
        ' line than the text.
        focus.BorderBrush.Opacity = 0.5

        lbl = DirectCast(_about.FindName("Title"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        rect = DirectCast(_about.FindName("Rect1"), Rectangle)
        rect.Stroke = Brushes.Gray
        rect.StrokeThickness = 1

        ' Each label is fetched into the shared lbl variable and recolored before the next lookup
        ' replaces it.
        lbl = DirectCast(_about.FindName("Minigame"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        lbl = DirectCast(_about.FindName("SourceCode1"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        lbl = DirectCast(_about.FindName("Version"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        lbl = DirectCast(_about.FindName("NuGet1"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        sepCopyright = DirectCast(_about.FindName("Copyright"), Separator)
        sepCopyright.Foreground = Brushes.Gray
        sepCopyright.BorderBrush = Brushes.Gray

        lbl = DirectCast(_about.FindName("SpecialThanks"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

        lbl = DirectCast(_about.FindName("SourceCode2"), Label)
        lbl.Background = DirectCast(colorConverter.ConvertFrom("#252529"), Brush)
        lbl.Foreground = DirectCast(colorConverter.ConvertFrom("#CCCCCC"), Brush)

    End Sub

    Private Sub LightTheme()

        Dim focus As GroupBox
        Dim lbl As Label
        Dim rect As Rectangle
        Dim sepCopyright As Separator
        Dim colorConverter As New BrushConverter()

        ' The light palette uses only predefined brushes, so no hex strings are parsed here.
        _about.Background = Brushes.White

        focus = DirectCast(_about.FindName("FocusGroup"), GroupBox)
        focus.Background = Brushes.White
        focus.Foreground = Brushes.Black
        ' The border is plain gray at full opacity.
        focus.BorderBrush = Brushes.Gray

        lbl = DirectCast(_about.FindName("Title"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        rect = DirectCast(_about.FindName("Rect1"), Rectangle)
        rect.Stroke = Brushes.Gray
        rect.StrokeThickness = 1

        lbl = DirectCast(_about.FindName("Minigame"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = DirectCast(_about.FindName("SourceCode1"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = DirectCast(_about.FindName("Version"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = DirectCast(_about.FindName("NuGet1"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        ' The separator colors match the dark branch exactly.
        sepCopyright = DirectCast(_about.FindName("Copyright"), Separator)
        sepCopyright.Foreground = Brushes.Gray
        sepCopyright.BorderBrush = Brushes.Gray

        lbl = DirectCast(_about.FindName("SpecialThanks"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = DirectCast(_about.FindName("SourceCode2"), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

    End Sub

End Class
