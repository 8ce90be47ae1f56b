Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas

Namespace Services.Canvas

  Friend NotInheritable Class ElementService
    Inherits ServiceHost(Of IElementService, ElementService)
    Implements IElementService

#Region " CID-based Operations "

    <SessionOperation()>
    Friend Function GetCachedData(ByVal req As ElementRequest) As ServiceResponse(Of ElementDTO) Implements IElementService.GetCachedData

      'Load the document
      Dim doc As CanvasDocument = LoadDocument(req.DocumentID)

      'Find the element
      Dim ele As CachedElement = _
        New CanvasState(doc).Content.GetElement(Of CachedElement)(req.ElementID)

      If ele Is Nothing Then Throw New ServiceException( _
        2, My.Resources.CANVAS_ELEMENT_NOT_FOUND)

      'Create the ctx
      Dim ctx As New CanvasContext(req.DocumentID, req.EntityID, 0)
      If req.Refresh Then ele.ClearCache(ctx)

      ele.LoadCachedData(ctx, req.Values)

      'Get the DTO
      Dim dto As ElementDTO = CanvasConverter.Convert(ele)

      'Rollback
      CoreTransaction.Rollback(True)

      'Return the DTO
      Return New ServiceResponse(Of ElementDTO)(dto)

    End Function

#End Region

#Region " Design-based Operations "

    <SessionOperation(CommitOnEntry:=True)>
    Friend Function CreateDesignElements(req As CreateElementsRequest) As ServiceResponse(Of LorroZa.Services.Canvas.ElementCollection) Implements IElementService.CreateDesignElements

      'Create the collection
      Dim collection As New LorroZa.Services.Canvas.ElementCollection

      'Check if we need to persist a session
      Dim sess As CanvasSession = Nothing : Dim persist As Boolean = False

      'Loop through the elements
      For Each dto As ElementDTO In req.Elements

        'Convert
        Dim e As Element = CanvasConverter.Convert(dto)

        'Reset?
        If req.Reset Then
          e.ResetDesign()
        End If

        'Load the design
        e.LoadDesign()

        'Save to the session?
        If e.IsDestroyable Then

          If sess Is Nothing Then
            'Return the session
            sess = CanvasSession.Load(req.SessionID)

            'Does it exist?
            If sess Is Nothing Then
              sess = New CanvasSession(req.SessionID, req.DocumentID)
              persist = True
            End If
          End If

          'Add the element
          If Not sess.Elements.ContainsKey(e.ID) Then
            sess.Elements(e.ID) = e
          End If

        End If

        'Convert to DTO and add to the collection
        collection.Add(CanvasConverter.Convert(e))

      Next

      'Persist the session?
      If persist Then sess.Persist()

      'Create response
      Return New ServiceResponse(Of LorroZa.Services.Canvas.ElementCollection)(collection)

    End Function

    <SessionOperation(CommitOnEntry:=True)>
    Friend Function InitDesignElements(elements As LorroZa.Services.Canvas.ElementCollection) As ServiceResponse(Of LorroZa.Services.Canvas.ElementCollection) Implements IElementService.InitDesignElements

      'Load the design of each element placed in the designer
      Dim collection As New LorroZa.Services.Canvas.ElementCollection
      For Each dto As ElementDTO In elements
        Dim e As Element = CanvasConverter.Convert(dto)
        e.LoadDesign()
        collection.Add(CanvasConverter.Convert(e))
      Next

      Return New ServiceResponse(Of LorroZa.Services.Canvas.ElementCollection)(collection)

    End Function

    <SessionOperation()>
    Friend Function DeleteDesignElements(req As DeleteElementsRequest) As ServiceResponse Implements IElementService.DeleteDesignElements

      'Get the session
      Dim sess As CanvasSession = Nothing

      'Loop through the elements requested
      For Each dto In req.Elements
        Dim e As Element = CanvasConverter.Convert(dto)

        'Make sure the element is not persistable
        If e.IsDestroyable Then
          e.Destroy()

          'Do we already have a session?
          If sess Is Nothing Then
            sess = CanvasSession.Load(req.SessionID)
          End If

          'If we have an actual session, delete the element
          If Not sess Is Nothing Then
            sess.Elements.Remove(e.ID)
          End If

        End If

      Next

      'Create response
      Return ServiceResponse.OK

    End Function

    <SessionOperation()>
    Friend Function ValidateElement(ByVal dto As ElementDTO) As ServiceResponse(Of ElementDTO) Implements IElementService.ValidateElement

      'Convert the element
      Dim e As Element = CanvasConverter.Convert(dto)

      'Validate only (no need to enforce relationships since the element is new)
      e.ValidateDesign()

      'Convert back
      Dim out As ElementDTO = CanvasConverter.Convert(e)

      'Exit
      Return New ServiceResponse(Of ElementDTO)(out)

    End Function

#End Region

    Private Shared Function LoadDocument(ByVal docID As Guid) As CanvasDocument

      'Retrieve the document
      Dim doc As CanvasDocument = CanvasDocument.Load(docID)

      'Check
      If doc Is Nothing Then Throw New ServiceException( _
          1, My.Resources.CANVAS_DOCUMENT_NOT_FOUND).AddTag("ID", docID.ToString)

      'Return
      Return doc


    End Function

  End Class

End Namespace
