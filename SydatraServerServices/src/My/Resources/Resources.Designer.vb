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

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Sydatra.Server.Services.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property TASK_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("TASK_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_INVALID_REPLY() As String
            Get
                Return ResourceManager.GetString("TASK_INVALID_REPLY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_PENDING() As String
            Get
                Return ResourceManager.GetString("TASK_PENDING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_PENDING_RETRY() As String
            Get
                Return ResourceManager.GetString("TASK_PENDING_RETRY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_INITIALIZING() As String
            Get
                Return ResourceManager.GetString("TASK_INITIALIZING", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_COMPLETE() As String
            Get
                Return ResourceManager.GetString("TASK_COMPLETE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TASK_FAILED() As String
            Get
                Return ResourceManager.GetString("TASK_FAILED", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
