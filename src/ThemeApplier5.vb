' Recolors a fixed set of WPF controls on a late-bound object to one of two themes chosen by a
' text key. The constructor stores the object, ApplyTheme normalizes the key and picks a branch,
' and each branch sets a property on the object and then looks up controls one by one. Each lookup
' calls a method, named by a resolved string, on the object and casts the result to a Label,
' GroupBox, CheckBox or Separator. Both branches walk the same lookup keys in the same order, so a
' control added to one should also be added to the other.
Imports System.Windows.Controls

Class ThemeApplier5
    ''' <summary>
    ''' Late-bound target shared by both theme branches; every CallByName in this class goes through
    ''' it, so it must be set before ApplyTheme runs.
    ''' </summary>
    Dim e As Object
    ''' <summary>
    ''' ByRef only affects the caller's variable, and this constructor never reassigns it, so it
    ''' simply keeps the passed reference.
    ''' </summary>
    Friend Sub New(ByRef e As Object)
        Me.e = e
    End Sub
    ''' <summary>
    ''' The parameter e hides the field e inside this method, so here e is the theme key and not the
    ''' target object.
    ''' </summary>
    Friend Sub ApplyTheme(e As String)
        ' Uppercasing and trimming make the match ignore case and outer spaces: "  ab " becomes
        ' "AB". A Nothing key throws a NullReferenceException here.
        Dim o = e.ToUpper().Trim()
        ' The resolved strings are compared exactly as returned under the file's Option Compare
        ' setting, so a key can only match if its resolved value is already uppercase and trimmed.
        Select Case o
            Case StringResolver.GetString(29644)
                ApplyDarkTheme()
            Case StringResolver.GetString(29636)
                ApplyLightTheme()
            ' Unmatched keys change nothing, leaving whatever colors were last applied.
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Most colors here come from BrushConverter parsing resolved strings. Each ConvertFrom call
    ''' builds its brush on the spot rather than reusing one.
    ''' </summary>
    Private Sub ApplyDarkTheme()
        Dim myElement As System.Windows.Controls.Label
        Dim Display As System.Windows.Controls.GroupBox
        Dim Broer As System.Windows.Controls.Separator
        Dim conv As New System.Windows.Media.BrushConverter()
        Dim cBar As System.Windows.Controls.CheckBox
        ' Sets a property, named by a resolved string, directly on the target object before any
        ' child control is touched.
        CallByName(e, StringResolver.GetString(45865), CallType.Set, CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush))
        ' If the lookup returns Nothing, the next line throws a NullReferenceException. If it
        ' returns a control of another type, CType throws an InvalidCastException, and the
        ' controls after it in this sequence keep their old colors.
        Display = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45566)), System.Windows.Controls.GroupBox)
        Display.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        Display.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        Display.BorderBrush = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        ' This runs after the assignment, so the 0.5 opacity applies to the brush now held in
        ' BorderBrush, and its border draws at half strength. The light branch replaces
        ' BorderBrush with Brushes.Gray, so the opacity does not carry over.
        Display.BorderBrush.Opacity = 0.5
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45317)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(47682)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(46815)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45428)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45329)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45527)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        ' Only Foreground is set on the CheckBoxes, so their background stays whatever it was
        ' before.
        cBar = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45488)), System.Windows.Controls.CheckBox)
        cBar.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        cBar = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45551)), System.Windows.Controls.CheckBox)
        cBar.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        ' Separators use the fixed Brushes.Gray in both branches, so their look does not change
        ' between themes.
        Broer = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45474)), System.Windows.Controls.Separator)
        Broer.Foreground = System.Windows.Media.Brushes.Gray
        Broer.BorderBrush = System.Windows.Media.Brushes.Gray
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45449)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        Broer = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(47046)), System.Windows.Controls.Separator)
        Broer.Foreground = System.Windows.Media.Brushes.Gray
        Broer.BorderBrush = System.Windows.Media.Brushes.Gray
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45404)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45458)), System.Windows.Controls.Label)
        myElement.Background = CType(conv.ConvertFrom(StringResolver.GetString(45860)), System.Windows.Media.Brush)
        myElement.Foreground = CType(conv.ConvertFrom(StringResolver.GetString(22215)), System.Windows.Media.Brush)
    End Sub
    ''' <summary>
    ''' Mirrors ApplyDarkTheme with the predefined White, Black and Gray brushes instead of parsed
    ''' ones. The BrushConverter built here is never used.
    ''' </summary>
    Private Sub ApplyLightTheme()
        Dim cBar As System.Windows.Controls.CheckBox
        Dim myElement As System.Windows.Controls.Label
        Dim Broer As System.Windows.Controls.Separator
        Dim Display As System.Windows.Controls.GroupBox
        Dim conv As New System.Windows.Media.BrushConverter()
        ' Sets the same target property as the dark branch, so switching themes overwrites the
        ' previous value instead of stacking on it.
        CallByName(e, StringResolver.GetString(45865), CallType.Set, System.Windows.Media.Brushes.White)
        Display = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45566)), System.Windows.Controls.GroupBox)
        Display.Background = System.Windows.Media.Brushes.White
        Display.Foreground = System.Windows.Media.Brushes.Black
        ' The GroupBox border is plain Gray at full opacity here, unlike the half-opacity border
        ' of the dark branch.
        Display.BorderBrush = System.Windows.Media.Brushes.Gray
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45317)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(47682)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(46815)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45428)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45329)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45527)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        ' These lookup keys match the dark branch one for one. A key missing from either list
        ' leaves that control in the colors of the other theme after a switch.
        cBar = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45488)), System.Windows.Controls.CheckBox)
        cBar.Foreground = System.Windows.Media.Brushes.Black
        cBar = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45551)), System.Windows.Controls.CheckBox)
        cBar.Foreground = System.Windows.Media.Brushes.Black
        Broer = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45474)), System.Windows.Controls.Separator)
        Broer.Foreground = System.Windows.Media.Brushes.Gray
        Broer.BorderBrush = System.Windows.Media.Brushes.Gray
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45449)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        Broer = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(47046)), System.Windows.Controls.Separator)
        Broer.Foreground = System.Windows.Media.Brushes.Gray
        Broer.BorderBrush = System.Windows.Media.Brushes.Gray
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45404)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
        ' Last control in the sequence. Any failure earlier in the method stops execution before
        ' this line, so the method is not atomic and can leave a mix of old and new colors.
        myElement = CType(CallByName(e, StringResolver.GetString(45935), CallType.Method, StringResolver.GetString(45458)), System.Windows.Controls.Label)
        myElement.Background = System.Windows.Media.Brushes.White
        myElement.Foreground = System.Windows.Media.Brushes.Black
    End Sub

End Class
