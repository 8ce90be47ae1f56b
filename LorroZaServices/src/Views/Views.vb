' Holds the string identifiers of the built-in views as constants in nested classes that cannot be
' instantiated, so callers reach each value through a path such as Views.Builtin.USERS.
Namespace Views
''' <summary>
''' Holds the identifiers of views.
''' </summary>
Public NotInheritable Class Views

  ''' <summary>
  ''' The private constructor stops instances of the outer class from being created, so it serves
  ''' only as a container for the nested Builtin class.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Holds the identifiers of the built-in views.
  ''' </summary>
  Public NotInheritable Class Builtin

    ''' <summary>
    ''' Each constant is a compile-time string, so referencing assemblies embed the value itself and
    ''' must be rebuilt to see any change made here.
    ''' </summary>
    Public Const BUILTIN_VIEWS As String = "BuiltInViews"
    Public Const DATA_LOADER_JOBS As String = "DataLoaderJobs"
    Public Const DOCUMENT_TYPE_ASSIGNMENT As String = "DocTypeAssignment"
    Public Const DOCUMENT_TYPE_SELECTION As String = "DocTypeSelection"
    Public Const DOCUMENT_TYPES As String = "DocTypes"
    Public Const ENTITY_SECURITY As String = "EntitySecurity"
    ''' <summary>
    ''' The value is abbreviated to "EntTypeSecurity", unlike the full "EntityType" spelling in the
    ''' two constants that follow.
    ''' </summary>
    Public Const ENTITY_TYPE_SECURITY As String = "EntTypeSecurity"
    Public Const ENTITY_TYPE_SELECTION As String = "EntityTypeSelection"
    Public Const ENTITY_TYPES As String = "EntityTypes"
    Public Const EVENT_LOG As String = "EventLog"
    Public Const EXPRESSION_SELECTION As String = "ExpressionSelection"
    Public Const EXPRESSIONS As String = "Expressions"
    Public Const EXTENSION_COLUMNS As String = "ExtensionColumns"
    Public Const EXTENSION_COLUMNS_ALL As String = "ExtensionColumnsAll"
    Public Const EXTENSIONS As String = "Extensions"
    Public Const FORM_FIELD_SELECTION As String = "FormFieldSelection"
    ''' <summary>
    ''' The value does not follow the constant name: GLOBAL_SEARCH yields "EntitySearch".
    ''' </summary>
    Public Const GLOBAL_SEARCH As String = "EntitySearch"
    Public Const GROUP_MEMBERS As String = "GroupMembers"
    Public Const GROUP_USERS As String = "GroupUsers"
    Public Const GROUPS As String = "Groups"
    ''' <summary>
    ''' IDENTITY_SELECTION likewise resolves to "IdentitySearch".
    ''' </summary>
    Public Const IDENTITY_SELECTION As String = "IdentitySearch"
    Public Const INSIGHTS As String = "Insights"
    Public Const JOB_HISTORY As String = "JobHistory"
    Public Const JOBS As String = "Jobs"
    Public Const LICENSES As String = "Licenses"
    Public Const MAIL_QUEUE As String = "MailQueue"
    Public Const PARENT_SELECTION As String = "ParentSelection"
    Public Const PLUGINS As String = "Plugins"
    Public Const PROCESSES As String = "Processes"
    Public Const RECYCLE_BIN As String = "RecycleBin"
    Public Const REPORTS As String = "Reports"
    Public Const RESOURCES As String = "Resources"
    Public Const RULE_SCRIPT_HISTORY As String = "RuleScriptHistory"
    Public Const RULE_SCRIPT_TAG_SELECTION As String = "RuleScriptTagSelection"
    Public Const RULE_SCRIPT_TAGS As String = "RuleScriptTags"
    ''' <summary>
    ''' RULE_SELECTION and RULES both resolve to values beginning with "RuleScript", as the history
    ''' and tag constants above do.
    ''' </summary>
    Public Const RULE_SELECTION As String = "RuleScriptSelection"
    Public Const RULES As String = "RuleScripts"
    Public Const SEARCH_GROUP_COLUMN_SELECTION As String = "SearchColumnSelection"
    Public Const SEARCH_GROUP_ITEMS As String = "SearchGroupItems"
    Public Const SEARCH_GROUPS As String = "SearchGroups"
    Public Const SELECTION_LIST_ITEMS_ALL As String = "SelectionListItemsAll"
    Public Const SELECTION_LISTS As String = "SelectionLists"
    Public Const SYNC_SETTINGS As String = "SyncSettings"
    Public Const SYSTEM_SETTINGS As String = "SystemSettings"
    ''' <summary>
    ''' The system variable constants drop the "System" prefix in their values.
    ''' </summary>
    Public Const SYSTEM_VARIABLE_SELECTION As String = "VariableSelection"
    Public Const SYSTEM_VARIABLES As String = "Variables"
    Public Const TAG_SELECTION As String = "TagSelection"
    Public Const TAGS As String = "Tags"
    Public Const USER_GROUPS As String = "UserGroups"
    Public Const USERS As String = "Users"
    Public Const VIEW_PUBLISHER As String = "ViewPublisher"

    ''' <summary>
    ''' Builtin only holds constants, so its constructor is private as well.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class

End Class

End Namespace
