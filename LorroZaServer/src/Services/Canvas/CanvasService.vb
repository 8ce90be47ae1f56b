' Serves canvas documents both for display and for the designer. Loading an actual document builds
' a CanvasContext for the requested entity, rejects entities that are inactive or deleted, applies
' CanvasDynamics and then loads the content. Design calls work on the user's draft through
' CanvasState(doc, True): loading hands out a new session ID, saving validates the content and
' writes the draft, committing copies the draft into the document, and reverting rewrites the
' draft from the committed XML. Successful saves, and commits that report a change, clear the
' report and script reference caches.
Imports System.Linq
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Logging
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Reports
Imports LorroZa.Services.Canvas

Namespace Services.Canvas

    Friend NotInheritable Class CanvasService
        Inherits ServiceHost(Of ICanvasService, CanvasService)
        Implements ICanvasService

#Region " Base Class Overrides "

        ''' <summary>
        ''' Registers the converter and adds every ElementDTO-derived type from assemblies marked
        ''' with CanvasServiceAssemblyAttribute as a known type of ElementDTO.
        ''' </summary>
        Protected Overrides Sub InitService()
            CanvasConverter.Register()

            For Each it In AssemblyLoader.List(Of CanvasServiceAssemblyAttribute)()
                'Adds types to DataTransfer object as data group list serves the same purpose as xml data mappings
                For Each t In it.GetTypes(Of ElementDTO)()
                    'A little confusing naming this "ElementDTO" when all object types derive from ElementDTO
                    ElementDTO.AddKnownType(t)
                Next
            Next

        End Sub

#End Region

#Region " Implementation of ICanvasService "

        <SessionOperation()>
        Friend Shadows Function LoadActualDocument(ByVal req As DocumentRequest) As ServiceResponse(Of DocumentDTO) Implements ICanvasService.LoadActualDocument

            ' The stopwatch is used only for the debug timing log.
            Dim watch = Stopwatch.StartNew()

            Dim doc = LoadDocument(req.DocumentID)
            Dim state As CanvasState = New CanvasState(doc)

            Dim ctx As CanvasContext
            ' A file request without an entity resolves against the file entity type with no row.
            If req.IsFile AndAlso Not req.EntityID.HasValue Then
                ctx = New CanvasContext(req.DocumentID, File.GetEntityType(), Nothing)
            Else
                ctx = New CanvasContext(req.DocumentID, req.EntityID, req.RowID)
            End If

            Dim entity = ctx.GetEntity()
            ' When no entity is found, the check is skipped. Otherwise an inactive entity raises
            ' ENTITY_INACTIVE if InActive is set, and ENTITY_DELETED if not.
            If entity IsNot Nothing AndAlso Not entity.IsActive Then
                If entity.InActive Then
                    Throw New ServiceException(ServiceException.ENTITY_INACTIVE, "{0} is not active.", entity.Name)
                Else
                    Throw New ServiceException(ServiceException.ENTITY_DELETED, "{0} is in the Recycle Bin.", entity.Name)
                End If
            End If

            'dynamic for actual canvas
            CanvasDynamics.Apply(ctx, state, req)

            ' LoadActual runs after the dynamics so the content is loaded with the variables just
            ' set.
            state.Content.LoadActual(ctx)

            'Return ElementDTOs
            Dim dto = CanvasConverter.Convert(state.Content)
            ' This echoes the request's EntityID, which is Nothing for a file request even though
            ' the context used the file entity type.
            dto.EntityID = req.EntityID

            If Log.IsDebugEnabled Then Log.DebugFormat("Canvas loaded. ({0:n0} ms)", watch.ElapsedMilliseconds)
            Return New ServiceResponse(Of DocumentDTO)(dto)

        End Function

        <SessionOperation()>
        Friend Shadows Function LoadDesignDocument(ByVal docID As Guid) As ServiceResponse(Of DesignerDTO) Implements ICanvasService.LoadDesignDocument

            ' The designer data comes from the document itself, while the element content comes
            ' from the draft state.
            Dim doc = LoadDocument(docID)
            Dim dto = doc.GetDesigner()

            ' The designer works on the user's draft where one is saved (CommitDesignDocument).
            Dim state As CanvasState = New CanvasState(doc, True)
            state.Content.LoadDesign()
            ' Each load gets a new session ID, which SaveDesignDocument and CloseDesignSession
            ' later use to find the session.
            state.Content.SessionID = Guid.NewGuid()

            'Return ElementDTOs
            dto.Document = CanvasConverter.Convert(state.Content)

            Return New ServiceResponse(Of DesignerDTO)(dto)
        End Function

        <SessionOperation()>
        Friend Shadows Function SaveDesignDocument(ByVal src As DocumentDTO) As ServiceResponse(Of SaveResponse) Implements ICanvasService.SaveDesignDocument

            Dim rsp As SaveResponse = New SaveResponse
            ' Each validation step adds its errors to rsp rather than stopping, so all problems
            ' are reported together.
            Dim doc = CanvasConverter.Convert(src)

            'Validate document
            If Not doc.IsAllowed() Then
                rsp.AddError(My.Resources.CANVAS_ELEMENTS_NOT_ALLOWED)
            End If

            If Not doc.Elements.SaveDesign() Then
                rsp.AddError(My.Resources.CANVAS_ELEMENTS_NOT_VALID)
            End If

            doc.Variables.SaveDesign(rsp)

            ' When there are errors nothing is saved; the converted document goes back to the UI
            ' alongside them.
            If rsp.HasSaveErrors Then
                'Problems with 1 or more objects / variables, return objects to UI
                rsp.Document = CanvasConverter.Convert(doc)
            Else
                'Update & save values
                Dim state As CanvasState = New CanvasState(LoadDocument(src.ID), True)
                ' Saves to the user's draft, compared with the draft (or the document where there is
                ' none yet); HasChanged reports the result of Save.
                rsp.HasChanged = state.Save(doc)

                'From AddNewMode "ok"
                Dim session = CanvasSession.Load(src.SessionID.Value)
                ' The session is deleted after a successful save, but unlike CloseDesignSession,
                ' its elements are not destroyed first.
                If session IsNot Nothing Then session.Delete()
                ReportReferenceCache.Instance.ClearReferencesFromCanvas()

                ScriptReferenceCache.Instance.ClearReferencesFromCanvas()

            End If

            Return New ServiceResponse(Of SaveResponse)(rsp)

        End Function

        <SessionOperation()>
        Friend Function CloseDesignSession(ByVal sessionID As Guid) As ServiceResponse Implements ICanvasService.CloseDesignSession

            ' An unknown session ID is a no-op that still returns OK. Destroyable elements are
            ' destroyed before the session is deleted.
            Dim session = CanvasSession.Load(sessionID)
            If session IsNot Nothing Then
                For Each element As Element In session.Elements.Values
                    If element.IsDestroyable Then element.Destroy()
                Next
                session.Delete()
            End If

            Return ServiceResponse.OK

        End Function

        ''' <summary>
        ''' The user's draft becomes the document's content; the draft then equals it.
        ''' </summary>
        <SessionOperation()>
        Friend Function CommitDesignDocument(ByVal docID As Guid) As ServiceResponse Implements ICanvasService.CommitDesignDocument

            Dim state As CanvasState = New CanvasState(LoadDocument(docID), True)
            ' The reference caches are cleared only when SetContent reports that the content
            ' changed.
            If state.Document.SetContent(state.Content) Then
                ReportReferenceCache.Instance.ClearReferencesFromCanvas()
                ScriptReferenceCache.Instance.ClearReferencesFromCanvas()
            End If

            Return ServiceResponse.OK

        End Function

        ''' <summary>
        ''' The user's draft goes back to the document's content as last committed.
        ''' </summary>
        <SessionOperation()>
        Friend Function RevertDesignDocument(ByVal docID As Guid) As ServiceResponse Implements ICanvasService.RevertDesignDocument

            Dim doc = LoadDocument(docID)
            ' The draft is overwritten with content parsed from the committed XML; the reference
            ' caches are not cleared here.
            Call New CanvasState(doc, True).Save(DocumentContent.FromXML(doc.ContentXML))

            Return ServiceResponse.OK

        End Function

        ''' <summary>
        ''' Every document operation loads through here, so a missing ID raises DocumentNotFound
        ''' tagged with that ID.
        ''' </summary>
        Private Shared Function LoadDocument(ByVal docID As Guid) As CanvasDocument
            Dim doc = CanvasDocument.Load(docID)
            If doc Is Nothing Then
                Throw New ServiceException(ICanvasService.Error.DocumentNotFound, My.Resources.CANVAS_DOCUMENT_NOT_FOUND).AddTag("ID", docID.ToString())
            End If
            Return doc
        End Function

#End Region

    End Class

End Namespace
