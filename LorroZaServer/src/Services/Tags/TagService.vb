' Handles tag maintenance requests: each operation validates its input, finds the tag by ID or
' name, and returns the result or task handle inside a ServiceResponse. Any failure is thrown as a
' ServiceException with a fault code. Adding a tag, renaming one, and finishing a batch delete all
' invalidate TagCache. A rename also changes the name in entity tags, process decisions and named
' expressions. Deletion runs inside DeleteTagsTask. When the request is unconfirmed, the task
' first checks references and may refuse. It then deletes each tag in one session and transaction,
' skipping tags that a named expression still uses.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Expressions
Imports N = LorroZa.Services.Tags

Namespace Services.Tags

  '''-----------------------------------------------------------------------
  ''' <summary>
  ''' The service for Tag maintenance.
  ''' </summary>
  '''-----------------------------------------------------------------------
  Friend NotInheritable Class TagService
    Inherits ServiceHost(Of N.ITagService, TagService)
    Implements N.ITagService

#Region " Public Methods "

    ''' <summary>
    ''' Validation runs before the uniqueness check, so a malformed name is reported as malformed
    ''' rather than as a duplicate. After the tag is persisted, TagCache is invalidated and the new
    ''' tag's Id is returned.
    ''' </summary>
    <SessionOperation>
    Friend Function AddTag(src As N.TagDTO) As ServiceResponse(Of Guid?) Implements N.ITagService.AddTag
      Validate(src)
      If Core.Tags.Tag.Exists(src.Name) Then
        Throw New ServiceException(ServiceFault.BadRequest, "Name must be unique.")
      End If
      Dim ent As New Core.Tags.Tag(src.Name, src.Description)
      ent.Persist()
      Core.Tags.TagCache.Invalidate()
      Return New ServiceResponse(Of Guid?)(ent.Id)
    End Function

    <SessionOperation>
    Friend Function DeleteTags(req As N.DeleteRequest) As ServiceResponse(Of TaskDTO) Implements N.ITagService.DeleteTags
      ' The returned TaskDTO carries only the task Id. When the request is unconfirmed and a tag
      ' is referenced, a Conflict is thrown before any deletion happens.
      Dim dto As TaskDTO = DeleteTagsTask.Run(req)
      Return New ServiceResponse(Of TaskDTO)(dto)
    End Function

    <SessionOperation>
    Friend Function LoadTag(tagID As Guid) As ServiceResponse(Of N.TagDTO) Implements N.ITagService.LoadTag
      Dim ent As Core.Tags.Tag = Load(tagID)
      Dim dto As N.TagDTO = Convert(ent)
      Return New ServiceResponse(Of N.TagDTO)(dto)
    End Function

    <SessionOperation>
    Friend Function LoadTagByName(name As String) As ServiceResponse(Of N.TagDTO) Implements N.ITagService.LoadTag
      ' Works the same as LoadTag but looks the tag up by name; an unknown name gives NotFound.
      Dim ent As Core.Tags.Tag = Load(name)
      Dim dto As N.TagDTO = Convert(ent)
      Return New ServiceResponse(Of N.TagDTO)(dto)
    End Function

    <SessionOperation>
    Friend Function SaveTag(src As N.TagDTO) As ServiceResponse Implements N.ITagService.SaveTag
      Validate(src)

      ' An existing tag is required: src.ID must have a value and must load, otherwise the lookup
      ' throws.
      Dim id As Guid = src.ID.Value
      Dim ent As Core.Tags.Tag = Load(id)
      Dim doInvalidate As Boolean = False

      ' Check for rename.
      If Not String.Equals(src.Name, ent.Name, StringComparison.OrdinalIgnoreCase) Then
        ' The comparison ignores case, so changing "Urgent" to "URGENT" does not enter this branch
        ' and skips the uniqueness check.
        If Core.Tags.Tag.Exists(src.Name) Then
          Throw New ServiceException(ServiceFault.BadRequest, "Name must be unique.")
        End If
        ' References are renamed while ent.Name still holds the old name, because each call needs
        ' both the old and the new name.
        EntityTags.Rename(ent.Name, src.Name)
        Core.Processes.ProcessDecision.RenameTag(ent.Name, src.Name)
        NamedExpression.RenameTag(ent.Name, src.Name)
        ent.Name = src.Name
        doInvalidate = True
      End If

      ent.Description = src.Description

      ' Only a rename invalidates TagCache; a change to the description alone leaves it as it is.
      If (doInvalidate) Then
        Core.Tags.TagCache.Invalidate()
      End If
      Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Function GetReferences(tagID As Guid) As ServiceResponse(Of N.TagReferencesDTO) Implements N.ITagService.GetReferences
      Dim ent As Core.Tags.Tag = Load(tagID)

      Dim dto As New N.TagReferencesDTO()
      ' Both reference lists come from TagReferenceCache.Instance, not from a fresh scan, and are
      ' keyed by the loaded entity.
      dto.FromDecisions = Core.Tags.TagReferenceCache.Instance.GetReferencesFromDecision(ent)
      dto.FromExpressions = Core.Tags.TagReferenceCache.Instance.GetReferencesFromExpression(ent)

      Return New ServiceResponse(Of N.TagReferencesDTO)(dto)
    End Function

#End Region

#Region " Implementation "

    Private Shared Function Convert(src As Core.Tags.Tag) As N.TagDTO
      ' Copies the audit fields as well as the editable ones, so clients see who created and last
      ' changed the tag.
      Return New N.TagDTO() With
      {
        .ID = src.Id,
        .Name = src.Name,
        .Description = src.Description,
        .CreatedBy = src.CreatedBy,
        .CreatedDate = src.CreatedDate,
        .ChangedBy = src.ChangedBy,
        .ChangedDate = src.ChangedDate
      }
    End Function

    Private Shared Function Load(tagID As Guid) As Core.Tags.Tag
      ' A missing tag comes back as Nothing and is turned into a NotFound fault here, so callers
      ' never receive Nothing.
      Dim ent As Core.Tags.Tag = PersistableBase(Of Core.Tags.Tag, Guid).Load(tagID)
      If (ent Is Nothing) Then
        Throw New ServiceException(ServiceFault.NotFound, "Tag not found.")
      End If
      Return ent
    End Function

    Private Shared Function Load(name As String) As Core.Tags.Tag
      Dim ent As Core.Tags.Tag = Core.Tags.Tag.Load(name)
      If (ent Is Nothing) Then
        Throw New ServiceException(ServiceFault.NotFound, "Tag not found.")
      End If
      Return ent
    End Function

    ''' <summary>
    ''' Ensures that the DTO is valid.
    ''' </summary>
    Private Shared Sub Validate(src As N.TagDTO)
      ' Checks run in order and the first failure wins: a 51-character name fails the length check
      ' and is never matched against Pattern; exactly 50 characters passes.
      If (String.IsNullOrWhiteSpace(src.Name)) Then
        Throw New ServiceException(ServiceFault.BadRequest, "Name is required.")
      End If
      If (src.Name.Length > 50) Then
        Throw New ServiceException(ServiceFault.BadRequest, "Name must be 50 characters or less.")
      End If
      If Not Core.Tags.Tag.Pattern.IsMatch(src.Name) Then
        Throw New ServiceException(ServiceFault.BadRequest, Core.Tags.Tag.Pattern.GetMessage("Name"))
      End If
      ' Reserved expression keywords are refused, since tag names are used inside expressions.
      If ExpressionEngine.IsKeyword(src.Name) Then
        Throw New ServiceException(ServiceFault.BadRequest, "{0} is a reserved keyword.", src.Name)
      End If
      ' An empty or whitespace-only description is allowed. An overlong one is reported as
      ' InvalidData rather than BadRequest.
      If Not String.IsNullOrWhiteSpace(src.Description) AndAlso (src.Description.Length > 1000) Then
        Throw New ServiceException(ServiceFault.InvalidData, "Description must be 1000 characters or less.")
      End If
    End Sub

#End Region

  End Class ' TagService

  ''' <summary>
  ''' Background task that deletes a batch of tags; Run is the only way to create one.
  ''' </summary>
  Friend NotInheritable Class DeleteTagsTask
    Inherits ServiceTask

#Region " Fields "

    Private ReadOnly Request As N.DeleteRequest
    ''' <summary>
    ''' Holds the tag names referenced by any named expression; InitReferences fills it before any
    ''' deletion.
    ''' </summary>
    Private ReadOnly References As New Core.Tags.TagSet

#End Region

#Region " Public Methods "

    Private Sub New(req As N.DeleteRequest)
      MyBase.New()
      Me.Request = req
    End Sub

    Friend Shared Function Run(req As N.DeleteRequest) As TaskDTO
      Dim task As New DeleteTagsTask(req)
      ' A confirmed request skips this pre-check. Tags used by named expressions are still kept
      ' later by DeleteTag.
      If (Not req.Confirmed) Then
        task.CheckReferences()
      End If
      ' DeleteTask(state) is the entry point; it receives Nothing as its state.
      task.RunTask(AddressOf task.DeleteTask, Nothing)
      Return New TaskDTO(task.Id)
    End Function

    Private Sub CheckReferences()
      Dim decisions As New List(Of String)
      Dim expressions As New List(Of String)

      For Each id As Guid In Request.TagIDs
        Dim ent As Core.Tags.Tag = PersistableBase(Of Core.Tags.Tag, Guid).Load(id)
        If (ent IsNot Nothing) Then
          If EntityTags.IsUsed(ent.Name) Then
            expressions.Add(ent.Name)
          End If
          If Core.Processes.ProcessDecision.IsTagReferenced(ent.Name) Then
            decisions.Add(ent.Name)
          End If
        End If
      Next

      ' Both lists are collected, but a process-decision conflict takes priority; entity uses are
      ' reported only when no decision refers to the tags. The names are joined with ", " in the
      ' "Tags" entry.
      If (decisions.Count > 0) Then
        Throw New ServiceException(ServiceFault.Conflict, "One or more tags is currently referenced by a process decision.") _
          .AddTag("Tags", String.Join(", ", decisions))
      ElseIf (expressions.Count > 0) Then
        Throw New ServiceException(ServiceFault.Conflict, "One or more tags is currently referenced by an entity.") _
          .AddTag("Tags", String.Join(", ", expressions))
      End If

    End Sub

    ''' <summary>
    ''' Opens a session and then a transaction around the parameterless overload, so all deletions
    ''' share one transaction.
    ''' </summary>
    Private Sub DeleteTask(state As Object)
      Using New CoreSession()
        Using New CoreTransaction()
          DeleteTask()
        End Using
      End Using
    End Sub

    Private Sub DeleteTask()
      ' One step covers building References and one covers each tag, so 3 IDs give 4 steps.
      MyBase.AddSteps(Request.TagIDs.Count + 1)

      Me.InitReferences()
      Me.NextStep(1)

      For Each id As Guid In Request.TagIDs
        DeleteTag(id)
        NextStep(1)
      Next

      ' The cache is invalidated once, after the whole batch.
      Core.Tags.TagCache.Invalidate()
    End Sub

    Private Sub DeleteTag(id As Guid)
      Dim ent As Core.Tags.Tag = PersistableBase(Of Core.Tags.Tag, Guid).Load(id)
      If (ent IsNot Nothing) Then
        ' A referenced tag only adds a warning and the batch continues; IDs that no longer load
        ' are skipped silently.
        If References.Contains(ent.Name) Then
          AddWarn("Cannot delete '{0}' because it referenced by one or more expressions.", ent.Name)
          Return
        End If
        SetInfo("Deleting '{0}' ...", ent.Name)
        ' Tag uses in entities and process decisions are removed before the tag itself is deleted.
        EntityTags.Remove(ent.Name)
        Core.Processes.ProcessDecision.RemoveTag(ent.Name)
        ent.Delete()
      End If
    End Sub

    Private Sub InitReferences()
      ' Parses every named expression and adds each tag reference it contains to References.
      For Each named As NamedExpression In NamedExpression.List()
        Dim expr As Expression = named.GetExpression
        For Each tagReference As String In expr.TagReferences
          References.Add(tagReference)
        Next
      Next
    End Sub

#End Region

  End Class ' DeleteTagsTask

End Namespace
