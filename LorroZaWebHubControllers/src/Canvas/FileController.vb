Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Client.Shared
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Rules
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
  Public Class FileController
      Inherits CanvasControllerBase

    Private _canvasService As ICanvasService   = New CanvasServiceClient() 
    Private _formService As IFormService = New FormServiceClient()

    <HttpPost()>
    Function Create(document As Document, parentId As Integer, folderId As Integer, documentTypeId As Integer, documentName As String, uploadName As String) As ActionResult
      ' FilePath keeps only the file-name part of uploadName, so "sub\a.pdf" becomes the uploads
      ' directory followed by "\a.pdf".
      Dim req As New CreateFileRequest() With {
       .Document = Mapper.Map(Of DocumentDTO)(document),
       .ParentID = parentId,
       .FolderID = folderId,
       .DocTypeID = documentTypeId,
       .Name = documentName,
       .FilePath = $"{ClientEnvironment.UploadsDirectory}\{System.IO.Path.GetFileName(uploadName)}"
      }

      ' The document, parent, folder, type and name all travel in this one request.
      Dim resp = _formService.CreateFile(req)
      ' Throw raises a RuleViolation carrying the service error, so on failure nothing is mapped
      ' or returned.
      If resp.HasError Then RuleViolationManager.Throw(resp.Error)

      Dim fileResp = Mapper.Map(Of FileResponseUIO)(resp.Data)

      Return JsonNet(fileResp)
    End Function

    <HttpPost()>
    Function Edit(document As Document, fileId As Integer, documentTypeId? As Integer) As ActionResult
      ' documentTypeId is nullable and passed on as received, so an omitted type reaches the
      ' service as Nothing.
      Dim req As New EditFileRequest() With {
       .Document = Mapper.Map(Of DocumentDTO)(document),
       .FileID = fileId,
       .DocumentTypeID = documentTypeId
      }

      Dim resp = _formService.EditFile(req)
      If resp.HasError Then RuleViolationManager.Throw(resp.Error)

      Dim fileResp = Mapper.Map(Of FileResponseUIO)(resp.Data)

      Return JsonNet(fileResp)
    End Function

    <HttpPost()>
    Function GetCanvasDocument(documentId As String, Optional fileId? As Integer = Nothing) As ActionResult
      ' Guid.Parse throws a FormatException on a malformed id before any service is called. fileId
      ' may be Nothing, and then EntityID is Nothing.
      Dim canvasReq As New DocumentRequest() With {
       .DocumentID = Guid.Parse(documentId),
       .IsFile = True,
       .EntityID = fileId
      }

      Dim canvasResp = _canvasService.LoadActualDocument(canvasReq)
      If canvasResp.HasError Then RuleViolationManager.Throw(canvasResp.Error)

      ' The loaded document, not anything sent by the client, is what gets validated. That is why
      ' the load must succeed before this step.
      Dim req As New ValidateRequest() With {
       .Document = canvasResp.Data
      }

      Dim resp = _formService.ValidateForm(req)
      If resp.HasError Then RuleViolationManager.Throw(resp.Error)

      Dim validateResp = Mapper.Map(Of ValidateResponseUIO)(resp.Data)

      ' The reply pairs the loaded document, mapped back to the UI Document type, with its
      ' validation result. This lets the client show both from one call.
      Return JsonNetResult.GetResult(New With {
                                      .document = Mapper.Map(Of Document)(canvasResp.Data),
                                      .validateResponse = validateResp
                                     })
    End Function
  End Class
End Namespace
