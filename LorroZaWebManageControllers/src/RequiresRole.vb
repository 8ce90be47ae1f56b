Imports Sydatra.Client.Shared
Imports Sydatra.Client.Shared.Web.Filters
Imports LorroZa.Client.Shared

Imports System.Web.SessionState
Imports System.Web.Mvc
Imports System.Web.Mvc.Filters
Imports System.Web.Mvc.Html

''' <summary>
''' An attribute used to signal that the decorated method requires administrator
''' rights.
''' </summary>
Public Class RequiresRole
    Inherits LorroZa.Client.Shared.Web.Filters.AuthorizeUser

    ''' <summary>
    ''' Role names the attribute can be given. The user roles actually checked are the different
    ''' strings "Administrators" and "System Administrators".
    ''' </summary>
    Public Const ADMINISTRATOR As String = "Administrator"
    Public Const SYSTEM_ADMINISTRATOR As String = "SystemAdministrator"

#Region " Fields "

    Private _Roles As String()

#End Region

#Region " Constructors "

    Public Sub New(ByVal ParamArray roles() As String)
        Me.Roles = roles
    End Sub

#End Region

#Region " Properties "

    Private Property Roles() As String()
        Get
            Return Me._Roles
        End Get
        Set(ByVal value As String())
            Me._Roles = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' No check is made when the action or its controller carries RequiresPrivilege. Otherwise the
    ''' first matching case decides. ADMINISTRATOR in the list admits both administrators and system
    ''' administrators, so it takes precedence when both constants are listed. If neither constant
    ''' is listed, hasAccess stays false. On denial the exception names only the first listed role.
    ''' </summary>
    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        Dim hasAccess As Boolean = False
        If Not Me.RequiresPrivilege(filterContext) Then
            Select Case True
                Case Me.Roles.Contains(ADMINISTRATOR)
                    hasAccess = IsAdministrator() OrElse IsSystemAdministrator()
                Case Me.Roles.Contains(SYSTEM_ADMINISTRATOR)
                    hasAccess = IsSystemAdministrator()
            End Select

            If Not hasAccess Then
                Throw New RoleRequiredException(Me.Roles(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' A missing or disabled user never counts, whatever roles it holds.
    ''' </summary>
    Private Function IsAdministrator() As Boolean
        Return ClientEnvironment.User IsNot Nothing AndAlso Not ClientEnvironment.User.IsDisabled AndAlso
            ClientEnvironment.User.Roles.Contains("Administrators")
    End Function

    Private Function IsSystemAdministrator() As Boolean
        Return ClientEnvironment.User IsNot Nothing AndAlso Not ClientEnvironment.User.IsDisabled AndAlso
            ClientEnvironment.User.Roles.Contains("System Administrators")
    End Function

    ''' <summary>
    ''' The second argument True makes the lookup include inherited attributes, so RequiresPrivilege
    ''' on a base controller class also exempts the action.
    ''' </summary>
    Private Function RequiresPrivilege(ByVal filterContext As ActionExecutingContext) As Boolean
        Return (filterContext.ActionDescriptor.IsDefined(GetType(RequiresPrivilege), True) OrElse
                filterContext.ActionDescriptor.ControllerDescriptor.IsDefined(GetType(RequiresPrivilege), True))
    End Function

#End Region

End Class
