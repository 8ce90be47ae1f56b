Imports System.ServiceModel
Imports Sydatra.Services

Namespace Canvas
	''' <summary>
	''' Each method passes its argument unchanged through the base class Invoke to the
	''' ICanvasService channel and returns the service response as received, without checking it.
	''' </summary>
	Public NotInheritable Class CanvasServiceClient
		Inherits ServiceClient(Of ICanvasService)
		Implements ICanvasService

		''' <summary>
		''' Load the Actual runtime Document, optionally factoring an active Session.
		''' </summary>
		''' <returns>An actual Document</returns>
		Function LoadActualDocument(ByVal req As DocumentRequest) As ServiceResponse(Of DocumentDTO) Implements ICanvasService.LoadActualDocument
			Return Invoke(Of ServiceResponse(Of DocumentDTO))(Function(service As ICanvasService) service.LoadActualDocument(req))
		End Function


        ''' <summary>
        ''' Load the Designer Document and create a new active Design Session.
        ''' </summary>
        ''' <returns>The Design Document or a Session it is associated with.</returns>
        Function LoadDesignDocument(ByVal docID As Guid) As ServiceResponse(Of DesignerDTO) Implements ICanvasService.LoadDesignDocument
			' Each call opens a new design session, which holds locks on its elements until
			' CloseDesignSession is called with its ID.
			Return Invoke(Of ServiceResponse(Of DesignerDTO))(Function(service As ICanvasService) service.LoadDesignDocument(docID))
		End Function

		''' <summary>
		''' Persists a Document to the correct storage retain its consistency and structure.
		''' </summary>
		''' <returns>The save ResponseType acknowledging the action.</returns>
		Function SaveDesignDocument(ByVal doc As DocumentDTO) As ServiceResponse(Of SaveResponse) Implements ICanvasService.SaveDesignDocument
			Return Invoke(Of ServiceResponse(Of SaveResponse))(Function(service As ICanvasService) service.SaveDesignDocument(doc))
		End Function

		''' <summary>
		''' Ends an active Design Session, removing all related locks on elements bound to the Session.
		''' </summary>
		''' <returns>The result of the close operation.</returns>
		Function CloseDesignSession(ByVal sessionID As Guid) As ServiceResponse Implements ICanvasService.CloseDesignSession
			' Releases every lock bound to the session; call it once per session opened by
			' LoadDesignDocument.
			Return Invoke(Of ServiceResponse)(Function(service As ICanvasService) service.CloseDesignSession(sessionID))
		End Function

		''' <summary>
		''' Makes the designer's saved draft of a Document the Document itself.
		''' </summary>
		''' <returns>The result of the commit.</returns>
		Function CommitDesignDocument(ByVal docID As Guid) As ServiceResponse Implements ICanvasService.CommitDesignDocument
			Return Invoke(Of ServiceResponse)(Function(service As ICanvasService) service.CommitDesignDocument(docID))
		End Function

		''' <summary>
		''' Drops the designer's uncommitted draft of a Document, back to the Document as last committed.
		''' </summary>
		''' <returns>The result of the revert.</returns>
		Function RevertDesignDocument(ByVal docID As Guid) As ServiceResponse Implements ICanvasService.RevertDesignDocument
			Return Invoke(Of ServiceResponse)(Function(service As ICanvasService) service.RevertDesignDocument(docID))
		End Function


	End Class
End Namespace
