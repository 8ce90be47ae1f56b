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
                    resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Core.Canvas.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ACTION_IS_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ACTION_IS_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BATCH_TOO_MANY_ITEMS() As String
            Get
                Return ResourceManager.GetString("BATCH_TOO_MANY_ITEMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BATCH_VIEW_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("BATCH_VIEW_ID_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property BATCH_VIEW_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("BATCH_VIEW_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CHART_ENTITY_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CHART_ENTITY_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CHART_NO_AGGREGATE_FUNC() As String
            Get
                Return ResourceManager.GetString("CHART_NO_AGGREGATE_FUNC", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CHART_NO_VALUE_FIELDS() As String
            Get
                Return ResourceManager.GetString("CHART_NO_VALUE_FIELDS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CHART_TEMPLATE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CHART_TEMPLATE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CHART_TOO_MANY_RESULTS() As String
            Get
                Return ResourceManager.GetString("CHART_TOO_MANY_RESULTS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ENTITY_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ENTITY_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FIELD_COLUMN_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("FIELD_COLUMN_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FIELD_IS_REQUIRED() As String
            Get
                Return ResourceManager.GetString("FIELD_IS_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IMAGE_IS_REQUIRED() As String
            Get
                Return ResourceManager.GetString("IMAGE_IS_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property INVALID_CHARACTERS() As String
            Get
                Return ResourceManager.GetString("INVALID_CHARACTERS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LIST_ITEM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MARKUP_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("MARKUP_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PARENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PARENT_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PROCESS_STAGE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PROCESS_STAGE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PROCESS_STATUS_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PROCESS_STATUS_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_AFTER_MAX() As String
            Get
                Return ResourceManager.GetString("VALUE_AFTER_MAX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_BEFORE_MIN() As String
            Get
                Return ResourceManager.GetString("VALUE_BEFORE_MIN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_GREATER_THAN_MAX() As String
            Get
                Return ResourceManager.GetString("VALUE_GREATER_THAN_MAX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_INVALID_DATE() As String
            Get
                Return ResourceManager.GetString("VALUE_INVALID_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_INVALID_DECIMAL() As String
            Get
                Return ResourceManager.GetString("VALUE_INVALID_DECIMAL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_INVALID_INT32() As String
            Get
                Return ResourceManager.GetString("VALUE_INVALID_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_INVALID_INT64() As String
            Get
                Return ResourceManager.GetString("VALUE_INVALID_INT64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_LESS_THAN_MIN() As String
            Get
                Return ResourceManager.GetString("VALUE_LESS_THAN_MIN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_NOT_BETWEEN() As String
            Get
                Return ResourceManager.GetString("VALUE_NOT_BETWEEN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_NOT_BETWEEN_TEXT() As String
            Get
                Return ResourceManager.GetString("VALUE_NOT_BETWEEN_TEXT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("VALUE_TOO_LONG", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_TOO_MANY_DECIMAL_PLACES() As String
            Get
                Return ResourceManager.GetString("VALUE_TOO_MANY_DECIMAL_PLACES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_TOO_MANY_DIGITS() As String
            Get
                Return ResourceManager.GetString("VALUE_TOO_MANY_DIGITS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VALUE_TOO_SHORT() As String
            Get
                Return ResourceManager.GetString("VALUE_TOO_SHORT", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
