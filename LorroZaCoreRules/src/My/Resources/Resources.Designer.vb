Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strings of Resources.resx (resource base name LorroZa.Core.Rules.Resources).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Core.Rules.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ERR_FAILED_TO_EVAL_TERM() As String
            Get
                Return ResourceManager.GetString("ERR_FAILED_TO_EVAL_TERM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUERY_DEPTH_NOT_SUPPORTED() As String
            Get
                Return ResourceManager.GetString("QUERY_DEPTH_NOT_SUPPORTED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUERY_GET_INVALID() As String
            Get
                Return ResourceManager.GetString("QUERY_GET_INVALID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUERY_GET_REQUIRED() As String
            Get
                Return ResourceManager.GetString("QUERY_GET_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUERY_ITEM_REQUIRED() As String
            Get
                Return ResourceManager.GetString("QUERY_ITEM_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QUERY_WHERE_NOT_SUPPORTED() As String
            Get
                Return ResourceManager.GetString("QUERY_WHERE_NOT_SUPPORTED", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
