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
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SQLServer.SourceControl.Library.SMO.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property CLASS_NAME_000003() As String
            Get
                Return ResourceManager.GetString("CLASS_NAME_000003", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CLASS_NAME_000004() As String
            Get
                Return ResourceManager.GetString("CLASS_NAME_000004", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Literal_String_0000017() As String
            Get
                Return ResourceManager.GetString("Literal_String_0000017", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_LOG_GENERIC_000012() As String
            Get
                Return ResourceManager.GetString("MESSAGE_LOG_GENERIC_000012", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_LOG_GENERIC_000013() As String
            Get
                Return ResourceManager.GetString("MESSAGE_LOG_GENERIC_000013", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_LOG_METHOD_000012() As String
            Get
                Return ResourceManager.GetString("MESSAGE_LOG_METHOD_000012", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_LOG_METHOD_000013() As String
            Get
                Return ResourceManager.GetString("MESSAGE_LOG_METHOD_000013", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_STRING_000001() As String
            Get
                Return ResourceManager.GetString("MESSAGE_STRING_000001", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_STRING_000006() As String
            Get
                Return ResourceManager.GetString("MESSAGE_STRING_000006", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_STRING_000064() As String
            Get
                Return ResourceManager.GetString("MESSAGE_STRING_000064", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
