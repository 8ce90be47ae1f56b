Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class MessageScreen
    
    Private Shared resourceMan As Global.System.Resources.ResourceManager
    
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo
    
    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub
    
    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LorroZa.Web.Resources.MessageScreen", GetType(MessageScreen).Assembly)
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
    Public Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_DISABLED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_DISABLED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_DISABLED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_DISABLED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_DISABLED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_DISABLED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_DISABLED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_DISABLED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_INSUFFICENT_PRIVILEGE_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_INSUFFICENT_PRIVILEGE_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_INSUFFICENT_PRIVILEGE_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_INSUFFICENT_PRIVILEGE_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_INSUFFICENT_PRIVILEGE_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_INSUFFICENT_PRIVILEGE_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_INSUFFICENT_PRIVILEGE_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_INSUFFICENT_PRIVILEGE_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_LOCKED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_LOCKED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_LOCKED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_LOCKED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_LOCKED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_LOCKED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_LOCKED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_LOCKED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_NOT_LICENSED_MESSAGE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_NOT_LICENSED_MESSAGE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REGISTRATION_DISABLED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REGISTRATION_DISABLED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REGISTRATION_DISABLED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REGISTRATION_DISABLED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REGISTRATION_DISABLED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REGISTRATION_DISABLED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REGISTRATION_DISABLED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REGISTRATION_DISABLED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRES_ROLE_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRES_ROLE_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRES_ROLE_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRES_ROLE_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRES_ROLE_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRES_ROLE_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_REQUIRES_ROLE_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_REQUIRES_ROLE_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNAPPROVED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNAPPROVED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNAPPROVED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNAPPROVED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNAPPROVED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNAPPROVED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNAPPROVED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNAPPROVED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNVERIFIED_ICON() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNVERIFIED_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNVERIFIED_TAGLINE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNVERIFIED_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNVERIFIED_TEXT() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNVERIFIED_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ACCOUNT_UNVERIFIED_TITLE() As String
        Get
            Return ResourceManager.GetString("ACCOUNT_UNVERIFIED_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property APPLICATION_UNDER_MAINTENANCE_ICON() As String
        Get
            Return ResourceManager.GetString("APPLICATION_UNDER_MAINTENANCE_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property APPLICATION_UNDER_MAINTENANCE_TAGLINE() As String
        Get
            Return ResourceManager.GetString("APPLICATION_UNDER_MAINTENANCE_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property APPLICATION_UNDER_MAINTENANCE_TEXT() As String
        Get
            Return ResourceManager.GetString("APPLICATION_UNDER_MAINTENANCE_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property APPLICATION_UNDER_MAINTENANCE_TITLE() As String
        Get
            Return ResourceManager.GetString("APPLICATION_UNDER_MAINTENANCE_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property LICENSE_VIOLATION_ICON() As String
        Get
            Return ResourceManager.GetString("LICENSE_VIOLATION_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property LICENSE_VIOLATION_TAGLINE() As String
        Get
            Return ResourceManager.GetString("LICENSE_VIOLATION_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property LICENSE_VIOLATION_TITLE() As String
        Get
            Return ResourceManager.GetString("LICENSE_VIOLATION_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IN_RECYCLE_BIN_ICON() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IN_RECYCLE_BIN_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IN_RECYCLE_BIN_TAGLINE() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IN_RECYCLE_BIN_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IN_RECYCLE_BIN_TEXT() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IN_RECYCLE_BIN_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IN_RECYCLE_BIN_TITLE() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IN_RECYCLE_BIN_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IS_INACTIVE_ICON() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IS_INACTIVE_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IS_INACTIVE_TAGLINE() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IS_INACTIVE_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IS_INACTIVE_TEXT() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IS_INACTIVE_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_IS_INACTIVE_TITLE() As String
        Get
            Return ResourceManager.GetString("RESOURCE_IS_INACTIVE_TITLE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property RESOURCE_PERMISSION_DENIED_MOVE_FILE_TEXT() As String
        Get
            Return ResourceManager.GetString("RESOURCE_PERMISSION_DENIED_MOVE_FILE_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UNHANDLED_ERROR_ICON() As String
        Get
            Return ResourceManager.GetString("UNHANDLED_ERROR_ICON", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UNHANDLED_ERROR_TAGLINE() As String
        Get
            Return ResourceManager.GetString("UNHANDLED_ERROR_TAGLINE", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UNHANDLED_ERROR_TEXT() As String
        Get
            Return ResourceManager.GetString("UNHANDLED_ERROR_TEXT", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property UNHANDLED_ERROR_TITLE() As String
        Get
            Return ResourceManager.GetString("UNHANDLED_ERROR_TITLE", resourceCulture)
        End Get
    End Property
    Public Shared ReadOnly Property USER_NOT_LICENSED_MESSAGE() As String
        Get
            Return ResourceManager.GetString("USER_NOT_LICENSED_MESSAGE", resourceCulture)
        End Get
    End Property
End Class
