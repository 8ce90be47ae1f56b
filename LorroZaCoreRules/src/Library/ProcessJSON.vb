' Serializes the process definition attached to the resolved entity into a JSON string for rules.
' GetStringValue walks from the entity to its EntityProcess and then to the underlying Process,
' and the private builders nest the result. The process holds states and keys, each key holds
' stages, and each stage holds decisions. Each decision refers to the stage and state it sets,
' plus the tags it adds and removes.
Imports LorroZa.Core.EntityFields
Imports LorroZa.Core.Processes
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.EntityTypes
Imports LorroZa.Core.Rules.Internals
Imports Newtonsoft.Json.Linq

Namespace Library

    Friend NotInheritable Class ProcessJSON
        Inherits StringTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            ' There are two Process hops: the first reaches the entity's EntityProcess, the second
            ' the process definition behind it. Nothing at any step ends the term with Nothing.
            Dim proc As Processes.Process = CType(ctx, EntityContext).GetEntity(Node)?.Process?.Process

            If proc Is Nothing Then Return Nothing

            ' JObject.ToString produces indented JSON text.
            Return GetProcess(proc).ToString
        End Function


        ''' <summary>
        ''' Top-level fields are id, name, description, active, states and keys, in that order.
        ''' </summary>
        Private Function GetProcess(proc As Process) As JObject
            Return New JObject(
                New JProperty("id", proc.Id),
                New JProperty("name", proc.Name),
                New JProperty("description", proc.Description),
                New JProperty("active", proc.IsActive),
                New JProperty("states", GetStates(proc)),
                New JProperty("keys", GetKeys(proc))
            )
        End Function

        Private Function GetStates(proc As Process) As JArray
            ' Only states are sorted, by name; keys, stages and decisions keep the order their
            ' List methods return.
            Return New JArray(
                From item In proc.Status Order By item.Name
                Select GetState(item)
                )

        End Function

        Private Function GetState(item As ProcessStatus) As JObject

            ' State icons are uppercased without a null check, so each state must have an icon.
            ' Stage and decision icons use ?. and may come out as JSON null.
            Return New JObject(
                New JProperty("id", item.Id),
                New JProperty("cid", item.CustomId),
                New JProperty("name", item.Name),
                New JProperty("description", item.Description),
                New JProperty("icon", item.Icon.ToUpper)
                )

        End Function

        Private Function GetKeys(proc As Process) As JArray
            Return New JArray(
                From item In proc.ListKeys()
                Select GetKey(item)
                )
        End Function


        ''' <summary>
        ''' Key icons, like state icons, are uppercased directly and so must be non-null.
        ''' </summary>
        Private Function GetKey(item As ProcessKey) As JObject
            Return New JObject(
                New JProperty("id", item.Id),
                New JProperty("cid", item.CustomId),
                New JProperty("name", item.Name),
                New JProperty("description", item.Description),
                New JProperty("icon", item.Icon.ToUpper),
                New JProperty("stages", GetStages(item))
                )
        End Function

        Private Function GetStages(key As ProcessKey) As JArray
            Return New JArray(
                From item In key.ListStages
                Select GetStage(item)
                )
        End Function

        Private Function GetStage(item As ProcessStage) As JObject
            Return New JObject(
                New JProperty("id", item.Id),
                New JProperty("cid", item.CustomId),
                New JProperty("name", item.Name),
                New JProperty("description", item.Description),
                New JProperty("icon", item.Icon?.ToUpper),
                New JProperty("decisions", GetDecisions(item))
                )
        End Function

        Private Function GetDecisions(stage As ProcessStage) As JArray
            Return New JArray(
                From item In stage.ListDecisions
                Select GetDecision(item)
                )
        End Function

        ''' <summary>
        ''' The admin flag is taken from IsHidden, and expression is the expression's text, or null
        ''' when the decision has none.
        ''' </summary>
        Private Function GetDecision(item As ProcessDecision) As JObject
            Return New JObject(
                New JProperty("id", item.Id),
                New JProperty("cid", item.CustomId),
                New JProperty("name", item.Name),
                New JProperty("description", item.Description),
                New JProperty("icon", item.Icon?.ToUpper),
                New JProperty("admin", item.IsHidden),
                New JProperty("expression", item.Expression?.Text),
                New JProperty("stage", GetStageOnExecute(item.StageOnExecute)),
                New JProperty("state", GetStateOnExecute(item.StatusOnExecute)),
                New JProperty("tags", GetTags(item))
                )
        End Function


        ''' <summary>
        ''' A missing stage still yields an object: a decision that changes no stage gives {"id":
        ''' null, "cid": null, "name": null} rather than a null stage property.
        ''' </summary>
        Private Function GetStageOnExecute(item As ProcessStage) As JObject
            Return New JObject(
                New JProperty("id", item?.Id),
                New JProperty("cid", item?.CustomId),
                New JProperty("name", item?.Name)
                )
        End Function

        ''' <summary>
        ''' This has the same shape as the stage reference, so the state property is likewise an
        ''' object of nulls when no state is set.
        ''' </summary>
        Private Function GetStateOnExecute(item As ProcessStatus) As JObject
            Return New JObject(
                New JProperty("id", item?.Id),
                New JProperty("cid", item?.CustomId),
                New JProperty("name", item?.Name)
                )
        End Function

        ''' <summary>
        ''' Tag lists are passed to JProperty unchanged, so their JSON form depends on the types of
        ''' TagsAdded and TagsRemoved.
        ''' </summary>
        Private Function GetTags(item As ProcessDecision) As JObject
            Return New JObject(
                New JProperty("add", item.TagsAdded),
                New JProperty("remove", item.TagsRemoved)
                )
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("proc-json", 0, 0)

            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ProcessJSON(node)
            End Function

        End Class

    End Class

End Namespace
