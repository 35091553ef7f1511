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
    Friend Module CommonStructureValues

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SQLServer.SourceControl.CommonStructureValues", GetType(CommonStructureValues).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property DELIMITER_SERVER_DATABASE_INSTANCE() As String
            Get
                Return ResourceManager.GetString("DELIMITER_SERVER_DATABASE_INSTANCE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BOOLEAN_TRUE() As String
            Get
                Return ResourceManager.GetString("BOOLEAN_TRUE", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
