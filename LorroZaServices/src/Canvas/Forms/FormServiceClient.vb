' Implements IFormService on the client side by forwarding every operation through the inherited
' Invoke of ServiceClient(Of IFormService). Each method builds a lambda that receives an
' IFormService instance from Invoke and calls the same-named operation with the caller's arguments
' unchanged, and the ServiceResponse that Invoke returns is passed straight back. The class keeps
' no state of its own and needs no call order, since whatever surrounds the call is decided by
' Invoke rather than here. A new service operation needs a matching method here following the same
' one-line pattern.
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Canvas.Forms

    ''' <summary>
    ''' The service client for calling Canvas services.
    ''' </summary>
    Public NotInheritable Class FormServiceClient
        Inherits ServiceClient(Of IFormService)
        Implements IFormService

        ''' <summary>
        ''' All FormInfoRequest fields are nullable, so a caller may fill only the identifiers it
        ''' has; req is captured by the lambda and forwarded as is.
        ''' </summary>
        Public Function GetFormInfo(req As FormInfoRequest) As ServiceResponse(Of FormInfoDTO) Implements IFormService.GetFormInfo
            Return Invoke(Function(service As IFormService) service.GetFormInfo(req))
        End Function

        ''' <summary>
        ''' viewID and text are captured by the lambda, so the values at call time are forwarded;
        ''' nothing here trims or checks text.
        ''' </summary>
        Public Function QueryUsers(ByVal viewID As Integer, ByVal text As String) As ServiceResponse(Of UserResults) Implements IFormService.QueryUsers
            Return Invoke(Function(service As IFormService) service.QueryUsers(viewID, text))
        End Function

        Public Function QueryEntities(ByVal viewID As Integer, ByVal text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryEntities
            Return Invoke(Function(service As IFormService) service.QueryEntities(viewID, text))
        End Function

        ''' <summary>
        ''' Keyed by the child type rather than a view, unlike QueryEntities, yet it returns the
        ''' same EntityResults type.
        ''' </summary>
        Public Function QueryParents(ByVal childTypeID As Integer, ByVal text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryParents
            Return Invoke(Function(service As IFormService) service.QueryParents(childTypeID, text))
        End Function

        ''' <summary>
        ''' Check HasValidationErrors on the result rather than ValidationErrors directly, because
        ''' it also handles a Nothing collection.
        ''' </summary>
        Public Function SubmitForm(ByVal req As SubmitFormRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.SubmitForm
            Return Invoke(Function(service As IFormService) service.SubmitForm(req))
        End Function

        Public Function CreateFile(req As CreateFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.CreateFile
            Return Invoke(Function(service As IFormService) service.CreateFile(req))
        End Function

        Public Function EditFile(req As EditFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.EditFile
            Return Invoke(Function(service As IFormService) service.EditFile(req))
        End Function

        Public Function CreateEntity(ByVal req As CreateEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.CreateEntity
            Return Invoke(Function(service As IFormService) service.CreateEntity(req))
        End Function

        Public Function EditEntity(req As EditEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.EditEntity
            Return Invoke(Function(service As IFormService) service.EditEntity(req))
        End Function

        Public Function CreateListData(req As CreateListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.CreateListData
            Return Invoke(Function(service As IFormService) service.CreateListData(req))
        End Function

        Public Function EditListData(req As EditListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.EditListData
            Return Invoke(Function(service As IFormService) service.EditListData(req))
        End Function

        ''' <summary>
        ''' Unlike the create and edit list operations, this returns a TaskDTO rather than a
        ''' ListDataResponse.
        ''' </summary>
        Public Function DeleteListData(req As DeleteListDataRequest) As ServiceResponse(Of TaskDTO) Implements IFormService.DeleteListData
            Return Invoke(Function(service As IFormService) service.DeleteListData(req))
        End Function

        ''' <summary>
        ''' ValidateRequest adds nothing to SubmitRequest, so only its Document is sent, and
        ''' ValidateResponse carries only the inherited fields.
        ''' </summary>
        Public Function ValidateForm(req As ValidateRequest) As ServiceResponse(Of ValidateResponse) Implements IFormService.ValidateForm
            Return Invoke(Function(service As IFormService) service.ValidateForm(req))
        End Function

    End Class

End Namespace
