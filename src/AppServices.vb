''' <summary>
''' Gives the rest of the program shared access to the running WPF application object and to
''' computer, user, log and window-collection objects. Each of these properties except CurrentApp
''' returns whatever instance its provider field holds. CurrentApp only casts the current WPF
''' application to the project's own Application class. WindowCollection is marked with
''' MyGroupCollection, so the Visual Basic compiler adds a property for each Window type in the
''' project. Those properties route reads through Create__Instance__ and clearing through
''' Dispose__Instance__.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleName()>
Friend Module AppServices
    Private s_Computer As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
    Private s_User As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
    Private s_Windows As New Global.My.MyProject.ThreadSafeObjectProvider(Of WindowCollection)
    Private s_Log As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

    Friend ReadOnly Property CurrentApp() As Global.SQLServer.SourceControl.Application
        Get
            ' The cast fails if the running application object is not the project's Application
            ' class.
            Return CType(Global.System.Windows.Application.Current, Global.SQLServer.SourceControl.Application)
        End Get
    End Property

    Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
        Get
            Return s_Computer.GetInstance()
        End Get
    End Property

    Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
        Get
            Return s_User.GetInstance()
        End Get
    End Property

    Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
        Get
            Return s_Log.GetInstance()
        End Get
    End Property

    Friend ReadOnly Property Windows() As WindowCollection
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return s_Windows.GetInstance()
        End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
    <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "AppServices.Windows")>
    Friend NotInheritable Class WindowCollection
        ''' <summary>
        ''' ThreadStatic gives each thread its own table, which starts as Nothing on every thread;
        ''' that is why Create__Instance__ creates it lazily.
        ''' </summary>
        <Global.System.ThreadStatic()>
        Private Shared s_WindowBeingCreated As Hashtable

        <Global.System.Diagnostics.DebuggerHidden()>
        Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
            If Instance Is Nothing Then
                If s_WindowBeingCreated IsNot Nothing Then
                    ' Guards against re-entrant creation. For example, if a MainWindow constructor
                    ' reads the default MainWindow property, this second call finds MainWindow
                    ' already in the table and throws instead of recursing without end.
                    If s_WindowBeingCreated.ContainsKey(GetType(T)) = True Then
                        Throw New Global.System.InvalidOperationException("")
                    End If
                Else
                    s_WindowBeingCreated = New Hashtable()
                End If
                ' Add would throw on a duplicate key, but the check above has already rejected
                ' that case.
                s_WindowBeingCreated.Add(GetType(T), Nothing)
                Try
                    Return New T()
                Finally
                    s_WindowBeingCreated.Remove(GetType(T))
                End Try
            Else
                Return Instance
            End If
        End Function

        <Global.System.Diagnostics.DebuggerHidden()>
        Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
            instance = Nothing
        End Sub

        <Global.System.Diagnostics.DebuggerHidden()>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Public Sub New()
            MyBase.New()
        End Sub

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            Return MyBase.Equals(o)
        End Function

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode()
        End Function

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend Function GetWindowCollectionType() As Global.System.Type
            Return GetType(WindowCollection)
        End Function

        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function
    End Class
End Module
