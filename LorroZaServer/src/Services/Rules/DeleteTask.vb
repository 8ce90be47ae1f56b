' Deletes rule scripts by ID and skips any that are built in or still referenced elsewhere.
' RunTaskInternal opens one session and one transaction around the whole loop, so every deletion
' in a request shares that transaction. Each script ID is one progress step.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules

Namespace Services.Rules
Friend NotInheritable Class DeleteTask
    Inherits ServiceTask
    Private ReadOnly Request As DeleteRulesRequest

    Private Sub New(req As DeleteRulesRequest)
        Request = req
    End Sub

    Friend Shared Function Run(req As DeleteRulesRequest) As TaskDTO
        Dim task As New DeleteTask(req)
        task.RunTask(AddressOf task.RunTaskInternal, Nothing)
        Return New TaskDTO(task.Id)
    End Function

    Private Sub RunTaskInternal(state As Object)
        Using New CoreSession()
            Using New CoreTransaction()
                RunTaskInternal()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' This overload holds the loop, while the overload that takes state only opens the session and
    ''' transaction around it.
    ''' </summary>
    Private Sub RunTaskInternal()
        AddSteps(Request.ScriptIDs.Count)
        For Each scriptID In Request.ScriptIDs
            DeleteScript(scriptID)
            NextStep()
        Next
    End Sub

    Private Sub DeleteScript(scriptID As Guid)
        Dim s = PersistableBase(Of RuleScript, Guid).Load(scriptID)
        If s Is Nothing Then Return
        ' Built-in scripts are never deleted, even when nothing references them.
        If s.IsBuiltIn Then
            AddWarn("Skipping '{0}' because it is a built-in rule script", s.Name)
            Return
        End If
        ' Reference types are bit flags, and each set flag adds its own warning, so a script
        ' referenced by both a canvas and a report gets two warnings before it is skipped.
        Dim refTypes = s.GetReferenceTypes()
        If (refTypes And RuleScript.ReferenceType.Canvas) <> 0 Then
            AddWarn("Skipping '{0}' because it is referenced by a canvas.", s.Name)
        End If
        If (refTypes And RuleScript.ReferenceType.Report) <> 0 Then
            AddWarn("Skipping '{0}' because it is referenced by a report.", s.Name)
        End If
        If (refTypes And RuleScript.ReferenceType.Script) <> 0 Then
            AddWarn("Skipping '{0}' because it is referenced by another rule script.", s.Name)
        End If
        ' Any nonzero flag skips the script, including bits not checked above.
        If refTypes <> 0 Then Return
        SetInfo("Deleting '{0}' ...", s.Name)
        ' Before the stored script is deleted, it is removed from the rule set cache and its
        ' references in both directions are cleared from the reference cache.
        RuleSetCache.Instance.Remove(scriptID)
        ScriptReferenceCache.Instance.ClearReferencesToScripts(scriptID)
        ScriptReferenceCache.Instance.ClearReferencesFromScripts(scriptID)
        s.Delete()
    End Sub
End Class
End Namespace
