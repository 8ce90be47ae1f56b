' Saves list-data rows attached to an entity through a list-data form that belongs to an explorer
' folder. Create and Edit share one shape: commit what is pending, open a new session and
' transaction, and check that the folder's form allows the action and that the user may update the
' entity. They then submit the form, run rules, and flush the extension DAO before the canvas
' context. Any failure rolls back the transaction, and a unique-constraint violation from the
' database becomes per-field validation errors on the response through HandleUniqueViolation.
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Rules
Imports LorroZa.Server.Security

Namespace Services.Canvas.Forms
Friend NotInheritable Class FormListData
    Inherits FormBase

    ''' <summary>
    ''' A unique-constraint violation still returns a response, with ValidationErrors filled and no
    ''' EntityID or RowID set.
    ''' </summary>
    Friend Shared Function Create(req As CreateListDataRequest) As ServiceResponse(Of ListDataResponse)
        Dim rsp As New ListDataResponse
        Dim doc As DocumentContent = Nothing

        ' apply changes immediately
        CoreTransaction.Commit()

        Try
            ' write changes to the database
            Using sess As New CoreSession
                Try
                    Using tran As New CoreTransaction
                    Try

                        ' Checked before the document is converted or the entity loaded, so a form
                        ' that forbids creation fails early.
                        If LoadForm(req.FolderID).IsCreateAllowed = False Then Throw New ServiceException(
                            ErrorCodes.ExplorerDataCannotCreate, "Creating new list items is not allowed on this form.")

                        doc = Convert(req.Document)
                        Dim ext = LoadExtension(req.ExtensionID)
                        Dim ent = LoadEntity(req.EntityID)
                        CheckStatus(ent)

                        If ent.ACL.HasPermissions(CorePermissions.Update) = False Then Throw New ServiceException(
                            ErrorCodes.PermissionDenied, "You do not have permission to create list data.")

                        ' Unlike Edit, the context gets no row ID, since the row does not exist
                        ' yet.
                        Dim ctx As ICanvasContext = New CanvasContext(req.Document.ID, ent)
                        Dim dao = ctx.GetDAO(ext)

                        Dim frmScript = New FormScript(RuleEvent.ListItem.Create)
                        ' Built before anything is submitted, and AddChanges runs only after both
                        ' flushes have succeeded.
                        Dim entState = New EntityState(ent)

                        SubmitForm(rsp, frmScript, doc, ctx)

                        ' A submission that left the DAO unchanged is refused, because there would
                        ' be no row to insert.
                        If dao.HasChanges = False Then Throw New ServiceException(
                            ErrorCodes.CanvasListDataRequired, My.Resources.CANVAS_LIST_DATA_REQUIRED)

                        ExecuteRules(rsp, frmScript, doc, ctx, Nothing, ext.Id)
                        ' The DAO is flushed before the context, and the row ID is read only after
                        ' this flush.
                        dao.Flush()
                        ctx.Flush()

                        rsp.EntityID = ent.Id
                        rsp.RowID = dao.RowID
                        entState.AddChanges(rsp)
                    Catch
                        ' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
                        CoreTransaction.Rollback()
                        Throw
                    End Try
                    End Using
                Catch ex As RollbackException
                End Try
            End Using
        Catch ex As DatabaseException When ex.Code = DataErrorCode.UniqueConstraintViolation
            ' The inner handler has already rolled back and rethrown, so this turns the failure
            ' into field errors on a normal response.
            HandleUniqueViolation(doc, rsp)
        End Try

        Return New ServiceResponse(Of ListDataResponse)(rsp)
    End Function

    Friend Shared Function Edit(req As EditListDataRequest) As ServiceResponse(Of ListDataResponse)
        Dim rsp As New ListDataResponse
        Dim doc As DocumentContent = Nothing

        ' apply changes immediately
        CoreTransaction.Commit()

        Try
            ' write changes to the database
            Using sess As New CoreSession
                Try
                    Using tran As New CoreTransaction
                    Try

                        If LoadForm(req.FolderID).IsUpdateAllowed = False Then Throw New ServiceException(
                            ErrorCodes.ExplorerDataCannotUpdate, "Editing list items is not allowed on this form.")

                        doc = Convert(req.Document)
                        Dim ext = LoadExtension(req.ExtensionID)
                        Dim ent = LoadEntity(req.EntityID)
                        CheckStatus(ent)

                        If ent.ACL.HasPermissions(CorePermissions.Update) = False Then Throw New ServiceException(
                            ErrorCodes.PermissionDenied, "You do not have permission to edit list data.")

                        Dim ctx As ICanvasContext = Nothing
                        ' With more than one row, the same submitted document is applied to every
                        ' row and SubmitForm is told it is a batch.
                        Dim isBatch = req.RowIDs.Count > 1
                        Dim entState = New EntityState(ent)

                        For Each rowID In req.RowIDs
                            ' The first row gets a fresh context, and each later row derives its
                            ' own from the previous one through Create, giving one context per
                            ' row.
                            If ctx Is Nothing Then
                                ctx = New CanvasContext(req.Document.ID, ent, rowID)
                            Else
                                ctx = ctx.Create(ent.Id, rowID)
                            End If

                            Dim dao = ctx.GetDAO(ext)

                            Dim frmScript = New FormScript(RuleEvent.ListItem.Edit)
                            SubmitForm(rsp, frmScript, doc, ctx, Nothing, isBatch)
                            ExecuteRules(rsp, frmScript, doc, ctx, Nothing, ext.Id)
                            dao.Flush()
                            ctx.Flush()

                            ' Overwritten on each pass, so the response reports the last row
                            ' edited; an empty RowIDs list leaves both unset but still records
                            ' entity changes.
                            rsp.EntityID = ent.Id
                            rsp.RowID = dao.RowID
                        Next

                        entState.AddChanges(rsp)
                    Catch
                        ' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
                        CoreTransaction.Rollback()
                        Throw
                    End Try
                    End Using
                Catch ex As RollbackException
                End Try
            End Using
        Catch ex As DatabaseException When ex.Code = DataErrorCode.UniqueConstraintViolation
            HandleUniqueViolation(doc, rsp)
        End Try

        Return New ServiceResponse(Of ListDataResponse)(rsp)
    End Function

    Private Shared Sub HandleUniqueViolation(doc As DocumentContent, rsp As ListDataResponse)
        ' Every unique-column extension field on the form is flagged, since the database error is
        ' not traced back to the field that collided.
        Dim fields = (From f In doc.Elements.OfType(Of ExtensionField) Where f.ColumnIsUnique).ToList
        Dim labels = (From f In fields Select f.GetLabel).ToList
        ' Labels A, B, C give "A, B" & ", and " & "C" and the message "The combined values of A,
        ' B, and C must be unique."; two give "A and B", one gives "The value of A must be
        ' unique."; with no unique fields, no errors are set.
        Dim lblList = String.Join(", ", labels.Take(labels.Count - 1)) & If(labels.Count > 2, ", and ", If(labels.Count > 1, " and ", String.Empty)) & labels.LastOrDefault
        Dim errMsg = String.Format("The {0} of {1} must be unique.", If(labels.Count = 1, "value", "combined values"), lblList)

        For Each f In fields
            rsp.ValidationErrors(f.ID) = errMsg
        Next
    End Sub

    Private Shared Function LoadExtension(extID As Integer) As Extension
        ' A Nothing result from Extension.Load becomes ExtensionNotFound, so callers never get a
        ' null extension.
        Dim ext = Extension.Load(extID)
        If ext Is Nothing Then
            Throw New ServiceException(ErrorCodes.ExtensionNotFound,
                My.Resources.CANVAS_EXTENSION_NOT_FOUND)
        End If

        Return ext
    End Function

    Private Shared Function LoadForm(folderID As Integer) As ListDataForm
        Dim folder = ExplorerFolder.Load(folderID)

        ' A missing folder and a folder whose form is not a ListDataForm both report ItemNotFound,
        ' with different messages.
        If folder Is Nothing Then Throw New ServiceException(ErrorCodes.ItemNotFound, "Folder not found.")
        Dim form = TryCast(folder.Form, ListDataForm)
        If form Is Nothing Then Throw New ServiceException(ErrorCodes.ItemNotFound, "Must be a List Data form.")

        Return form
    End Function

End Class
End Namespace
