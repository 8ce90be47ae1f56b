' An action filter attribute that stops a controller action unless the current user holds the
' listed privileges, throwing PrivilegeRequiredException otherwise. The privileges are tested
' before the action runs. By default one match is enough, and setting RequiresAll demands every
' one. Members of Administrators or System Administrators pass every check. Other users are tested
' privilege by privilege: Management is asked of the entity type service, and any other name
' fails.
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Client.Shared
Imports Sydatra.Services

Public Class RequiresPrivilege
    Inherits AuthorizeUser

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _entityTypeService As IEntityTypeService

    '***********************************************************************************************************
    'Constants
    '***********************************************************************************************************
    Public Const MANAGEMENT As String = "Management"

    '***********************************************************************************************************
    'Constructors
    '***********************************************************************************************************
    Public Sub New(ByVal ParamArray privileges As String())
        MyBase.New

        ' Each attribute instance keeps its own entity type client for the Management check.
        _entityTypeService = New EntityTypeServiceClient
        Me.RequiresAll = False
        Me.Privileges = privileges
    End Sub

    '***********************************************************************************************************
    'Properties
    '***********************************************************************************************************
    Public Property RequiresAll As Boolean

    Private Property Privileges As String()

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    Public Overrides Sub OnActionExecuting(context As System.Web.Mvc.ActionExecutingContext)
        Dim hasPrivilege As Boolean = False

        If RequiresAll Then
            hasPrivilege = Me.HasAll
        Else
            hasPrivilege = Me.HasAny
        End If

        If hasPrivilege = False Then Throw New PrivilegeRequiredException
    End Sub

    '***********************************************************************************************************
    'Methods
    '***********************************************************************************************************
    Private Function HasAny() As Boolean
        ' Stops at the first privilege that passes. With no privileges listed the result stays
        ' False, so the action is refused.
        Dim hasPrivilege As Boolean = False

        For Each privilege In Privileges
            If CheckPrivilege(privilege) Then
                hasPrivilege = True

                Exit For
            End If
        Next

        Return hasPrivilege
    End Function

    Private Function HasAll() As Boolean
        ' Starts True and stops at the first failing privilege, so an empty list passes. For
        ' example, with {"Management", "Reports"} a non-administrator who can manage still fails
        ' on "Reports", a name this filter does not match.
        Dim hasPrivilege As Boolean = True

        For Each privilege In Privileges
            If CheckPrivilege(privilege) = False Then
                hasPrivilege = False

                Exit For
            End If
        Next

        Return hasPrivilege
    End Function

    Private Function CheckPrivilege(ByVal privilege As String) As Boolean
        ' The administrator test runs first and is repeated for each privilege checked. The name
        ' is matched only when that test fails, and an unmatched name leaves False.
        Dim hasPrivilege As Boolean = HasAdministrate()

        If hasPrivilege = False Then
            Select Case privilege
                Case MANAGEMENT
                    hasPrivilege = HasManagement()
            End Select
        End If

        Return hasPrivilege
    End Function

    Private Function HasManagement() As Boolean
        Dim response = _entityTypeService.CanManageEntities()
        Dim hasPrivilege As Boolean = False

        ' A service error counts as no privilege rather than ending the request with that error.
        If response.HasError = False Then
            hasPrivilege = response.Data
        End If

        Return hasPrivilege
    End Function

    Private Function HasAdministrate() As Boolean
        ' A missing or disabled user never counts as an administrator, and either role name is
        ' enough.
        Return ClientEnvironment.User IsNot Nothing AndAlso _
                    ClientEnvironment.User.IsDisabled = False AndAlso _
                    (ClientEnvironment.User.Roles.Contains("Administrators") OrElse _
                     ClientEnvironment.User.Roles.Contains("System Administrators"))
    End Function
End Class
