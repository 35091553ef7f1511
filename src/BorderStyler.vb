' Recolours a late-bound manager object and one Border it exposes, choosing between two templates
' from a theme name. Every member access on the manager goes through CallByName, so member names
' are resolved only at run time.
Imports System.Windows.Controls
Imports System.Windows.Media

Friend Class BorderStyler

    Private GLManager As Object

    Friend Sub New(ByRef obj As Object)

        GLManager = obj

    End Sub

    Friend Sub ApplyBorderTheme(ByVal type As String)

        Dim mType As String = type.ToUpper.Trim

        ' A template is chosen only when the upper-cased, trimmed input equals a resolved string
        ' exactly; any other name leaves all colours unchanged.
        Select Case mType

            Case StringResolver.GetString(29644)

                SetFileTemplate()

            Case StringResolver.GetString(29636)

                SetFormTemplate()

        End Select

    End Sub

    Private Sub SetFileTemplate()

        Dim borderControl As Border
        Dim converter As New BrushConverter

        CallByName(GLManager, StringResolver.GetString(45865), CallType.Set, CType(converter.ConvertFrom(StringResolver.GetString(45860)), Brush))

        ' The lookup takes a key argument. A result that is not a Border makes CType throw after
        ' the manager brush has already been changed.
        borderControl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45266)), Border)
        borderControl.BorderBrush = CType(converter.ConvertFrom(StringResolver.GetString(22215)), Brush)
        borderControl.BorderBrush.Opacity = 0.5

    End Sub

    Private Sub SetFormTemplate()

        Dim borderControl As Border
        Dim converter As New BrushConverter

        CallByName(GLManager, StringResolver.GetString(45865), CallType.Set, Brushes.White)

        borderControl = CType(CallByName(GLManager, StringResolver.GetString(45935), CallType.Get, StringResolver.GetString(45266)), Border)
        borderControl.BorderBrush = Brushes.Gray

    End Sub

End Class
