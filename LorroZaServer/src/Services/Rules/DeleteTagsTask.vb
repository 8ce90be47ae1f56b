' Deletes rule script tags by ID inside one data session, then invalidates the tag cache. Each ID
' counts as one progress step, and the invalidation counts as one more.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Tags

Namespace Services.Rules
Friend NotInheritable Class DeleteTagsTask
    Inherits ServiceTask
    Private ReadOnly TagIDs As GuidCollection

    Private Sub New(ids As GuidCollection)
        Me.TagIDs = ids
    End Sub

    Friend Shared Function Run(ids As GuidCollection) As TaskDTO
        Dim task As New DeleteTagsTask(ids)
        task.RunTask(AddressOf task.RunTaskInternal, Nothing)
        Return New TaskDTO(task.Id)
    End Function

    Private Sub RunTaskInternal(state As Object)
        Using New DataSession()
            DeleteTags()
        End Using
    End Sub

    Private Sub DeleteTags()
        ' For example, 3 IDs give 4 steps: three deletions plus the cache invalidation.
        AddSteps(TagIDs.Count + 1)

        For Each tagID In TagIDs
            DeleteTag(tagID)
            NextStep()
        Next

        RuleScriptTagCache.Invalidate()
        NextStep()
    End Sub

    Private Sub DeleteTag(tagID As Guid)
        Dim tag = PersistableBase(Of RuleScriptTag, Guid).Load(tagID)
        ' IDs with no stored tag are skipped silently, but they still count as a step.
        If tag Is Nothing Then Return
        SetInfo("Deleting '{0}' ...", tag.Name)
        ' The tag's name is removed through RuleScriptTag.Remove before the stored tag is deleted.
        RuleScriptTag.Remove(tag.Name)
        tag.Delete()
    End Sub
End Class

End Namespace
