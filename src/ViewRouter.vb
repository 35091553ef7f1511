' Routes a theme or layout request to a per-view helper chosen by the name of the window or page
' it was built for. A constructor records which kind of view it holds. Route reads that view's
' Name, trims it and matches it against a fixed list; the matching private method then builds a
' new helper around the stored view and passes the property name on. Names outside the lists are
' ignored without error.
Imports System.Windows
Imports System.Windows.Controls

Friend Class ViewRouter
    ''' <summary>
    ''' Holds either "WINDOW" or "PAGE" and is set only by the constructors; it decides whether
    ''' Route reads mWindow or mPage.
    ''' </summary>
    Private mViewType As String = ""
    ''' <summary>
    ''' Typed as Object, so Name and the helper constructor calls are late bound; each constructor
    ''' sets only one of the two view fields.
    ''' </summary>
    Private mWindow As Object
    Private mPage As Object

#Region "Constructor and related Procedures"
    ''' <summary>
    ''' Clears both view fields before storing the window so the unused page field stays Nothing.
    ''' </summary>
    Public Sub New(ByRef argwwnd As Window)
        mWindow = Nothing
        mPage = Nothing
        mViewType = "WINDOW"
        mWindow = argwwnd
    End Sub

    Public Sub New(ByRef argPage As Page)
        mWindow = Nothing
        mPage = Nothing
        mViewType = "PAGE"
        mPage = argPage
    End Sub
#End Region

#Region "Public Sub"
    Public Sub Route(PropertyName As String)
        Dim windowName As String
        Dim pageName As String

        ' Window names and page names are matched in separate lists, so a page named About goes
        ' nowhere.
        Select Case mViewType
            Case "WINDOW"
                windowName = mWindow.Name.ToString.Trim
                Select Case windowName
                    Case "About"
                        ApplyThemeSwitcher(PropertyName)
                    Case "ExpandedScriptDisplay"
                        ApplyBorderStyler(PropertyName)
                    Case "MainWindow"
                        ApplyThemeSwitcher2(PropertyName)
                End Select
            Case "PAGE"
                ' For example, a page named "Page10" goes to ApplyThemeApplier6, which hands the
                ' value to ThemeApplier6.ApplyTheme, so "white" recolours that page with the white
                ' theme.
                pageName = mPage.Name.ToString.Trim
                Select Case pageName
                    Case "Page1"
                        ApplyThemeStyler(PropertyName)
                    Case "Page2"
                        ApplyLayoutStyler(PropertyName)
                    Case "Page3"
                        ApplyThemeApplier(PropertyName)
                    Case "EditRepository"
                        ApplyControlStyler(PropertyName)
                    Case "EditRepositoryDatabaseConnections"
                        ApplyPageRefresh(PropertyName)
                    Case "ExportDatabaseObjects"
                        ApplyThemeApplier2(PropertyName)
                    Case "ImportDatabaseObjects"
                        ApplyThemeApplier3(PropertyName)
                    Case "Options"
                        ApplyThemeApplier4(PropertyName)
                    Case "RepositoryMessageLog"
                        ApplyThemeApplier5(PropertyName)
                    Case "Page10"
                        ApplyThemeApplier6(PropertyName)
                End Select
        End Select
    End Sub
#End Region

#Region "Private Sub"
    ''' <summary>
    ''' Each helper method creates a fresh helper on every call and keeps nothing afterwards, so
    ''' repeated Route calls never share helper state.
    ''' </summary>
    Private Sub ApplyThemeSwitcher(propertyName As String)
        Dim switcher As New ThemeSwitcher(mWindow)
        switcher.SetTheme(propertyName)
    End Sub

    Private Sub ApplyBorderStyler(propertyName As String)
        Dim styler As New BorderStyler(mWindow)
        styler.ApplyBorderTheme(propertyName)
    End Sub

    Private Sub ApplyThemeSwitcher2(propertyName As String)
        Dim switcher As New ThemeSwitcher2(mWindow)
        switcher.SetTheme(propertyName)
    End Sub

    Private Sub ApplyThemeStyler(propertyName As String)
        Dim styler As New ThemeStyler(mPage)
        styler.SetTheme(propertyName)
    End Sub

    Private Sub ApplyLayoutStyler(propertyName As String)
        Dim styler As New LayoutStyler(mPage)
        styler.SetLayout(propertyName)
    End Sub

    Private Sub ApplyThemeApplier(propertyName As String)
        Dim applier As New ThemeApplier(mPage)
        applier.SetTheme(propertyName)
    End Sub

    Private Sub ApplyControlStyler(propertyName As String)
        Dim styler As New ControlStyler(mPage)
        styler.ApplyTheme(propertyName)
    End Sub

    Private Sub ApplyPageRefresh(propertyName As String)
        Dim action As New PageRefreshAction(mPage)
        action.ApplyTheme(propertyName)
    End Sub

    Private Sub ApplyThemeApplier2(propertyName As String)
        Dim applier As New ThemeApplier2(mPage)
        applier.ApplyTheme(propertyName)
    End Sub

    Private Sub ApplyThemeApplier3(propertyName As String)
        Dim applier As New ThemeApplier3(mPage)
        applier.SetTheme(propertyName)
    End Sub

    Private Sub ApplyThemeApplier4(propertyName As String)
        Dim applier As New ThemeApplier4(mPage)
        applier.SetMode(propertyName)
    End Sub

    Private Sub ApplyThemeApplier5(propertyName As String)
        Dim applier As New ThemeApplier5(mPage)
        applier.ApplyTheme(propertyName)
    End Sub

    Private Sub ApplyThemeApplier6(propertyName As String)
        Dim applier As New ThemeApplier6(mPage)
        applier.ApplyTheme(propertyName)
    End Sub
#End Region

End Class
