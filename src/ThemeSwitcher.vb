Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Recolours one window-like root object and a fixed set of named child controls for a light or
''' dark theme. The constructor stores the root, and SetTheme maps a theme name to one of two update
''' routines. Both routines look up the same border and six labels by resource-held names, so each
''' one fully overrides what the other set. The root is held as Object and accessed late-bound, so
''' its Background and FindName members are resolved at run time.
''' </summary>
Class ThemeSwitcher

    Private _CurrentXamlRoot As Object

    ''' <summary>
    ''' Only the reference passed in is kept; reassigning the caller's variable later does not
    ''' change which root is themed.
    ''' </summary>
    Friend Sub New(ByRef result As Object)
        MyBase.New()

        _CurrentXamlRoot = result
    End Sub

    Friend Sub SetTheme(ByVal theme As String)

        ' The input is upper-cased and trimmed before it is compared, so the resource strings must
        ' already be in that form to match; any other name leaves the theme unchanged.
        Select Case theme.ToUpper.Trim

            Case My.Resources.text_light
                Me.UpdateThemeLight()

            Case My.Resources.text_dark
                Me.UpdateThemeDark()

        End Select

    End Sub

    Private Sub UpdateThemeDark()

        Dim grid_control As Border
        Dim label_control As Label
        Dim oBrushConverter As New BrushConverter

        ' Strings from resources are parsed into brushes; one resource colours backgrounds and
        ' another colours foregrounds and the border.
        _CurrentXamlRoot.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)

        ' If a name is missing, FindName returns Nothing and the next property set fails; if the
        ' element is not of the cast type, DirectCast throws.
        grid_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s065), Border)
        grid_control.BorderBrush = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        ' Opacity is set on the brush rather than on the border, so only the border stroke is
        ' dimmed to half.
        grid_control.BorderBrush.Opacity = 0.5

        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s006), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s157), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s018), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s007), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s158), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s155), Label)
        label_control.Background = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s162), Brush)
        label_control.Foreground = DirectCast(oBrushConverter.ConvertFrom(My.Resources.s164), Brush)

    End Sub

    Private Sub UpdateThemeLight()

        Dim grid_control As Border
        Dim label_control As Label
        Dim oBrushConverter As New BrushConverter

        ' Built-in brushes are used here, so the light theme does not depend on any colour
        ' resources.
        _CurrentXamlRoot.Background = Brushes.White

        grid_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s065), Border)
        ' Assigning a new brush also drops the half opacity that the dark theme put on the
        ' previous brush.
        grid_control.BorderBrush = Brushes.Gray

        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s006), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s157), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s018), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s007), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s158), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black
        label_control = DirectCast(_CurrentXamlRoot.FindName(My.Resources.s155), Label)
        label_control.Background = Brushes.White
        label_control.Foreground = Brushes.Black

    End Sub

End Class
