' Manages users in bulk through a user service client: it edits disabled state and license type,
' deletes users, and fetches login data. Edits and deletes reply with a TaskStart carrying the
' task ID the service returns, while GetLoginData returns the service's data directly. Errors go
' to RuleViolationManager.Throw.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.Collections
Imports Sydatra.Services.CrossCutting
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.Security
Imports Sydatra.Client.Web.Filters
Imports LorroZa.Services.Logging
Imports LorroZa.Client.Shared.Web.Filters

Public Class UsersController
    Inherits ManageAreaController
    Private ReadOnly UserService As IUserService = New UserServiceClient()


    <HttpGet>
    Function Index() As ActionResult

        Dim result = New With {
            .viewStateId = QueryUtility.GetViewStateId("Users")
        }

        Return JsonNetResult.GetResult(result)
    End Function


    <HttpPost>
    Function BulkEdit(ids As List(Of Integer), disabled As Boolean?, licensed As UserLicenseType?) As ActionResult

        ' disabled and licensed are nullable and passed through unchanged, so a request may carry
        ' either one, both or neither.
        Dim request = New SetPropertiesRequest With {
            .IsDisabled = disabled,
            .LicenseType = licensed,
            .UserIDs = New IntegerCollection(ids)
        }

        Dim result = UserService.SetProperties(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpDelete>
    Function Delete(ids As List(Of Integer)) As ActionResult

        ' RemoveReferences is always True for user deletion, as in the group delete.
        Dim request = New DeleteUsersRequest With {
            .UserIDs = New IntegerCollection(ids),
            .RemoveReferences = True
        }

        Dim result = UserService.DeleteUsers(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function
    <HttpPost>
    Function GetLoginData(userIds As List(Of Integer), cutoff As Long, months As Integer?) As ActionResult
        ' A missing userIds list becomes an empty list, so the IntegerCollection is always built
        ' from a list instance.
        Dim ids As New List(Of Integer)
        If userIds IsNot Nothing Then
            ids = userIds
        End If

        Dim request = New UserLoginsRequest With {
            .UserIDs = New IntegerCollection(ids),
            .Cutoff = DateTimeOffset.FromUnixTimeMilliseconds(cutoff).DateTime,
            .Months = months
        }

        Dim result = UserService.GetUserLogins(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(result.Data)
    End Function
End Class
