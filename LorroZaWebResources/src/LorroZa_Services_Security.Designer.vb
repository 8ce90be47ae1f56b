Option Strict On
Option Explicit On

Imports System


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Public Class LorroZa_Services_Security
    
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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LorroZa.Web.Resources.LorroZa_Services_Security", GetType(LorroZa_Services_Security).Assembly)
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
    
    Public Shared ReadOnly Property GeneralError() As String
        Get
            Return ResourceManager.GetString("GeneralError", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IGroupService_7() As String
        Get
            Return ResourceManager.GetString("IGroupService_7", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ILoginService_5() As String
        Get
            Return ResourceManager.GetString("ILoginService_5", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property ILoginService_6() As String
        Get
            Return ResourceManager.GetString("ILoginService_6", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_3() As String
        Get
            Return ResourceManager.GetString("IPasswordService_3", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_4() As String
        Get
            Return ResourceManager.GetString("IPasswordService_4", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_Description_ChangePassword() As String
        Get
            Return ResourceManager.GetString("IPasswordService_Description_ChangePassword", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_Description_ResetPasswordRequest() As String
        Get
            Return ResourceManager.GetString("IPasswordService_Description_ResetPasswordRequest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_Success_ResetPassword() As String
        Get
            Return ResourceManager.GetString("IPasswordService_Success_ResetPassword", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IPasswordService_Success_ResetPasswordRequest() As String
        Get
            Return ResourceManager.GetString("IPasswordService_Success_ResetPasswordRequest", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_0() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_0", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_1() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_1", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_11() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_11", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_2() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_2", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_3() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_3", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_4() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_4", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_5() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_5", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_6() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_6", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_Success_AccountApproval() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_Success_AccountApproval", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_Success_ApprovalNotRequired() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_Success_ApprovalNotRequired", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_Success_ApprovalRequired() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_Success_ApprovalRequired", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_Success_EmailVerification() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_Success_EmailVerification", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IRegistrationService_Success_ResendVerification() As String
        Get
            Return ResourceManager.GetString("IRegistrationService_Success_ResendVerification", resourceCulture)
        End Get
    End Property
    
    Public Shared ReadOnly Property IUserService_15() As String
        Get
            Return ResourceManager.GetString("IUserService_15", resourceCulture)
        End Get
    End Property
End Class
