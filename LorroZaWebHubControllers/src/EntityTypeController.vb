Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Services.EntityTypes
Imports Sydatra.Services
Imports LorroZa.Web.Hub

''' <summary>
''' Administrators delete an entity type by id through a POST action backed by an entity type
''' service client created in the constructor; a response flagged with an error is passed to
''' RuleViolationManager.Throw.
''' </summary>
<IgnoreLicenseCheck> _
Public Class EntityTypeController
    Inherits HubAreaController

    Private _entityTypeService As IEntityTypeService

    Public Sub New()
        _entityTypeService = New EntityTypeServiceClient()
    End Sub


#Region " Actions "
    <IgnoreLicenseCheck> _
    <AuthorizeAdministrator> _
    <HttpPost> _
    Public Function Delete(id As Integer) As ActionResult
        Dim response As ServiceResponse = _entityTypeService.DeleteEntityType(id)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' Reached when the service reports no error; the client gets only a 200 status.
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function
#End Region

#Region " JSON Methods "

#End Region

#Region " Private Methods "

#End Region

End Class
