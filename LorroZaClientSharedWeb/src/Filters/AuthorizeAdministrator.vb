' Action filter that, before an action runs, loads the current principal's user record from the
' user service. It throws RoleRequiredException unless the lookup succeeds and the user holds
' either administrator role.
Imports System.Web.Mvc
Imports Sydatra.Services
Imports LorroZa.Services
Imports LorroZa.Services.Security
Imports Sydatra.Client.Environment

Namespace Filters
Public Class AuthorizeAdministrator
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        Dim UserResponse As ServiceResponse(Of UserDTO) = DirectCast(New UserServiceClient(), IUserService).LoadUserByName(ClientEnvironment.PrincipalName)

        If UserResponse.HasError OrElse (Not UserResponse.Data.Roles.Contains("Administrators") AndAlso Not UserResponse.Data.Roles.Contains("System Administrators")) Then
            Throw New RoleRequiredException("administrator")
        End If
    End Sub

End Class
End Namespace
