' Proxy for the document type service. Each method wraps the same-named IDocumentTypeService call
' in a lambda for the inherited Invoke and returns its response unchanged. Document types travel
' as DocumentTypeDTO objects. Deletes and single loads take an Integer ID, and batch loads take an
' IntegerCollection.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Services.DocumentTypes

Namespace DocumentTypes

    Public NotInheritable Class DocumentTypeServiceClient
        Inherits ServiceClient(Of IDocumentTypeService)
        Implements IDocumentTypeService

#Region " Public Methods "

        ''' <summary>
        ''' The response value is a nullable Integer, unlike SaveDocumentType, whose response
        ''' carries no value.
        ''' </summary>
        Public Function AddDocumentType(docType As DocumentTypeDTO) As ServiceResponse(Of Integer?) Implements IDocumentTypeService.AddDocumentType
            Return Me.Invoke(Function(service) service.AddDocumentType(docType))
        End Function

        Public Function DeleteDocumentType(docTypeID As Integer) As ServiceResponse Implements IDocumentTypeService.DeleteDocumentType
            Return Me.Invoke(Function(service) service.DeleteDocumentType(docTypeID))
        End Function

        ''' <summary>
        ''' parentID and folderID are forwarded in that order, so swapping the arguments changes the
        ''' request.
        ''' </summary>
        Public Function LoadDefault(parentID As Integer, folderID As Integer) As ServiceResponse(Of DocumentTypeDTO) Implements IDocumentTypeService.LoadDefault
            Return Me.Invoke(Function(service) service.LoadDefault(parentID, folderID))
        End Function

        Public Function LoadDocumentType(docTypeID As Integer) As ServiceResponse(Of DocumentTypeDTO) Implements IDocumentTypeService.LoadDocumentType
            Return Me.Invoke(Function(service) service.LoadDocumentType(docTypeID))
        End Function

        ''' <summary>
        ''' Loads several types in one call and answers with a DocumentTypeCollection.
        ''' </summary>
        Public Function LoadDocumentTypes(docTypeIDs As IntegerCollection) As ServiceResponse(Of DocumentTypeCollection) Implements IDocumentTypeService.LoadDocumentTypes
            Return Me.Invoke(Function(service) service.LoadDocumentTypes(docTypeIDs))
        End Function

        Public Function SaveDocumentType(docType As DocumentTypeDTO) As ServiceResponse Implements IDocumentTypeService.SaveDocumentType
            Return Me.Invoke(Function(service) service.SaveDocumentType(docType))
        End Function

#End Region

    End Class

End Namespace
