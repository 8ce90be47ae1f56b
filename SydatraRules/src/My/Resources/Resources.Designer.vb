Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strings of Resources.resx (resource base name Sydatra.Rules.Resources).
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
                    resourceMan = New Global.System.Resources.ResourceManager("Sydatra.Rules.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property ERR_ACTION_TOO_FEW_SUB_ACTIONS() As String
            Get
                Return ResourceManager.GetString("ERR_ACTION_TOO_FEW_SUB_ACTIONS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ACTION_TOO_FEW_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_ACTION_TOO_FEW_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ACTION_TOO_MANY_SUB_ACTIONS() As String
            Get
                Return ResourceManager.GetString("ERR_ACTION_TOO_MANY_SUB_ACTIONS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ACTION_TOO_MANY_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_ACTION_TOO_MANY_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ALIAS_NAME_EXISTS() As String
            Get
                Return ResourceManager.GetString("ERR_ALIAS_NAME_EXISTS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ALIAS_NAME_INVALID() As String
            Get
                Return ResourceManager.GetString("ERR_ALIAS_NAME_INVALID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ALIAS_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_ALIAS_NAME_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ALIAS_VALUE_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_ALIAS_VALUE_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ARG_STACK_EMPTY() As String
            Get
                Return ResourceManager.GetString("ERR_ARG_STACK_EMPTY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ARG_STACK_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ERR_ARG_STACK_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_BOOL() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_BOOL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_DATE() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_DECIMAL() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_DECIMAL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_ENUM() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_ENUM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_INT32() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_INVALID_INT64() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_INVALID_INT64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_ATTRIBUTE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ERR_ATTRIBUTE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_BOOL_TO_DATE() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_BOOL_TO_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_DATE_TO_BOOL() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_DATE_TO_BOOL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_DATE_TO_INT32() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_DATE_TO_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_DECIMAL_TO_INT32() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_DECIMAL_TO_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_DECIMAL_TO_INT64() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_DECIMAL_TO_INT64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_INT32_TO_DATE() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_INT32_TO_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_INT64_TO_INT32() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_INT64_TO_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_STRING_TO_BOOL() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_STRING_TO_BOOL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_STRING_TO_DATE() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_STRING_TO_DATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_STRING_TO_DECIMAL() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_STRING_TO_DECIMAL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_STRING_TO_INT32() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_STRING_TO_INT32", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_CONVERT_STRING_TO_INT64() As String
            Get
                Return ResourceManager.GetString("ERR_CONVERT_STRING_TO_INT64", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FAILED_TO_COMPILE_RULES() As String
            Get
                Return ResourceManager.GetString("ERR_FAILED_TO_COMPILE_RULES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FAILED_TO_EVAL_TERM() As String
            Get
                Return ResourceManager.GetString("ERR_FAILED_TO_EVAL_TERM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FAILED_TO_EXEC_RULES() As String
            Get
                Return ResourceManager.GetString("ERR_FAILED_TO_EXEC_RULES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FAILED_TO_PARSE_RULES() As String
            Get
                Return ResourceManager.GetString("ERR_FAILED_TO_PARSE_RULES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FUNC_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_FUNC_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_FUNC_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_FUNC_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_INCLUDE_FAILED() As String
            Get
                Return ResourceManager.GetString("ERR_INCLUDE_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_INCLUDE_FAILED_TO_COMPILE() As String
            Get
                Return ResourceManager.GetString("ERR_INCLUDE_FAILED_TO_COMPILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_INCLUDE_RECURSIVE() As String
            Get
                Return ResourceManager.GetString("ERR_INCLUDE_RECURSIVE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_ID_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_EXISTS() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_EXISTS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_ARRAY() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_ARRAY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_CONTAINER() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_CONTAINER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_OBJECT() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_OBJECT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_JSON_PATH_NOT_PROPERTY() As String
            Get
                Return ResourceManager.GetString("ERR_JSON_PATH_NOT_PROPERTY", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_KEYWORD_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_KEYWORD_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_KEYWORD_UNEXPECTED() As String
            Get
                Return ResourceManager.GetString("ERR_KEYWORD_UNEXPECTED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_KEYWORD_UNRECOGNIZED() As String
            Get
                Return ResourceManager.GetString("ERR_KEYWORD_UNRECOGNIZED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_CONTEXT_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_CONTEXT_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_ID_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_INDEX_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_INDEX_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_INVALID_INDEX() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_INVALID_INDEX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_INVALID_TYPE() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_INVALID_TYPE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_INVALID_VALUE() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_INVALID_VALUE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LIST_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_LIST_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LOCAL_TOO_FEW_SUB_ACTIONS() As String
            Get
                Return ResourceManager.GetString("ERR_LOCAL_TOO_FEW_SUB_ACTIONS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LOCAL_TOO_FEW_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_LOCAL_TOO_FEW_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LOCAL_TOO_MANY_SUB_ACTIONS() As String
            Get
                Return ResourceManager.GetString("ERR_LOCAL_TOO_MANY_SUB_ACTIONS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LOCAL_TOO_MANY_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_LOCAL_TOO_MANY_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_LOCK_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_LOCK_NAME_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_MAP_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_MAP_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_MAP_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_MAP_ID_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_MAP_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_MAP_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_PROC_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_PROC_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_PROC_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_PROC_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_RETHROW_INVALID() As String
            Get
                Return ResourceManager.GetString("ERR_RETHROW_INVALID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SUB_ACTIONS_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ERR_SUB_ACTIONS_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_SUB_TERMS_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ERR_SUB_TERMS_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_TERM_NOT_ASSIGNABLE() As String
            Get
                Return ResourceManager.GetString("ERR_TERM_NOT_ASSIGNABLE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_TERM_TOO_FEW_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_TERM_TOO_FEW_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_TERM_TOO_MANY_SUB_TERMS() As String
            Get
                Return ResourceManager.GetString("ERR_TERM_TOO_MANY_SUB_TERMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_UNRECOGNIZED_ROOT() As String
            Get
                Return ResourceManager.GetString("ERR_UNRECOGNIZED_ROOT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_VAR_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_VAR_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_VAR_CONTEXT_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ERR_VAR_CONTEXT_NOT_ALLOWED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_VAR_INVALID_TYPE() As String
            Get
                Return ResourceManager.GetString("ERR_VAR_INVALID_TYPE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_VAR_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_VAR_NOT_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_XML_ALREADY_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_XML_ALREADY_DEFINED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_XML_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ERR_XML_ID_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ERR_XML_NOT_DEFINED() As String
            Get
                Return ResourceManager.GetString("ERR_XML_NOT_DEFINED", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
