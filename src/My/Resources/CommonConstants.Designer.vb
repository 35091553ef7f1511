Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module CommonConstants

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SQLServer.SourceControl.CommonConstants", GetType(CommonConstants).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property APPLICATION_NAME() As String
            Get
                Return ResourceManager.GetString("APPLICATION_NAME", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CLASS_NAME_DATA() As String
            Get
                Return ResourceManager.GetString("CLASS_NAME_DATA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CLASS_NAME_MODULE() As String
            Get
                Return ResourceManager.GetString("CLASS_NAME_MODULE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CLASS_NAME_MODULE_SCRIPT() As String
            Get
                Return ResourceManager.GetString("CLASS_NAME_MODULE_SCRIPT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FUNCTION_NAME_MODULE_READ() As String
            Get
                Return ResourceManager.GetString("FUNCTION_NAME_MODULE_READ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_TYPE_CODE_ERROR() As String
            Get
                Return ResourceManager.GetString("MESSAGE_TYPE_CODE_ERROR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MESSAGE_TYPE_CODE_ERROR_SCRIPT() As String
            Get
                Return ResourceManager.GetString("MESSAGE_TYPE_CODE_ERROR_SCRIPT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MODULE_TYPE_USER_DEFINED_DATA_TYPE() As String
            Get
                Return ResourceManager.GetString("MODULE_TYPE_USER_DEFINED_DATA_TYPE", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
