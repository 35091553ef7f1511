' Switches a target element's colors between two palettes chosen by a theme name. The constructor
' stores the target late-bound, and ApplyTheme normalizes the name and hands off to one of two
' private routines. Each routine sets one top-level property on the target by name, then fetches a
' fixed list of child controls through a named member on the target and recolors each one. Both
' routines visit the same controls and properties, so calling one after the other overwrites what
' the first set. Every member and element name comes from StringResolver, so the target must
' expose members with those names at run time.
Imports System.Windows

Friend Class ThemeApplier2
    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it is Object and every CallByName
    ''' against it is resolved at run time.
    ''' </summary>
    Dim target
    ''' <summary>
    ''' ByRef only affects the caller's variable during this call. The field keeps the reference it
    ''' had at construction, so reassigning the caller's variable later does not change the target.
    ''' </summary>
    Sub New(ByRef e)
        target = e
    End Sub
    Friend Sub ApplyTheme(ByVal e As String)
        ' A Nothing argument throws here. Because of the uppercasing and trimming, a case matches
        ' only when its resolved string already equals its own uppercased, trimmed form.
        Dim themeName As String = e.ToUpper.Trim
        ' A name that matches neither case falls through and leaves every color as it was.
        Select Case themeName
            Case StringResolver.GetString(29644)
                ApplyDarkTheme()
                Exit Select
            Case StringResolver.GetString(29636)
                ApplyLightTheme()
                Exit Select
        End Select
    End Sub
    Private Sub ApplyDarkTheme()
        Dim checkBox As Controls.CheckBox
        Dim groupBox As Controls.GroupBox
        Dim label As Controls.Label
        Dim separator As Controls.Separator
        ' Each ConvertFrom call below parses its resolved string again and produces the brush for
        ' that one assignment. The result is typed Object and is converted to Brush implicitly.
        Dim converter As New Media.BrushConverter

        'Background
        CallByName(target, StringResolver.GetString(45865), CallType.Let,
                   CType(converter.ConvertFrom(StringResolver.GetString(45860)), Media.Brush))
        ' CallByName invokes the member named by the first resolved string and passes the second
        ' as its argument. If the result is Nothing, the property sets below throw
        ' NullReferenceException, and a result of another type makes CType throw
        ' InvalidCastException. Every control lookup in both routines follows this pattern.
        groupBox = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                    StringResolver.GetString(46288)), Controls.GroupBox)
        groupBox.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        groupBox.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        'roundings etc.
        groupBox.BorderBrush = converter.ConvertFrom(StringResolver.GetString(22215))
        ' Opacity is set on the brush now held by BorderBrush. That brush comes from its own
        ' ConvertFrom call, not the one assigned to Foreground.
        groupBox.BorderBrush.Opacity = 0.5

        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45317)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        'text color
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        ' The check box only gets a foreground, so both themes leave its background at whatever
        ' value it already has.
        checkBox = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                    StringResolver.GetString(46883)), Controls.CheckBox)
        checkBox.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))

        ' Each remaining label reuses the same two resolved strings for background and foreground,
        ' so all labels share one color pair per theme.
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(46815)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45428)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45329)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(46851)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))

        ' Separators get fixed gray in both themes, so they look the same whichever theme is
        ' applied.
        separator = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                     StringResolver.GetString(45474)), Controls.Separator)
        separator.Foreground = Media.Brushes.Gray
        separator.BorderBrush = Media.Brushes.Gray
        separator = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                     StringResolver.GetString(47046)), Controls.Separator)
        separator.Foreground = Media.Brushes.Gray
        separator.BorderBrush = Media.Brushes.Gray

        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45404)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45458)), Controls.Label)
        label.Background = converter.ConvertFrom(StringResolver.GetString(45860))
        label.Foreground = converter.ConvertFrom(StringResolver.GetString(22215))

    End Sub
    ''' <summary>
    ''' Mirrors ApplyDarkTheme control for control, but uses the shared predefined brushes White,
    ''' Black and Gray instead of parsed ones, and it leaves border opacity alone.
    ''' </summary>
    Private Sub ApplyLightTheme()
        Dim checkBox As Controls.CheckBox
        Dim groupBox As Controls.GroupBox
        Dim label As Controls.Label
        Dim separator As Controls.Separator
        Dim converter As New Media.BrushConverter

        'Background
        CallByName(target, StringResolver.GetString(45865), CallType.Let, Media.Brushes.White)
        groupBox = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                    StringResolver.GetString(46288)), Controls.GroupBox)
        groupBox.Background = Media.Brushes.White
        groupBox.Foreground = Media.Brushes.Black
        'roundings etc.
        groupBox.BorderBrush = Media.Brushes.Gray

        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45317)), Controls.Label)
        label.Background = Media.Brushes.White
        'text color
        label.Foreground = Media.Brushes.Black
        checkBox = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                    StringResolver.GetString(46883)), Controls.CheckBox)
        checkBox.Foreground = Media.Brushes.Black

        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(46815)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45428)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45329)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(46851)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black

        separator = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                     StringResolver.GetString(45474)), Controls.Separator)
        separator.Foreground = Media.Brushes.Gray
        separator.BorderBrush = Media.Brushes.Gray
        separator = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                     StringResolver.GetString(47046)), Controls.Separator)
        separator.Foreground = Media.Brushes.Gray
        separator.BorderBrush = Media.Brushes.Gray

        ' The last two labels are recolored like the others. A control added to only one routine
        ' would keep its old colors when switching to the other theme.
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45404)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black
        label = CType(CallByName(target, StringResolver.GetString(45935), CallType.Get,
                                 StringResolver.GetString(45458)), Controls.Label)
        label.Background = Media.Brushes.White
        label.Foreground = Media.Brushes.Black

    End Sub
End Class
