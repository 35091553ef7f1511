Imports System.Windows.Controls
Imports System.Windows.Media

Friend Class ThemeApplier3

    ''' <summary>
    ''' Late-bound window reference: every element lookup and the property set through CallByName
    ''' are resolved at run time, so a missing member only fails when a theme is applied.
    ''' </summary>
    Private Main As Object

    'Theme Changer Main
    Friend Sub New(ByRef mainWindow As Object)

        ' Stores the reference that was passed in, and both themes read it on each call instead of
        ' caching the elements.
        Me.Main = mainWindow
    End Sub

    ''' <summary>
    ''' Picks one of two palettes by name, and any other value leaves every element unchanged.
    ''' </summary>
    Friend Sub SetTheme(theme As String)

        ' The input is upper-cased and trimmed before the case-sensitive comparison, so the
        ' resolved names must match in that form, and a Nothing theme throws here.
        Select Case theme.ToUpper.Trim 'Themes
            Case StringResolver.GetString(29644)
                DarkTheme()
            Case StringResolver.GetString(29636)
                LightTheme()
        End Select
    End Sub

    ''' <summary>
    ''' Applies colours parsed from resolved strings to elements found by name. If no element
    ''' carries a name, CType gives Nothing and the following assignment throws, and an element of
    ''' another type throws on the cast.
    ''' </summary>
    Private Sub DarkTheme()

        ' Each ConvertFrom call returns a new brush, so no two elements share one instance.
        Dim converter As New BrushConverter()
        Dim foreColor As CheckBox
        Dim grp As GroupBox
        Dim lbl As Label
        Dim sep As Separator

        ' Sets a window property, named by a resolved string, to the same background colour that
        ' the panels below use.
        CallByName(Main, StringResolver.GetString(45865), CallType.Set, CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush))

        grp = CType(Main.findName(StringResolver.GetString(46319)), GroupBox)
        grp.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        grp.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        grp.BorderBrush = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        ' Works because the converted brush is unfrozen and belongs to this group box alone, so
        ' only its border is dimmed.
        grp.BorderBrush.Opacity = 0.5

        lbl = CType(Main.findName(StringResolver.GetString(45317)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(Main.findName(StringResolver.GetString(46815)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(Main.findName(StringResolver.GetString(45428)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(Main.findName(StringResolver.GetString(45329)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        foreColor = CType(Main.findName(StringResolver.GetString(46211)), CheckBox)
        foreColor.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        ' Separators get the same grey in both themes.
        sep = CType(Main.findName(StringResolver.GetString(45474)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        ' This label takes its own foreground colour, and the light theme reuses it, so the label
        ' reads the same in both themes.
        lbl = CType(Main.findName(StringResolver.GetString(46332)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(46219)), Brush)

        sep = CType(Main.findName(StringResolver.GetString(47046)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(Main.findName(StringResolver.GetString(45404)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(Main.findName(StringResolver.GetString(45458)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
    End Sub

    ''' <summary>
    ''' Mirrors the dark theme element for element, mostly with shared frozen system brushes instead
    ''' of parsed ones.
    ''' </summary>
    Private Sub LightTheme()

        Dim converter As New BrushConverter()
        Dim foreColor As CheckBox
        Dim grp As GroupBox
        Dim lbl As Label
        Dim sep As Separator

        CallByName(Main, StringResolver.GetString(45865), CallType.Set, Brushes.White)

        grp = CType(Main.findName(StringResolver.GetString(46319)), GroupBox)
        grp.Background = Brushes.White
        grp.Foreground = Brushes.Black
        ' The frozen grey replaces the half-opacity brush, so no dimming carries over from the
        ' dark theme, and setting Opacity on this shared brush would throw.
        grp.BorderBrush = Brushes.Gray

        lbl = CType(Main.findName(StringResolver.GetString(45317)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(Main.findName(StringResolver.GetString(46815)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(Main.findName(StringResolver.GetString(45428)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(Main.findName(StringResolver.GetString(45329)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        foreColor = CType(Main.findName(StringResolver.GetString(46211)), CheckBox)
        foreColor.Foreground = Brushes.Black

        sep = CType(Main.findName(StringResolver.GetString(45474)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(Main.findName(StringResolver.GetString(46332)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(46219)), Brush)

        sep = CType(Main.findName(StringResolver.GetString(47046)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(Main.findName(StringResolver.GetString(45404)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(Main.findName(StringResolver.GetString(45458)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black
    End Sub
End Class
