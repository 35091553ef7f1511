' Restyles a window's menu bar, nineteen menu items and a content frame by writing brushes to
' them, choosing one of two fixed palettes from a theme name. The window is held as an untyped
' object, so every element is reached through late-bound CallByName, using member and element
' names that StringResolver returns for integer keys. SetTheme normalizes the name and dispatches
' to ApplyDarkTheme or ApplyLightTheme. Both touch the same elements in the same order, so either
' one overwrites every property the other set, and calls can come in any order.
Imports System.Windows.Controls
Imports System.Windows.Media

Friend Class ThemeSwitcher2
    ''' <summary>
    ''' Untyped reference to the window given to the constructor. Every member access on it is
    ''' late-bound through CallByName, so a missing member or a wrongly named element appears only
    ''' at run time, as an exception thrown from one of the Apply methods.
    ''' </summary>
    Private _window As Object

    ''' <summary>
    ''' The argument is only read and stored, so ByRef has no visible effect here: reassigning the
    ''' caller's variable later does not change _window.
    ''' </summary>
    Friend Sub New(ByRef window As Object)
        _window = window
    End Sub

    ''' <summary>
    ''' Tests the normalized name against key 29644 first and key 29636 second, so at most one
    ''' palette is applied per call.
    ''' </summary>
    Friend Sub SetTheme(ByVal theme As String)
        ' Upper-casing and trimming turn, for example, "  x " into "X", so the input can match
        ' only resolved strings that are already upper-case with no surrounding spaces. A name
        ' matching neither key leaves the window untouched, and a Nothing theme throws
        ' NullReferenceException at ToUpper.
        Dim name As String = theme.ToUpper().Trim()
        If name = StringResolver.GetString(29644) Then
            ApplyDarkTheme()
        ElseIf name = StringResolver.GetString(29636) Then
            ApplyLightTheme()
        End If
    End Sub

    ''' <summary>
    ''' Builds each brush with BrushConverter from a resolved string. Key 45860 serves the
    ''' window-level member and the content frame, 46266 every menu background, and 22215 every menu
    ''' foreground plus the menu border. ConvertFrom parses the string again on every use, so a
    ''' resolved string that is not a valid brush specification throws at the first line that uses
    ''' it.
    ''' </summary>
    Private Sub ApplyDarkTheme()
        Dim contentFrame As Frame
        Dim mainMenu As Menu
        Dim item As MenuItem
        Dim converter As New BrushConverter()

        ' Late-bound property set: the window member named by key 45865 receives the brush. If the
        ' window has no such writable member, CallByName throws and nothing below runs.
        CallByName(_window, StringResolver.GetString(45865), CallType.Set, DirectCast(converter.ConvertFrom(StringResolver.GetString(45860)), Brush))
        ' Every element lookup calls the window member named by key 45935, passing the element's
        ' resolved name as its single argument. DirectCast throws InvalidCastException if the
        ' result has another type. If the lookup returns Nothing, the cast succeeds and the next
        ' property assignment throws NullReferenceException.
        mainMenu = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46441)), Menu)
        mainMenu.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        mainMenu.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        ' The border reuses the foreground key 22215, so the menu's text and border always share
        ' one brush in this palette.
        mainMenu.BorderBrush = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        ' The nineteen MenuItem blocks from here on repeat one pattern with different element
        ' keys, and each gets the same background and foreground as the menu bar. There is no
        ' rollback, so an exception in any block leaves every earlier element already restyled and
        ' every later one unchanged.
        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46574)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46114)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46363)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46258)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46243)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46148)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46340)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46420)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46504)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46345)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46492)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46538)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46098)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46449)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46181)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46187)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46477)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46579)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46122)), MenuItem)
        item.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(46266)), Brush)
        item.Foreground = DirectCast(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        ' The content frame gets the same key 45860 brush as the window-level member set at the
        ' start, so the two areas always match in this palette.
        contentFrame = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46139)), Frame)
        contentFrame.Background = DirectCast(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
    End Sub

    ''' <summary>
    ''' Mirrors ApplyDarkTheme element by element, using the same keys in the same order, but
    ''' assigns predefined Brushes instead of parsing strings, so no brush conversion can fail here.
    ''' The late-bound lookups and casts can still throw exactly as in the other method, with the
    ''' same partial-update effect.
    ''' </summary>
    Private Sub ApplyLightTheme()
        Dim contentFrame As Frame
        Dim mainMenu As Menu
        Dim item As MenuItem
        Dim converter As New BrushConverter()

        ' Same key 45865 member as in the dark palette, set to white here to match the content
        ' frame assigned at the end of this method.
        CallByName(_window, StringResolver.GetString(45865), CallType.Set, Brushes.White)
        mainMenu = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46441)), Menu)
        ' The menu bar and every menu item below get LightGray backgrounds and Black foregrounds,
        ' and the border is Black as well. Every property ApplyDarkTheme writes is written here
        ' too, so switching palettes leaves nothing from the previous one behind.
        mainMenu.Background = Brushes.LightGray
        mainMenu.Foreground = Brushes.Black
        mainMenu.BorderBrush = Brushes.Black

        ' Element keys run in the same sequence as in ApplyDarkTheme. A key added to one method
        ' and not the other would leave that element keeping whichever palette last reached it.
        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46574)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46114)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46363)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46258)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46243)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46148)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46340)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46420)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46504)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46345)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46492)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46538)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46098)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46449)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46181)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46187)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46477)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46579)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        item = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46122)), MenuItem)
        item.Background = Brushes.LightGray
        item.Foreground = Brushes.Black

        ' Runs last, and only if all nineteen item lookups succeeded, since any earlier exception
        ' ends the method before the frame is restyled.
        contentFrame = DirectCast(CallByName(_window, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46139)), Frame)
        contentFrame.Background = Brushes.White
    End Sub
End Class
