Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Rules
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
  Public Class FormController
      Inherits CanvasControllerBase

    Private _formService As IFormService = New FormServiceClient()

    ''' <summary>
    ''' Submits a form, then answers with the mapped submit result plus a freshly loaded copy of the
    ''' document.
    ''' </summary>
    <HttpPost()>
    Function Save(document As Document, entityId As Integer, formButtonID As Guid) As ActionResult

        ' The posted UI document is mapped to its service DTO before sending.
        Dim dto = Mapper.Map(Of DocumentDTO)(document)
        Dim req As New SubmitFormRequest() With {
                .Document = dto,
                .EntityID = entityId,
                .FormButtonID = formButtonID
            }

      Dim resp = _formService.SubmitForm(req)
      If resp.HasError Then RuleViolationManager.Throw(resp.Error)

      Dim formResp = Mapper.Map(Of EntityResponseUIO)(resp.Data)
      ' The reload uses the entity id, event name and context returned by the service, not the
      ' posted entityId, so it reflects the entity the submit acted on; ComponentID serves as the
      ' document GUID string.
      formResp.Document = GetDocument(document.ComponentID, resp.Data.EntityID, resp.Data.EventName, resp.Data.Context)

      Return JsonNet(formResp)
    End Function

    <HttpPost()>
    Function Validate(document As Document) As ActionResult

        Dim dto = Mapper.Map(Of DocumentDTO)(document)
      Dim req As New ValidateRequest() With {
        .Document = dto
      }

      Dim resp = _formService.ValidateForm(req)
      If resp.HasError Then RuleViolationManager.Throw(resp.Error)

      ' Flattens the validation result into camelCase flags and lists for the client; no document
      ' is reloaded here.
      Return JsonNetResult.GetResult(New With {
        .hasScriptAlerts = resp.Data.HasScriptAlerts,
        .hasScriptErrors = resp.Data.HasScriptErrors,
        .hasValidationErrors = resp.Data.HasValidationErrors,
        .scriptAlerts = resp.Data.ScriptAlerts,
        .scriptErrors = resp.Data.ScriptErrors,
        .validationErrors = resp.Data.ValidationErrors
      })
    End Function
  End Class
End Namespace
