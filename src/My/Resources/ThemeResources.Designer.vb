Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module ThemeResources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SQLServer.SourceControl.Library.SMO.Resources", GetType(ThemeResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property text_light() As String
            Get
                Return ResourceManager.GetString("text_light", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property text_dark() As String
            Get
                Return ResourceManager.GetString("text_dark", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s006() As String
            Get
                Return ResourceManager.GetString("s006", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s007() As String
            Get
                Return ResourceManager.GetString("s007", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s018() As String
            Get
                Return ResourceManager.GetString("s018", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s065() As String
            Get
                Return ResourceManager.GetString("s065", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s155() As String
            Get
                Return ResourceManager.GetString("s155", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s157() As String
            Get
                Return ResourceManager.GetString("s157", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s158() As String
            Get
                Return ResourceManager.GetString("s158", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s162() As String
            Get
                Return ResourceManager.GetString("s162", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property s164() As String
            Get
                Return ResourceManager.GetString("s164", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
