' Adds and removes tags on a list of rule scripts as a background task. Run starts UpdateTagsProc
' and returns the task id. UpdateTagsProc warns and stops when there are no script ids or no tag
' changes; otherwise it opens a CoreSession around UpdateTags. Each script is loaded and changed
' inside its own CoreTransaction, with one progress step per id.
Imports System.Collections.Generic
Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Tags
Imports LorroZa.Services.Rules

Namespace Services.Rules

    Friend NotInheritable Class UpdateTagsTask
        Inherits ServiceTask

#Region " Declarations "

#End Region ' Declarations

#Region " Constructors "

        Private Sub New(req As UpdateScriptTagsRequest)
            MyBase.New()
            Request = req
            TagsAdded = New TagSet(req.TagsAdded)
            TagsRemoved = New TagSet(req.TagsRemoved)
        End Sub

#End Region ' Constructors

#Region " Properties "

        Private ReadOnly Request As UpdateScriptTagsRequest
        Private ReadOnly TagsAdded As TagSet
        Private ReadOnly TagsRemoved As TagSet

#End Region ' Properties

#Region " Methods "

        Friend Shared Function Run(req As UpdateScriptTagsRequest) As TaskDTO
            Dim task As New UpdateTagsTask(req)
            task.RunTask(AddressOf task.UpdateTagsProc, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub UpdateTagsProc(state As Object)

            If Request.ScriptIDs Is Nothing OrElse Request.ScriptIDs.Count = 0 Then
                AddWarn("Nothing to update.")
                Return
            End If

            If TagsAdded.Count = 0 AndAlso TagsRemoved.Count = 0 Then
                AddWarn("Nothing to update.")
                Return
            End If

            'CONSIDER: There should be a way for a Child/Nested Transaction where it will throw an error
            'With suggested resolution to the user 

            Using session As New CoreSession()
                UpdateTags()
            End Using

        End Sub

        Private Sub UpdateTags()

            ' One step per requested id; NextStep runs even when an id loads no script, so
            ' progress still reaches the total.
            AddSteps(Request.ScriptIDs.Count)

            ' Known tags are read once before the loop, so every script is checked against the
            ' same set.
            Dim tags As TagSet = RuleScriptTagCache.GetTags()
            For Each id As Guid In Request.ScriptIDs
                Using tx As New CoreTransaction()
                    Dim script As RuleScript = PersistableBase(Of RuleScript, Guid).Load(id)
                    If Not script Is Nothing Then
                        UpdateTags(script, tags)
                    End If
                End Using
                NextStep(1)
            Next

        End Sub

        Private Sub UpdateTags(script As RuleScript, tags As TagSet)
            AddInfo("Updating '{0}' ...", script.Name)
            'Remove Tags
            For Each tag As String In TagsRemoved
                ' A tag containing "*" is handed to Clear as a wildcard; any other tag is removed
                ' by exact name.
                If tag.Contains("*") Then
                    'Clear "wild card" script tags
                    script.Tags.Clear(tag)
                Else
                    'Remove Simple Script Tag
                    script.Tags.Remove(tag)
                End If
            Next
            'Add Tags
            For Each tag As String In TagsAdded
                ' Removals run first, so a tag that is both removed and added is added back, but
                ' only if it is in the cached set and RuleScriptTag.Exists confirms it; otherwise
                ' it is skipped without a message.
                If tags.Contains(tag) AndAlso RuleScriptTag.Exists(tag) Then
                    script.Tags.Add(tag)
                End If
            Next
        End Sub

#End Region ' Methods

    End Class

End Namespace
