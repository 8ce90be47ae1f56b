Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LorroZa.Server.Resources", GetType(Resources).Assembly)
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
        
        Friend ReadOnly Property _CUSTOM_ID_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("_CUSTOM_ID_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _CUSTOM_ID_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("_CUSTOM_ID_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _ICON_REQUIRED() As String
            Get
                Return ResourceManager.GetString("_ICON_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _ICON_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("_ICON_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property _NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BASIC_PERMISSION_ADMIN() As String
            Get
                Return ResourceManager.GetString("BASIC_PERMISSION_ADMIN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BASIC_PERMISSION_DELETE() As String
            Get
                Return ResourceManager.GetString("BASIC_PERMISSION_DELETE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BASIC_PERMISSION_MANAGE() As String
            Get
                Return ResourceManager.GetString("BASIC_PERMISSION_MANAGE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BASIC_PERMISSION_READ() As String
            Get
                Return ResourceManager.GetString("BASIC_PERMISSION_READ", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BASIC_PERMISSION_WRITE() As String
            Get
                Return ResourceManager.GetString("BASIC_PERMISSION_WRITE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_DOC_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_DOC_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_DOCUMENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_DOCUMENT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ELEMENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_ELEMENT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ELEMENTS_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("CANVAS_ELEMENTS_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ELEMENTS_NOT_VALID() As String
            Get
                Return ResourceManager.GetString("CANVAS_ELEMENTS_NOT_VALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ENTITY_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_ENTITY_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ENTITY_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_ENTITY_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_ENTITY_TYPE_REQUIRED() As String
            Get
                Return ResourceManager.GetString("CANVAS_ENTITY_TYPE_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_EXTENSION_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_EXTENSION_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_FILE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_FILE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_FOLDER_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_FOLDER_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_HASH_NOT_VALID() As String
            Get
                Return ResourceManager.GetString("CANVAS_HASH_NOT_VALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_HASH_OUT_OF_DATE() As String
            Get
                Return ResourceManager.GetString("CANVAS_HASH_OUT_OF_DATE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_LIST_DATA_REQUIRED() As String
            Get
                Return ResourceManager.GetString("CANVAS_LIST_DATA_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_PARENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("CANVAS_PARENT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CANVAS_PARENT_REQUIRED() As String
            Get
                Return ResourceManager.GetString("CANVAS_PARENT_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_DELETE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_DELETE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_INVALID_EXTENSION() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_INVALID_EXTENSION", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_INVALID_SOURCE() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_INVALID_SOURCE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_JOB_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_JOB_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DATA_LOADER_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("DATA_LOADER_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_CATEGORY_LENGTH() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_CATEGORY_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_CUSTOM_ID_LENGTH() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_CUSTOM_ID_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_DESC_LENGTH() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_DESC_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_DUPLICATE_CUSTOM_ID() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_DUPLICATE_CUSTOM_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_NAME_LENGTH() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_NAME_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DOC_TYPE_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("DOC_TYPE_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_STATUS_ALREADY_ACTIVE() As String
            Get
                Return ResourceManager.GetString("ENT_STATUS_ALREADY_ACTIVE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_STATUS_ALREADY_INACTIVE() As String
            Get
                Return ResourceManager.GetString("ENT_STATUS_ALREADY_INACTIVE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_STATUS_ANCESTOR_INACTIVE() As String
            Get
                Return ResourceManager.GetString("ENT_STATUS_ANCESTOR_INACTIVE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_STATUS_CHANGE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("ENT_STATUS_CHANGE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_STATUS_IN_RECYCLE_BIN() As String
            Get
                Return ResourceManager.GetString("ENT_STATUS_IN_RECYCLE_BIN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_CUSTOM_ID_LENGTH() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_CUSTOM_ID_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_CUSTOM_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_CUSTOM_ID_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_DESC_LENGTH() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_DESC_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_DUPLICATE_CUSTOM_ID() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_DUPLICATE_CUSTOM_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_ICON_LENGTH() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_ICON_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_ICON_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_ICON_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_NAME_LENGTH() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_NAME_LENGTH", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ENT_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("ENT_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EVENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EVENT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_DUPLICATE_CUSTOM_ID() As String
            Get
                Return ResourceManager.GetString("EXT_COL_DUPLICATE_CUSTOM_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_DUPLICATE_DATABASE_NAME() As String
            Get
                Return ResourceManager.GetString("EXT_COL_DUPLICATE_DATABASE_NAME", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_HAS_DATA() As String
            Get
                Return ResourceManager.GetString("EXT_COL_HAS_DATA", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("EXT_COL_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EXT_COL_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_COL_TYPE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EXT_COL_TYPE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_DUPLICATE_CUSTOM_ID() As String
            Get
                Return ResourceManager.GetString("EXT_DUPLICATE_CUSTOM_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_DUPLICATE_DATABASE_NAME() As String
            Get
                Return ResourceManager.GetString("EXT_DUPLICATE_DATABASE_NAME", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_HAS_DATA() As String
            Get
                Return ResourceManager.GetString("EXT_HAS_DATA", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("EXT_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("EXT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EXT_TOO_MANY_COLUMNS() As String
            Get
                Return ResourceManager.GetString("EXT_TOO_MANY_COLUMNS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("GROUP_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_IN_USE() As String
            Get
                Return ResourceManager.GetString("GROUP_IN_USE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_IS_BUILT_IN() As String
            Get
                Return ResourceManager.GetString("GROUP_IS_BUILT_IN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("GROUP_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("GROUP_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("GROUP_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GROUP_OPERATION_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("GROUP_OPERATION_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property IDENTITY_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("IDENTITY_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_ALREADY_EXPIRED() As String
            Get
                Return ResourceManager.GetString("LICENSE_ALREADY_EXPIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_DATA_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LICENSE_DATA_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_INVALID_CLIENT_ID() As String
            Get
                Return ResourceManager.GetString("LICENSE_INVALID_CLIENT_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_INVALID_DATABASE() As String
            Get
                Return ResourceManager.GetString("LICENSE_INVALID_DATABASE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_INVALID_HOST() As String
            Get
                Return ResourceManager.GetString("LICENSE_INVALID_HOST", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_INVALID_INSTANCE_ID() As String
            Get
                Return ResourceManager.GetString("LICENSE_INVALID_INSTANCE_ID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_KEY_NOT_APPLIED() As String
            Get
                Return ResourceManager.GetString("LICENSE_KEY_NOT_APPLIED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_PRODUCT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LICENSE_PRODUCT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_CUSTOM_ID_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("LIST_CUSTOM_ID_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_DATA_DELETE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("LIST_DATA_DELETE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_IN_USE() As String
            Get
                Return ResourceManager.GetString("LIST_IN_USE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_ITEM_CUSTOM_ID_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_CUSTOM_ID_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_ITEM_IN_USE() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_IN_USE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_ITEM_LABEL_REQUIRED() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_LABEL_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_ITEM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_ITEM_VALUE_REQUIRED() As String
            Get
                Return ResourceManager.GetString("LIST_ITEM_VALUE_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("LIST_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_NOT_ALTERABLE() As String
            Get
                Return ResourceManager.GetString("LIST_NOT_ALTERABLE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LIST_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LIST_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCESS_DENIED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCESS_DENIED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCOUNT_DISABLED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCOUNT_DISABLED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCOUNT_LOCKED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCOUNT_LOCKED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCOUNT_NOT_APPROVED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCOUNT_NOT_APPROVED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCOUNT_NOT_LICENSED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCOUNT_NOT_LICENSED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_ACCOUNT_NOT_VERIFIED() As String
            Get
                Return ResourceManager.GetString("LOGIN_ACCOUNT_NOT_VERIFIED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_INVALID_CREDENTIALS() As String
            Get
                Return ResourceManager.GetString("LOGIN_INVALID_CREDENTIALS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_PASSWORD_CHANGE_REQUIRED() As String
            Get
                Return ResourceManager.GetString("LOGIN_PASSWORD_CHANGE_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LOGIN_USERNAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("LOGIN_USERNAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MAINTENANCE_MESSAGE_DEFAULT() As String
            Get
                Return ResourceManager.GetString("MAINTENANCE_MESSAGE_DEFAULT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PACK_NO_FILES_FOUND() As String
            Get
                Return ResourceManager.GetString("PACK_NO_FILES_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PACK_WORK_DIR_NOT_SET() As String
            Get
                Return ResourceManager.GetString("PACK_WORK_DIR_NOT_SET", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_INCORRECT() As String
            Get
                Return ResourceManager.GetString("PASSWORD_INCORRECT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("PASSWORD_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_NOT_DIFFERENT() As String
            Get
                Return ResourceManager.GetString("PASSWORD_NOT_DIFFERENT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_RESET_CODE_EXPIRED() As String
            Get
                Return ResourceManager.GetString("PASSWORD_RESET_CODE_EXPIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_RESET_CODE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PASSWORD_RESET_CODE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PASSWORD_USER_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PASSWORD_USER_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_ADD_CHILDREN() As String
            Get
                Return ResourceManager.GetString("PERMISSION_ADD_CHILDREN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_ADD_FILES() As String
            Get
                Return ResourceManager.GetString("PERMISSION_ADD_FILES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_CHANGE_PERMISSIONS() As String
            Get
                Return ResourceManager.GetString("PERMISSION_CHANGE_PERMISSIONS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_CHANGE_STATUS() As String
            Get
                Return ResourceManager.GetString("PERMISSION_CHANGE_STATUS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_CREATE_ENTITY() As String
            Get
                Return ResourceManager.GetString("PERMISSION_CREATE_ENTITY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_DELETE_FILE() As String
            Get
                Return ResourceManager.GetString("PERMISSION_DELETE_FILE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_DELETE_LIST_ITEM() As String
            Get
                Return ResourceManager.GetString("PERMISSION_DELETE_LIST_ITEM", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_EDIT_FORM_DATA() As String
            Get
                Return ResourceManager.GetString("PERMISSION_EDIT_FORM_DATA", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_EXECUTE_PROCESS() As String
            Get
                Return ResourceManager.GetString("PERMISSION_EXECUTE_PROCESS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_MANAGE_ENTITIES() As String
            Get
                Return ResourceManager.GetString("PERMISSION_MANAGE_ENTITIES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_MOVE_ENTITY() As String
            Get
                Return ResourceManager.GetString("PERMISSION_MOVE_ENTITY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_READ() As String
            Get
                Return ResourceManager.GetString("PERMISSION_READ", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_REPLACE_FILE() As String
            Get
                Return ResourceManager.GetString("PERMISSION_REPLACE_FILE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PROC_HAS_DECISION_REFS() As String
            Get
                Return ResourceManager.GetString("PROC_HAS_DECISION_REFS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PROC_HAS_ENTITY_REFS() As String
            Get
                Return ResourceManager.GetString("PROC_HAS_ENTITY_REFS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PROC_KEY_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PROC_KEY_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PROC_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PROC_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PROC_STAT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PROC_STAT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_AUTO_VALUE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("QUERY_AUTO_VALUE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_AUTO_VALUE_NOT_SUPPORTED() As String
            Get
                Return ResourceManager.GetString("QUERY_AUTO_VALUE_NOT_SUPPORTED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_COLUMN_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("QUERY_COLUMN_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_FUNCTION_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("QUERY_FUNCTION_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_FUNCTION_NOT_SUPPORTED() As String
            Get
                Return ResourceManager.GetString("QUERY_FUNCTION_NOT_SUPPORTED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property QUERY_TEMPLATE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("QUERY_TEMPLATE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_CANNOT_DELETE() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_CANNOT_DELETE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_CANNOT_PURGE() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_CANNOT_PURGE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_CANNOT_RESTORE() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_CANNOT_RESTORE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_DELETE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_DELETE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_EMPTY() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_EMPTY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_FOREIGN_KEY() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_FOREIGN_KEY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_RESTORE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_RESTORE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RECYCLE_BIN_UNIQUE_CONSTRAINT() As String
            Get
                Return ResourceManager.GetString("RECYCLE_BIN_UNIQUE_CONSTRAINT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_APPROVAL_CODE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_APPROVAL_CODE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_DEPT_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_DEPT_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_DISABLED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_DISABLED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_EMAIL_INVALID() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_EMAIL_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_EMAIL_INVALID_DOMAIN() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_EMAIL_INVALID_DOMAIN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_EMAIL_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_EMAIL_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_EMAIL_REQUIRED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_EMAIL_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_EMAIL_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_EMAIL_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_FIRST_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_FIRST_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_LAST_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_LAST_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_PASSWORD_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_PASSWORD_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_PASSWORD_REQUIRED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_PASSWORD_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_TITLE_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_TITLE_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_VERIFICATION_CODE_EXPIRED() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_VERIFICATION_CODE_EXPIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REGISTRATION_VERIFICATION_CODE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("REGISTRATION_VERIFICATION_CODE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REPORT_CONTENT_REQUIRED() As String
            Get
                Return ResourceManager.GetString("REPORT_CONTENT_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REPORT_EXTENSION_CHANGED() As String
            Get
                Return ResourceManager.GetString("REPORT_EXTENSION_CHANGED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REPORT_EXTENSION_NOT_SUPPORTED() As String
            Get
                Return ResourceManager.GetString("REPORT_EXTENSION_NOT_SUPPORTED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REPORT_EXTENSION_REQUIRED() As String
            Get
                Return ResourceManager.GetString("REPORT_EXTENSION_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property REPORT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("REPORT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RESOURCE_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_DEST_NOT_FOLDER() As String
            Get
                Return ResourceManager.GetString("RESOURCE_DEST_NOT_FOLDER", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_DEST_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("RESOURCE_DEST_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_DUPLICATE_FILE() As String
            Get
                Return ResourceManager.GetString("RESOURCE_DUPLICATE_FILE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_DUPLICATE_FOLDER() As String
            Get
                Return ResourceManager.GetString("RESOURCE_DUPLICATE_FOLDER", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_EXT_CHANGED() As String
            Get
                Return ResourceManager.GetString("RESOURCE_EXT_CHANGED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_EXT_REQUIRED() As String
            Get
                Return ResourceManager.GetString("RESOURCE_EXT_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_EXT_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RESOURCE_EXT_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_FILE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("RESOURCE_FILE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_FOLDER_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("RESOURCE_FOLDER_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_IS_NOT_FILE() As String
            Get
                Return ResourceManager.GetString("RESOURCE_IS_NOT_FILE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_IS_NOT_FOLDER() As String
            Get
                Return ResourceManager.GetString("RESOURCE_IS_NOT_FOLDER", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_NAME_INVALID() As String
            Get
                Return ResourceManager.GetString("RESOURCE_NAME_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("RESOURCE_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RESOURCE_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_PARENT_NOT_FOLDER() As String
            Get
                Return ResourceManager.GetString("RESOURCE_PARENT_NOT_FOLDER", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_PARENT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("RESOURCE_PARENT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RESOURCE_PATH_REQUIRED() As String
            Get
                Return ResourceManager.GetString("RESOURCE_PATH_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_CATEGORY_INVALID() As String
            Get
                Return ResourceManager.GetString("RULE_CATEGORY_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_CATEGORY_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RULE_CATEGORY_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_COMPILE_FAILED() As String
            Get
                Return ResourceManager.GetString("RULE_COMPILE_FAILED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RULE_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_EXECUTE_FAILED() As String
            Get
                Return ResourceManager.GetString("RULE_EXECUTE_FAILED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_NAME_INVALID() As String
            Get
                Return ResourceManager.GetString("RULE_NAME_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("RULE_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("RULE_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("RULE_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_PACKAGE_DUPLICATE_NAME() As String
            Get
                Return ResourceManager.GetString("RULE_PACKAGE_DUPLICATE_NAME", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_PACKAGE_INVALID_EXTENSION() As String
            Get
                Return ResourceManager.GetString("RULE_PACKAGE_INVALID_EXTENSION", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_PACKAGE_INVALID_FOLDER() As String
            Get
                Return ResourceManager.GetString("RULE_PACKAGE_INVALID_FOLDER", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_SCRIPT_ERROR() As String
            Get
                Return ResourceManager.GetString("RULE_SCRIPT_ERROR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_SCRIPT_IN_USE() As String
            Get
                Return ResourceManager.GetString("RULE_SCRIPT_IN_USE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_SCRIPT_IS_BUILTIN() As String
            Get
                Return ResourceManager.GetString("RULE_SCRIPT_IS_BUILTIN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RULE_SCRIPT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("RULE_SCRIPT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SETTING_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("SETTING_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SYNC_TASK_IN_PROGRESS() As String
            Get
                Return ResourceManager.GetString("SYNC_TASK_IN_PROGRESS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_CANNOT_BE_DISABLED() As String
            Get
                Return ResourceManager.GetString("THEME_CANNOT_BE_DISABLED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_CANNOT_DELETE_DEFAULT() As String
            Get
                Return ResourceManager.GetString("THEME_CANNOT_DELETE_DEFAULT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_CATEGORY_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_CATEGORY_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_ID_INVALID() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_ID_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_ID_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_ID_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_ID_NOT_UNIQUE_CUSTOM() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_ID_NOT_UNIQUE_CUSTOM", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_ID_REQUIRED() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_ID_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_INVALID_EXTENSION() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_INVALID_EXTENSION", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_COLOR_REQUIRED() As String
            Get
                Return ResourceManager.GetString("THEME_COLOR_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_EDITOR_REQUIRED() As String
            Get
                Return ResourceManager.GetString("THEME_EDITOR_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_EDITOR_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_EDITOR_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_IMPORT_INVALID_EXTENSION() As String
            Get
                Return ResourceManager.GetString("THEME_IMPORT_INVALID_EXTENSION", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_IMPORT_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("THEME_IMPORT_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_NAME_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("THEME_NAME_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("THEME_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("THEME_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property THEME_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("THEME_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_ACCOUNT_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("USER_ACCOUNT_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_DELETE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("USER_DELETE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_DESC_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("USER_DESC_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_EMAIL_INVALID() As String
            Get
                Return ResourceManager.GetString("USER_EMAIL_INVALID", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_EMAIL_INVALID_DOMAIN() As String
            Get
                Return ResourceManager.GetString("USER_EMAIL_INVALID_DOMAIN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_EMAIL_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("USER_EMAIL_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_EMAIL_REQUIRED() As String
            Get
                Return ResourceManager.GetString("USER_EMAIL_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_FIRST_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("USER_FIRST_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_IN_USE() As String
            Get
                Return ResourceManager.GetString("USER_IN_USE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_LAST_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("USER_LAST_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_MAX_USERS_EXCEEDED_FULL() As String
            Get
                Return ResourceManager.GetString("USER_MAX_USERS_EXCEEDED_FULL", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_MAX_USERS_EXCEEDED_READONLY() As String
            Get
                Return ResourceManager.GetString("USER_MAX_USERS_EXCEEDED_READONLY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_NAME_REQUIRED() As String
            Get
                Return ResourceManager.GetString("USER_NAME_REQUIRED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_NAME_TOO_LONG() As String
            Get
                Return ResourceManager.GetString("USER_NAME_TOO_LONG", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_OPERATION_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("USER_OPERATION_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property USER_RENAME_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("USER_RENAME_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VIEW_CUSTOM_ID_NOT_UNIQUE() As String
            Get
                Return ResourceManager.GetString("VIEW_CUSTOM_ID_NOT_UNIQUE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VIEW_DELETE_NOT_ALLOWED() As String
            Get
                Return ResourceManager.GetString("VIEW_DELETE_NOT_ALLOWED", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VIEW_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("VIEW_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VIEW_TEMPLATE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("VIEW_TEMPLATE_NOT_FOUND", resourceCulture)
            End Get
        End Property
        Friend ReadOnly Property LICENSE_EXCEEDED_MAX_USERS_FULL() As String
            Get
                Return ResourceManager.GetString("LICENSE_EXCEEDED_MAX_USERS_FULL", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property LICENSE_EXCEEDED_MAX_USERS_READONLY() As String
            Get
                Return ResourceManager.GetString("LICENSE_EXCEEDED_MAX_USERS_READONLY", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property PERMISSION_REPARENT_ENTITY() As String
            Get
                Return ResourceManager.GetString("PERMISSION_REPARENT_ENTITY", resourceCulture)
            End Get
        End Property
        
    End Module
End Namespace
