Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LorroZa.Web.Resources", GetType(Resources).Assembly)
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
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public ReadOnly Property Error_ProcessStatusInUseByDecision() As String
            Get
                Return ResourceManager.GetString("Error_ProcessStatusInUseByDecision", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Error_ProcessStatusInUseByEntity() As String
            Get
                Return ResourceManager.GetString("Error_ProcessStatusInUseByEntity", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Error_RepositoryNotConfigured() As String
            Get
                Return ResourceManager.GetString("Error_RepositoryNotConfigured", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property HTTP_REQUEST_VALIDATION_ERR_MSG() As String
            Get
                Return ResourceManager.GetString("HTTP_REQUEST_VALIDATION_ERR_MSG", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Inaccessible_Inactive() As String
            Get
                Return ResourceManager.GetString("Inaccessible_Inactive", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Inaccessible_NotFound() As String
            Get
                Return ResourceManager.GetString("Inaccessible_NotFound", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Inaccessible_RecycleBin() As String
            Get
                Return ResourceManager.GetString("Inaccessible_RecycleBin", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Unauthorized_PermissionDenied() As String
            Get
                Return ResourceManager.GetString("Unauthorized_PermissionDenied", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property Unauthorized_Read() As String
            Get
                Return ResourceManager.GetString("Unauthorized_Read", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
