' Action filter that asks the license service for the platform status before each action. It
' throws LicenseNotValidException when the call fails or the status is not valid. The check is
' skipped when either the controller class or the action method carries IgnoreLicenseCheck.
Imports LorroZa.Client.Shared
Imports System.Web.Mvc
Imports System.Reflection
Imports LorroZa.Web.Shared.Modules
Imports Sydatra.Services
Imports LorroZa.Services.Licensing

Public Class LicenseCheck
    Inherits ActionFilterAttribute

    Private _licenseService As ILicenseService

    Public Sub New()
        _licenseService = New LicenseServiceClient
    End Sub

    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        MyBase.OnActionExecuting(filterContext)
        If (Not (IgnoreLicenseCheck(filterContext))) Then
            Dim response = _licenseService.GetPlatformStatus
            ' A failed service call is reported with the service error's message, and an invalid
            ' license with the status message.
            If (response.HasError) Then Throw New LicenseNotValidException(response.Error.Message)
            If (Not response.Data.IsValid) Then Throw New LicenseNotValidException(response.Data.Message)
        End If
    End Sub

    Private Function IgnoreLicenseCheck(ByVal filterContext As System.Web.Mvc.ActionExecutingContext) As Boolean
        Return IsControllerIgnored(filterContext) OrElse IsMethodIgnored(filterContext)
    End Function

    Private Function IsControllerIgnored(ByVal filterContext As System.Web.Mvc.ActionExecutingContext) As Boolean
        Return (Not (filterContext.Controller.GetType.GetCustomAttribute(Of IgnoreLicenseCheck)() Is Nothing))
    End Function

    Private Function IsMethodIgnored(ByVal filterContext As System.Web.Mvc.ActionExecutingContext) As Boolean
        ' The action's method is looked up by name, ignoring case, and by its parameter types, so
        ' overloads resolve to the method being run. The search uses the controller's runtime
        ' type.
        Dim parameters = filterContext.ActionDescriptor.GetParameters.Select(Function(o) o.ParameterType).ToList()
        Return (Not (filterContext.Controller.GetType.GetMethod(filterContext.ActionDescriptor.ActionName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase, Nothing, parameters.ToArray, Nothing).GetCustomAttribute(Of IgnoreLicenseCheck)() Is Nothing))
    End Function

End Class
