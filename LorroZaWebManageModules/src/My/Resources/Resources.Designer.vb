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
                    resourceMan = New Global.System.Resources.ResourceManager("LorroZa.Web.Manage.Modules.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Module_ActiveDirectory_Description() As String
            Get
                Return ResourceManager.GetString("Module_ActiveDirectory_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_AllExtensions_Description() As String
            Get
                Return ResourceManager.GetString("Module_AllExtensions_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_AllSelectionLists_Description() As String
            Get
                Return ResourceManager.GetString("Module_AllSelectionLists_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_BuiltInViews_Description() As String
            Get
                Return ResourceManager.GetString("Module_BuiltInViews_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_DataLoad_Description() As String
            Get
                Return ResourceManager.GetString("Module_DataLoad_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_DocumentTypes_Description() As String
            Get
                Return ResourceManager.GetString("Module_DocumentTypes_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EntityManagement_Description() As String
            Get
                Return ResourceManager.GetString("Module_EntityManagement_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EntitySecurity_Description() As String
            Get
                Return ResourceManager.GetString("Module_EntitySecurity_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EntityTypeRelationships_Description() As String
            Get
                Return ResourceManager.GetString("Module_EntityTypeRelationships_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EntityTypeSecurity_Description() As String
            Get
                Return ResourceManager.GetString("Module_EntityTypeSecurity_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EntityTypes_Description() As String
            Get
                Return ResourceManager.GetString("Module_EntityTypes_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_EventLog_Description() As String
            Get
                Return ResourceManager.GetString("Module_EventLog_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Expressions_Description() As String
            Get
                Return ResourceManager.GetString("Module_Expressions_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_GroupMembers_Description() As String
            Get
                Return ResourceManager.GetString("Module_GroupMembers_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Groups_Description() As String
            Get
                Return ResourceManager.GetString("Module_Groups_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Insights_Description() As String
            Get
                Return ResourceManager.GetString("Module_Insights_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Jobs_Description() As String
            Get
                Return ResourceManager.GetString("Module_Jobs_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_LicenseManager_Description() As String
            Get
                Return ResourceManager.GetString("Module_LicenseManager_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_ListData_Description() As String
            Get
                Return ResourceManager.GetString("Module_ListData_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_MailQueue_Description() As String
            Get
                Return ResourceManager.GetString("Module_MailQueue_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_MaintenaceMode_Description() As String
            Get
                Return ResourceManager.GetString("Module_MaintenaceMode_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Plugins_Description() As String
            Get
                Return ResourceManager.GetString("Module_Plugins_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Processes_Description() As String
            Get
                Return ResourceManager.GetString("Module_Processes_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_PropertyData_Description() As String
            Get
                Return ResourceManager.GetString("Module_PropertyData_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_RecycleBin_Description() As String
            Get
                Return ResourceManager.GetString("Module_RecycleBin_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Reports_Description() As String
            Get
                Return ResourceManager.GetString("Module_Reports_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Resources_Description() As String
            Get
                Return ResourceManager.GetString("Module_Resources_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Rulesets_Description() As String
            Get
                Return ResourceManager.GetString("Module_Rulesets_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_SelectionLists_Description() As String
            Get
                Return ResourceManager.GetString("Module_SelectionLists_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_SystemSettings_Description() As String
            Get
                Return ResourceManager.GetString("Module_SystemSettings_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_SystemVariables_Description() As String
            Get
                Return ResourceManager.GetString("Module_SystemVariables_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Tags_Description() As String
            Get
                Return ResourceManager.GetString("Module_Tags_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Themes_Description() As String
            Get
                Return ResourceManager.GetString("Module_Themes_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_Users_Description() As String
            Get
                Return ResourceManager.GetString("Module_Users_Description", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Module_ViewPublisher_Description() As String
            Get
                Return ResourceManager.GetString("Module_ViewPublisher_Description", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
