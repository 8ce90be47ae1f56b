' Serves process decisions to clients by loading, listing and saving a decision's settings, and by
' executing a decision against an entity. Saving checks and normalizes the incoming DTO, copies it
' onto the stored decision, and then clears the tag and expression reference caches for that
' decision. Execution first checks permissions, the entity's current stage, the decision's
' expression and its admin-only flag. It then runs the BeforeExecute rules, applies the decision
' and its tag changes, and runs the AfterExecute rules. Both rule runs write into one
' ScriptResponse, and script errors or a rollback prompt from either run roll the transaction back
' instead of returning changes.
Imports System.Xml.Linq
Imports Sydatra.Config
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Core
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags
Imports LorroZa.Services.Processes
Imports LorroZa.Services.Rules
Imports Rule = LorroZa.Core.Rules

Namespace Services.Processes

    ''' <summary>
    ''' Service host for the process decision contract, whose helpers are all Shared. Each public
    ''' operation either returns a response or throws a ServiceException that carries a ServiceError
    ''' code.
    ''' </summary>
    Friend NotInheritable Class ProcessDecisionService
        Inherits ServiceHost(Of IProcessDecisionService, ProcessDecisionService)
        Implements IProcessDecisionService

        <SessionOperation>
        Friend Function LoadDecision(decID As Integer) As ServiceResponse(Of ProcessDecisionDTO) Implements IProcessDecisionService.LoadDecision
            ' Passes all=True, so the DTO also carries the expression, target stage, new status,
            ' tag lists and the selectable target stages that the editor needs.
            Dim dto As ProcessDecisionDTO = Convert(LoadProcessDecision(decID), True)
            Return New ServiceResponse(Of ProcessDecisionDTO)(dto)
        End Function

        <SessionOperation>
        Friend Function SaveDecision(src As ProcessDecisionDTO) As ServiceResponse Implements IProcessDecisionService.SaveDecision
            ' Validation runs first because it trims and defaults fields on src in place, so the
            ' values copied below are already normalized.
            Validate(src)
            Dim dec As ProcessDecision = LoadProcessDecision(src.ID)
            ' SetCustomId returns False when the ID is not unique, and the save stops there with
            ' an InvalidCustomID error before any other field is touched.
            If (Not dec.SetCustomId(src.CustomID, True)) Then
                Throw New ServiceException(ServiceError.InvalidCustomID, My.Resources._CUSTOM_ID_NOT_UNIQUE)
            End If
            dec.Name = src.Name
            dec.Description = src.Description
            dec.Icon = src.Icon
            dec.IsHidden = src.IsAdminOnly
            If (src.ExpressionID IsNot Nothing) Then
                ' A missing expression ID clears the expression, and an ID that does not resolve
                ' throws ExpressionNotFound instead of clearing it.
                dec.Expression = LoadExpression(src.ExpressionID.Value)
            Else
                dec.Expression = Nothing
            End If

            ' Replaces each stored tag set wholesale with the client's list instead of merging the
            ' two.
            SaveTags(dec.TagsAdded, src.TagsAdded)
            SaveTags(dec.TagsRemoved, src.TagsRemoved)

            If (src.TargetStageID IsNot Nothing) Then
                dec.StageOnExecute = LoadProcessStage(src.TargetStageID.Value)
            Else
                dec.StageOnExecute = Nothing
            End If
            If (src.NewStatusID IsNot Nothing) Then
                dec.StatusOnExecute = LoadProcessStatus(src.NewStatusID.Value)
            Else
                dec.StatusOnExecute = Nothing
            End If
            ' Both caches are cleared after the tags and expression change, so lookups rebuild
            ' this decision's references from the new values instead of the old ones.
            TagReferenceCache.Instance.ClearReferencesFromDecision(dec.Id)
            ExpressionReferenceCache.Instance.ClearReferencesFromDecision(dec.Id)

            Return ServiceResponse.OK
        End Function

        <SessionOperation>
        Friend Function ListDecisions(stageID As Integer) As ServiceResponse(Of ProcessDecisionCollection) Implements IProcessDecisionService.ListDecisions
            ' An unknown stage ID throws StageNotFound instead of returning an empty list.
            Dim stage As ProcessStage = LoadProcessStage(stageID)
            Dim lst As ProcessDecisionCollection = New ProcessDecisionCollection
            For Each dec As ProcessDecision In stage.ListDecisions()
                ' Uses all=False so each list entry only has the basic fields, and the heavier
                ' lookups such as target stages run once per decision only in LoadDecision.
                lst.Add(Convert(dec, False))
            Next
            Return New ServiceResponse(Of ProcessDecisionCollection)(lst)
        End Function

        ''' <summary>
        ''' The session transaction is switched off here, and the method scopes its own
        ''' CoreTransaction, which the rollbacks below act on.
        ''' </summary>
        <SessionOperation(Transaction:=False, CommitOnEntry:=True)>
        Friend Function ExecuteDecision(req As ExecuteDecisionRequest) As ServiceResponse(Of ScriptResponse) Implements IProcessDecisionService.ExecuteDecision
            Using xact As CoreTransaction = New CoreTransaction

                ' See if the user has permission to execute process decisions.
                Dim usr As User = User.GetCurrentUser
                ' Read-only users are rejected before the entity is loaded.
                LorroZa.Server.Security.SecurityManager.CheckReadOnly(ServiceError.NotAuthorized, usr)
                Dim ent As EntityBase = LoadEntity(req.EntityID)
                If ((Not ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ExecuteProcess, usr))) Then
                    Throw New ServiceException(ServiceError.NotAuthorized, "You do not have permission to execute process decisions.")
                End If
                Dim process As EntityProcess = ent.Process
                If (process Is Nothing) Then
                    Throw New ServiceException(ServiceError.NotAssignedToProcess, "The '{0}' is not currently assigned to a process.", ent.Type.Name)
                End If

                ' Ensure the decision is still available.
                Dim dec As ProcessDecision = LoadProcessDecision(req.DecisionID)
                ' A decision is only valid when it is a child of the entity's current stage, so a
                ' decision belonging to a stage the entity has already left is refused.
                If (Not process.Stage.Children.ContainsID(dec.Id)) Then
                    Throw New ServiceException(ServiceError.DecisionNoLongerValid, "The decision is no longer valid.")
                End If

                ' When an expression is set, it must evaluate to true. The admin-only flag is
                ' checked for every decision, with or without an expression.
                If (dec.Expression IsNot Nothing) Then

                    ' Ensure the expression evaluates to true.
                    Dim ctx As ExpressionContext = New ExpressionContext(ent)
                    ' The expression is evaluated against the entity's current state, so the
                    ' decision is offered only while the condition still holds.
                    If (Not dec.Expression.Evaluate(ctx)) Then
                        Throw New ServiceException(ServiceError.DecisionNoLongerValid, "The decision is no longer valid.")
                    End If

                End If
                If (dec.IsHidden) Then

                    ' Ensure the decision is not Admin Only.
                    If (Not usr.IsAdmin) Then
                        Throw New ServiceException(ServiceError.DecisionNoLongerValid, "The decision is no longer valid.")
                    End If

                End If

                ' Prepare the response.
                Dim rsp As ScriptResponse = New ScriptResponse

                ' Execute the script method 'BeforeExecute' on the Decision.
                Dim bex As Rule.EntityContext = CreateContext(req, dec)
                ' The entity state is captured before any rule or decision runs, so AddChanges
                ' later reports what changed since this point.
                Dim state As EntityState = New EntityState(ent)
                ' BeforeExecute runs before the decision is applied, so a script error or a
                ' rollback prompt here stops the stage move and tag changes.
                ExecuteRules(RuleEvent.Decision.BeforeExecute, bex, rsp)
                ' AndAlso binds tighter than OrElse, so this reads as errors, or a prompt that
                ' asks for a rollback. A prompt without Rollback set still lets the decision go
                ' ahead.
                If (rsp.HasScriptErrors OrElse
                    (rsp.Prompt IsNot Nothing) AndAlso (rsp.Prompt.Rollback)) Then

                    ' Rollback if the Decision's script has errors.
                    CoreTransaction.Rollback(True)

                Else

                    ' Execute the decision.
                    process.ExecuteDecision(dec)

                    ' Update the tags, if any.
                    UpdateTags(dec, ent)

                    ' Execute the script method 'AfterExecute'.
                    Dim aex As Rule.EntityContext = CreateContext(req, dec, bex)
                    ' Passing bex into CreateContext copies its values into the AfterExecute
                    ' context, so values set before execution are visible after it. The same rsp
                    ' is reused, so alerts from both runs add up.
                    ExecuteRules(RuleEvent.Decision.AfterExecute, aex, rsp)
                    If (rsp.HasScriptErrors OrElse
                        (rsp.Prompt IsNot Nothing) AndAlso (rsp.Prompt.Rollback)) Then

                        ' Rollback if the script has errors.
                        CoreTransaction.Rollback(True)

                    Else

                        ' Add changes to the response.
                        state.AddChanges(rsp)

                    End If
                End If

                ' The response is returned on rollback too, so the client still gets the script
                ' errors or the prompt.
                Return New ServiceResponse(Of ScriptResponse)(rsp)

            End Using
        End Function

#Region " Private Methods "

        ''' <summary>
        ''' Base fields are always filled, and the optional parts are filled only when all is True
        ''' and the reference exists. For example, a decision with no target stage leaves
        ''' TargetStageID and the key fields at their defaults.
        ''' </summary>
        Private Shared Function Convert(src As ProcessDecision, all As Boolean) As ProcessDecisionDTO
            Dim dto As ProcessDecisionDTO = New ProcessDecisionDTO With {.ID = src.Id,
                                                                         .ParentID = src.Parent.Id,
                                                                         .ProcessID = src.Process.Id,
                                                                         .EntityTypeID = src.Process.EntityType.Id,
                                                                         .CustomID = src.CustomId,
                                                                         .Icon = src.Icon,
                                                                         .Name = src.Name,
                                                                         .Description = src.Description,
                                                                         .IsAdminOnly = src.IsHidden}
            With dto
                If (all) Then
                    If (src.Expression IsNot Nothing) Then
                        .ExpressionID = src.Expression.Id
                        .ExpressionName = src.Expression.Name
                    End If
                    If (src.StageOnExecute IsNot Nothing) Then
                        .TargetStageID = src.StageOnExecute.Id
                        .TargetStageName = src.StageOnExecute.Name
                        ' The target stage's key supplies the icon and name that are shown next to
                        ' the stage.
                        .TargetKeyIcon = src.StageOnExecute.GetKey.Icon
                        .TargetKeyName = src.StageOnExecute.GetKey.Name
                    End If
                    If (Not src.StatusOnExecute Is Nothing) Then
                        .NewStatusIcon = src.StatusOnExecute.Icon
                        .NewStatusID = src.StatusOnExecute.Id
                        .NewStatusName = src.StatusOnExecute.Name
                    End If
                    .TagsAdded = New StringCollection(src.TagsAdded)
                    .TagsRemoved = New StringCollection(src.TagsRemoved)
                    ' Lists every stage of the process so the editor can offer them as targets.
                    .TargetStages = GetTargetStages(src.Process)
                End If
            End With
            Return dto
        End Function

        ''' <summary>
        ''' Copies a tag set into a new StringCollection in the set's enumeration order.
        ''' </summary>
        Private Shared Function Convert(src As TagSet) As StringCollection
            Dim tags As StringCollection = New StringCollection
            For Each tag As String In src
                tags.Add(tag)
            Next
            Return tags
        End Function

        ''' <summary>
        ''' Builds a document with a tags root and one tag element per string, in list order. A null
        ''' or empty list gives Nothing instead of an empty root.
        ''' </summary>
        Private Shared Function Convert(tags As StringCollection) As XDocument
            If (tags Is Nothing OrElse tags.Count = 0) Then Return Nothing
            Return New XDocument(New XElement("tags", tags.Select(Function(tag As String) As XElement
                                                                      Dim Node As XElement = New XElement("tag")
                                                                      Node.Add(tag)
                                                                      Return Node
                                                                  End Function)))
        End Function

#Region " Decision Execution "

        ''' <summary>
        ''' Each context is bound to the requested entity and the decision. When prev is given, its
        ''' values are copied in so a later rule run can read what an earlier one set.
        ''' </summary>
        Private Shared Function CreateContext(req As ExecuteDecisionRequest, decision As ProcessDecision, Optional prev As Rule.EntityContext = Nothing) As Rule.EntityContext
            Dim ctx As Rule.EntityContext = New Rule.EntityContext(New EntityContextArgs With {.EntityID = req.EntityID, .Decision = decision})
            If (prev IsNot Nothing) Then
                ctx.Values.SetValues(prev.Values)
            End If
            Return ctx
        End Function

        ''' <summary>
        ''' Runs the rule set registered for one decision event and merges the outcome into rsp. Any
        ''' failure becomes a ScriptExecutionError, and RuleException tags are kept.
        ''' </summary>
        Private Shared Sub ExecuteRules(scriptID As Guid, ctx As Rule.EntityContext, rsp As ScriptResponse)

            ' Lookup the RuleSet.
            Dim rs As RuleSet = GetRuleSet(scriptID)
            ' An event with no rule set leaves rsp untouched, so the caller then sees no errors
            ' and goes on.
            If (rs Is Nothing) Then Exit Sub

            ' Execute the script.
            If (Log.IsDebugEnabled) Then Log.DebugFormat("Executing rules: {0} ...", rs.ScriptName)
            Try

                rs.Execute(ctx)

            Catch ex As RuleException
                Throw New ServiceException(ex, ServiceError.ScriptExecutionError, ex.Message).AddTags(ex.Tags)
            Catch ex As Exception
                Throw New ServiceException(ex, ServiceError.ScriptExecutionError, ex.Message)
            End Try

            ' Build the response.
            rsp.EventName = ctx.EventName
            ' Context values are replaced on each run, so after both runs the response carries the
            ' AfterExecute values. Those already include the BeforeExecute values copied in by
            ' CreateContext.
            rsp.Context = New ContextValueCollection(ctx.Values)
            ' A redirect from this run wins, and otherwise one from an earlier run is kept.
            rsp.Redirect = If(ctx.GetRedirect(), rsp.Redirect)

            ' A prompt is only taken when there is no redirect, so a redirect takes priority over
            ' a prompt.
            If (rsp.Redirect Is Nothing) Then
                rsp.Prompt = If(ctx.GetPrompt(), rsp.Prompt)
            End If

            ' Errors replace any earlier error list, and Flush and alert gathering are skipped for
            ' that run.
            If (ctx.HasErrors) Then
                rsp.ScriptErrors = New ScriptErrors(ctx.Errors)
            Else
                ctx.Flush()
                If (ctx.HasAlerts) Then
                    ' Alerts from the second run are appended to those from the first, not put in
                    ' their place.
                    If (rsp.ScriptAlerts Is Nothing) Then
                        rsp.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
                    Else
                        rsp.ScriptAlerts.AddRange(ctx.Alerts)
                    End If
                End If
            End If

            ' Log the result.
            If (Log.IsDebugEnabled) Then Log.DebugFormat("Rules executed: {0}", rs.ScriptName)

        End Sub

        Private Shared Function GetRuleSet(scriptID As Guid) As RuleSet
            Try

                ' Retrieve the RuleSet.
                Return RuleSetCache.Instance.GetRuleSet(scriptID)

            Catch ex As RuleException
                ' A bad or unloadable script ID is reported as InvalidScriptID, which keeps it
                ' apart from errors raised while the script runs.
                Throw New ServiceException(ex, ServiceError.InvalidScriptID, ex.Message).AddTags(ex.Tags)
            Catch ex As Exception
                Throw New ServiceException(ex, ServiceError.InvalidScriptID, ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Flattens the process into key order, then stage order within each key. For example, two
        ''' keys with two and three stages give five entries, each tagged with its key's icon and
        ''' name.
        ''' </summary>
        Private Shared Function GetTargetStages(src As Process) As TargetStageCollection
            Dim dst As TargetStageCollection = New TargetStageCollection
            For Each key As ProcessKey In src.ListKeys
                For Each Stage As ProcessStage In key.ListStages
                    Dim dto As TargetStageDTO = New TargetStageDTO With {.StageID = Stage.Id,
                                                                         .StageName = Stage.Name,
                                                                         .KeyIcon = key.Icon,
                                                                         .KeyName = key.Name}
                    dst.Add(dto)
                Next
            Next
            Return dst
        End Function

        ''' <summary>
        ''' These Load helpers turn a Nothing result into a ServiceException with a specific
        ''' not-found code, so callers never get a null.
        ''' </summary>
        Private Shared Function LoadEntity(id As Integer) As EntityBase
            Dim ent As EntityBase = EntityBase.Load(id)
            If (ent Is Nothing) Then
                Throw New ServiceException(ServiceError.EntityNotFound, "Entity not found.")
            End If
            Return ent
        End Function

        Private Shared Function LoadExpression(id As Guid) As NamedExpression
            Dim exp As NamedExpression = NamedExpression.Load(id)
            If (exp Is Nothing) Then
                Throw New ServiceException(ServiceError.ExpressionNotFound, "Expression not found.")
            End If
            Return exp
        End Function

        Private Shared Function LoadProcessDecision(id As Integer) As ProcessDecision
            Dim dec As ProcessDecision = ProcessDecision.Load(id)
            If (dec Is Nothing) Then
                Throw New ServiceException(ServiceError.DecisionNotFound, "Process Decision not found.")
            End If
            Return dec
        End Function

        Private Shared Function LoadProcessStage(id As Integer) As ProcessStage
            Dim Stage As ProcessStage = ProcessStage.Load(id)
            If (Stage Is Nothing) Then
                Throw New ServiceException(ServiceError.StageNotFound, "Process Stage not found.")
            End If
            Return Stage
        End Function

        Private Shared Function LoadProcessStatus(id As Integer) As ProcessStatus
            Dim sts As ProcessStatus = ProcessStatus.Load(id)
            If (sts Is Nothing) Then
                Throw New ServiceException(ServiceError.StatusNotFound, "Process Status not found.")
            End If
            Return sts
        End Function

        Private Shared Sub SaveTags(dst As TagSet, src As StringCollection)
            ' The tag set is cleared through its HashSet base, and the adds below go through the
            ' TagSet itself.
            DirectCast(dst, HashSet(Of String)).Clear()
            For Each tag As String In src
                dst.Add(tag)
            Next
        End Sub

        ''' <summary>
        ''' Removals run before additions, so a tag listed in both ends up present on the entity.
        ''' </summary>
        Private Shared Sub UpdateTags(decision As ProcessDecision, ent As EntityBase)

            ' Remove Tags: a tag containing the wildcard '*' clears the matching tags.
            For Each tag As String In decision.TagsRemoved
                ' For example, removing "review*" goes through Clear with the pattern, while
                ' "draft" is removed only as an exact tag.
                If (tag.Contains("*")) Then
                    ent.Tags.Clear(tag)
                Else
                    ent.Tags.Remove(tag)
                End If
            Next

            ' Add Tags
            For Each tag As String In decision.TagsAdded
                ent.Tags.Add(tag)
            Next

        End Sub

#End Region

        ''' <summary>
        ''' Checks the DTO and normalizes it in place by trimming text and defaulting the icon.
        ''' Limits are checked after trimming, so "  Approve  " is stored as "Approve" with 7
        ''' characters, while a name that is still 51 characters after trimming is rejected.
        ''' </summary>
        Private Shared Sub Validate(obj As ProcessDecisionDTO)
            If (String.IsNullOrWhiteSpace(obj.Name)) Then
                Throw New ServiceException(ServiceError.NameRequired, My.Resources._NAME_REQUIRED)
            Else
                obj.Name = obj.Name.Trim
                If (obj.Name.Length > 50) Then
                    Throw New ServiceException(ServiceError.NameRequired, My.Resources._NAME_TOO_LONG, 50)
                End If
            End If
            If (String.IsNullOrWhiteSpace(obj.Icon)) Then
                ' A blank icon is replaced with the default icon name instead of being rejected.
                obj.Icon = "BREAKPOINT.PNG"
            End If
            ' A blank description is left as it is and is not checked for length.
            If (Not String.IsNullOrWhiteSpace(obj.Description)) Then
                obj.Description = obj.Description.Trim
                If (obj.Description.Length > 1000) Then
                    Throw New ServiceException(ServiceError.DescriptionTooLong, My.Resources._DESC_TOO_LONG, 1000)
                End If
            End If
            If (Not String.IsNullOrWhiteSpace(obj.CustomID)) Then
                obj.CustomID = obj.CustomID.Trim
                If (obj.CustomID.Length > 50) Then
                    Throw New ServiceException(ServiceError.InvalidCustomID, My.Resources._CUSTOM_ID_TOO_LONG, 50)
                ElseIf (Not Pattern.CustomID.IsMatch(obj.CustomID)) Then
                    Throw New ServiceException(ServiceError.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace
