' Applies either a resolved-colour scheme or a fixed white, black and gray scheme to a set of
' controls fetched by key from a late-bound manager object. ApplyTheme normalises the theme name
' and dispatches to one of two templates. Both templates fetch the same group box, rectangle, two
' separators and seven labels in the same order and overwrite the same properties, so switching
' themes replaces the previous colours. The manager is reached only through CallByName, and each
' fetched object is cast to the control type the template expects.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Friend Class ControlStyler

    ''' <summary>
    ''' Held as Object so the manager's members are bound late; it must expose the brush property
    ''' and the keyed lookup that both templates call.
    ''' </summary>
    Private GLManager As Object

    Friend Sub New(ByRef obj As Object)

        GLManager = obj

    End Sub

    ''' <summary>
    ''' A Nothing type throws because ToUpper is called on it directly; an unmatched name leaves
    ''' every control as it was.
    ''' </summary>
    Friend Sub ApplyTheme(ByVal type As String)

        Dim mType As String = type.ToUpper.Trim

        ' The normalised input is compared exactly with resolved strings, so a resolved string
        ' holding lower-case letters or outer spaces could never match.
        Select Case mType

            Case StringResolver.GetString(29644)

                SetFileTemplate()

            Case StringResolver.GetString(29636)

                SetFormTemplate()

        End Select

    End Sub

    Private Sub SetFileTemplate()

        Dim box As GroupBox
        Dim lbl As Label
        Dim rect As Rectangle
        Dim sep As Separator
        Dim converter As New BrushConverter

        ' Two resolved colour strings drive this theme: the one passed for the manager brush also
        ' fills every background below, and the other colours all text and the group box border.
        CallByName(GLManager, StringResolver.GetString(45865), CallType.Set, CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush))

        ' If a lookup returns Nothing or the wrong control type, the cast or the property set
        ' throws, and the controls styled before it keep their new colours.
        box = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46930)), GroupBox)
        box.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        box.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        box.BorderBrush = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        ' Opacity is set on the brush converted just above, so the border draws at half opacity;
        ' the form template replaces this brush rather than resetting the value.
        box.BorderBrush.Opacity = 0.5

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45317)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        rect = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819)), Rectangle)
        ' The rectangle and both separators get the same gray in both templates, so their look
        ' does not change with the theme.
        rect.Stroke = Brushes.Gray
        rect.StrokeThickness = 1

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47073)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        sep = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        ' The remaining labels take the same background and text colours as the first two.
        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46969)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46950)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46976)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        sep = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47008)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458)), Label)
        lbl.Background = CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush)
        lbl.Foreground = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)

    End Sub

    ''' <summary>
    ''' This template uses white backgrounds, black text and gray borders, applied to the same keys
    ''' in the same order as SetFileTemplate.
    ''' </summary>
    Private Sub SetFormTemplate()

        Dim box As GroupBox
        Dim lbl As Label
        Dim rect As Rectangle
        Dim sep As Separator
        Dim converter As New BrushConverter

        CallByName(GLManager, StringResolver.GetString(45865), CallType.Set, Brushes.White)

        box = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46930)), GroupBox)
        box.Background = Brushes.White
        box.Foreground = Brushes.Black
        ' No opacity is set here; Brushes.Gray is a frozen shared brush, so changing its Opacity
        ' would throw.
        box.BorderBrush = Brushes.Gray

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45317)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        rect = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46819)), Rectangle)
        rect.Stroke = Brushes.Gray
        rect.StrokeThickness = 1

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47073)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        sep = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45474)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46969)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46950)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(46976)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        sep = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(47008)), Separator)
        sep.Foreground = Brushes.Gray
        sep.BorderBrush = Brushes.Gray

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45404)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

        lbl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45458)), Label)
        lbl.Background = Brushes.White
        lbl.Foreground = Brushes.Black

    End Sub

End Class
