Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags
Imports LorroZa.Server.Security
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Security

Namespace Services.Entities

    ''' <summary>
    ''' Entity service.
    ''' </summary>
    Friend NotInheritable Class EntityService
        Inherits ServiceHost(Of IEntityService, EntityService)
        Implements IEntityService


        ''' <summary>
        ''' Gets effective Permissions.
        ''' </summary>
        <SessionOperation()>
        Friend Function GetPermissions(req As GetPermissionsRequest) As ServiceResponse(Of EffectivePermissions) Implements IEntityService.GetPermissions
            'Get the identity
            Dim identity As Identity
            ' When the request names an identity, permissions are worked out for that identity,
            ' and a missing one raises IdentityNotFound through GetIdentity. Otherwise they are
            ' worked out for the current user.
            If req.IdentityID.HasValue Then
                identity = GetIdentity(req.IdentityID.Value)
            Else
                identity = User.GetCurrentUser()
            End If
            'Get the ACL
            Dim acl As ACL_DTO = req.ACL
            ' An ACL supplied in the request takes precedence over the stored one, so permissions
            ' can be evaluated for an ACL that hasn't been saved. The entity is loaded only when
            ' no ACL is given, and a missing entity raises EntityNotFound.
            If acl Is Nothing Then
                acl = EntitySecurity.GetEffectiveACL(GetEntity(req.EntityID))
            End If
            'Get effective permission
            Dim perms = EntitySecurity.GetEffectivePermissions(EntitySecurity.GetEffectiveACEs(identity, acl))
            'Return results.
            Return New ServiceResponse(Of EffectivePermissions)(perms)
        End Function

        ''' <summary>
        ''' Gets the list of defined permissions.
        ''' </summary>
        <ServiceOperation()>
        Friend Function ListPermissions() As ServiceResponse(Of PermissionCollection) Implements IEntityService.ListPermissions
            ' Returns only the permission definitions registered for the Entity ACL type.
            Return New ServiceResponse(Of PermissionCollection)(SecurityManager.GetPermissions(ACLType.Entity))
        End Function

        ''' <summary>
        ''' Get security settings
        ''' </summary>
        <SessionOperation()>
        Friend Function GetSecurity(req As GetSecurityRequest) As ServiceResponse(Of SecurityDTO) Implements IEntityService.GetSecurity
            'Get for entity
            If req.EntityID.HasValue Then
                ' EntityID wins when both IDs are given. EntityTypeID is consulted only when
                ' EntityID is absent, and with neither present the method ends in the
                ' SourceRequired exception below.
                Dim sec = EntitySecurity.GetSecurity(GetEntity(req.EntityID.Value))
                Return New ServiceResponse(Of SecurityDTO)(sec)
            End If
            'Get for type
            If req.EntityTypeID.HasValue Then
                ' Security here is derived from the entity type and an optional parent. A missing
                ' ParentID gives a Nothing parent, but a ParentID that is given and doesn't load
                ' throws ParentNotFound.
                Dim type = GetEntityType(req.EntityTypeID.Value)
                Dim parent = GetParent(req.ParentID)
                Return New ServiceResponse(Of SecurityDTO)(EntitySecurity.GetSecurity(type, parent))
            End If
            'Error
            Throw New ServiceException(IEntityService.Error.SourceRequired, "Entity ID or Entity Type ID must be specified.")
        End Function

        ''' <summary>
        ''' Update security settings
        ''' </summary>
        <SessionOperation()>
        Friend Function SetSecurity(req As SetSecurityRequest) As ServiceResponse Implements IEntityService.SetSecurity
            'Set Security
            EntitySecurity.SetSecurity(Me.GetEntity(req.EntityID), req.ACL, req.IsCreate, AddressOf GetIdentity)
            'Return ok
            Return ServiceResponse.OK
        End Function


        ''' <summary>
        ''' Cascade security settings.
        ''' </summary>
        <ServiceOperation()>
        Friend Function CascadeSecurity(req As CascadeRequest) As ServiceResponse(Of TaskDTO) Implements IEntityService.CascadeSecurity
            ' The operation returns as soon as the task has been started, with a TaskDTO that
            ' holds only the task ID, and callers follow the work through that ID. Reparent,
            ' SetStatus and UpdateTags use the same pattern with their own task classes.
            Dim task = CascadeTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        ''' <summary>
        ''' Reparent entities
        ''' </summary>
        <ServiceOperation()>
        Friend Function Reparent(req As ReparentRequest) As ServiceResponse(Of TaskDTO) Implements IEntityService.Reparent
            Dim task = ReparentTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        ''' <summary>
        ''' Set Entity Status
        ''' </summary>
        <ServiceOperation()>
        Friend Function SetStatus(req As SetStatusRequest) As ServiceResponse(Of TaskDTO) Implements IEntityService.SetStatus
            Dim task = EntityStatusTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        ''' <summary>
        ''' Update tags on multiple entities
        ''' </summary>
        <ServiceOperation()>
        Friend Function UpdateTags(req As UpdateTagsRequest) As ServiceResponse(Of TaskDTO) Implements IEntityService.UpdateTags
            Dim task = UpdateTagsTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

#Region " HELPERS "

        ''' <summary>
        ''' Turns an entity that fails to load into a ServiceException with EntityNotFound, so
        ''' callers never receive Nothing.
        ''' </summary>
        Private Shared Function GetEntity(id As Integer) As EntityBase
            'Get entity
            Dim ent = EntityBase.Load(id)
            'Check for entity
            If ent Is Nothing Then
                Throw New ServiceException(IEntityService.Error.EntityNotFound, "Entity ID {0} not found.", id)
            End If
            'Return entity
            Return ent
        End Function

        Private Shared Function GetEntityType(id As Integer) As EntityType
            'Get entity
            Dim et = EntityType.Load(id)
            'Check for entity
            If et Is Nothing Then
                Throw New ServiceException(IEntityService.Error.EntityTypeNotFound, "Entity Type ID {0} not found.", id)
            End If
            'Return
            Return et
        End Function

        ''' <summary>
        ''' Unlike the other helpers, an absent ID is valid here and yields Nothing, meaning no
        ''' parent. Only an ID that is given but doesn't load is an error.
        ''' </summary>
        Private Shared Function GetParent(id As Integer?) As EntityBase
            If id.HasValue = False Then Return Nothing
            'Get entity
            Dim ent = EntityBase.Load(id.Value)
            'Check for entity
            If ent Is Nothing Then
                Throw New ServiceException(IEntityService.Error.ParentNotFound, "Parent ID {0} not found.", id.Value)
            End If
            'Return entity
            Return ent
        End Function

        ''' <summary>
        ''' Also handed to EntitySecurity.SetSecurity as a delegate, so any identity lookup made
        ''' through it raises IdentityNotFound for an unknown ID.
        ''' </summary>
        Private Shared Function GetIdentity(id As Integer) As Identity
            'Get entity
            Dim idy = Identity.Load(id)
            'Check for entity
            If idy Is Nothing Then
                Throw New ServiceException(IEntityService.Error.IdentityNotFound, "Identity ID {0} not found.", id)
            End If
            'Return entity
            Return idy
        End Function

#End Region

    End Class

#Region " TASKS "

    ''' <summary>
    ''' Background task that copies the root entity's own ACL entries onto each securable
    ''' descendant. Request.Update decides whether root entries are added unconditionally, and
    ''' Request.Delete decides whether descendant entries missing from the root are removed.
    ''' </summary>
    Friend NotInheritable Class CascadeTask
        Inherits ServiceTask

        Private ReadOnly Request As CascadeRequest

        Private Sub New(req As CascadeRequest)
            MyBase.New()
            Request = req
        End Sub

        Friend Shared Function Run(req As CascadeRequest) As TaskDTO
            Dim task As New CascadeTask(req)
            'Run
            task.RunTask(AddressOf task.Process, Nothing)
            'Return the task ID
            Return New TaskDTO(task.Id)
        End Function

        Private Sub Process(state As Object)

            ' One session and one transaction cover every descendant in the cascade, whereas
            ' UpdateTagsTask opens a separate transaction per entity.
            Using New CoreSession()
                Using New CoreTransaction()

                    CascadeACL()

                End Using
            End Using

        End Sub

        'Cascades the ACL to all sub entities of entity.
        Private Sub CascadeACL()

            'Get the root entity
            Dim ent = EntityBase.Load(Request.EntityID)
            If ent Is Nothing Then
                FailTask("Root entity not found.")
            End If

            'Get the ACL
            Dim acl = If(ent.InternalACL, New ACL)

            'Get descendants
            Dim descendants = ent.GetDescendantIDs
            'Add the steps
            AddSteps(descendants.Count)

            'Iterate
            For Each descendantID In descendants

                'Get the item
                Dim descendant = EntityBase.Load(descendantID)
                ' Descendants that no longer load, or whose type isn't securable, are skipped.
                ' They still advance progress, so the step total set by AddSteps is reached.
                If descendant IsNot Nothing AndAlso descendant.Type.IsSecurable Then
                    'Cascade security
                    Update(descendant, acl)
                End If

                'Increment the progress
                NextStep(1)

            Next

        End Sub

        'Update the ACL of the entity.
        Private Sub Update(ent As EntityBase, src As ACL)

            SetInfo("Updating '{0}' ...", ent.Name)

            'Update
            If Request.Update Then
                ' Update mode adds every root entry, whether or not the descendant already has an
                ' entry for that identity.
                For Each ace In src
                    ent.ACL.Add(ace.Identity, ace.Allowed, ace.Denied)
                Next
            Else
                ' Merge mode adds an entry only when the descendant has no ACL of its own or has
                ' no entry for that identity, so existing descendant entries are kept. Example:
                ' root {A, B} and descendant {B} gives A added and B left as it was.
                For Each ace In src
                    If ent.InternalACL Is Nothing OrElse ent.InternalACL.Contains(ace.Identity) = False Then
                        ent.ACL.Add(ace.Identity, ace.Allowed, ace.Denied)
                    End If
                Next
            End If

            'Delete
            If Request.Delete Then
                ' Runs after the additions, so entries just copied from the root are never
                ' removed. Descendant entries whose identity isn't in the root are dropped: root
                ' {A} and descendant {A, C} leaves {A}. A root with no ACL cascades as an empty
                ' ACL, which in this mode clears every own entry. Iteration walks a ToList
                ' snapshot while removals go through ent.ACL.
                If ent.InternalACL IsNot Nothing Then
                    For Each ace In ent.InternalACL.ToList
                        If src.Contains(ace.Identity) = False Then
                            ent.ACL.Remove(ace.Identity)
                        End If
                    Next
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Updates tags on a set of entities.
    ''' </summary>
    Friend NotInheritable Class UpdateTagsTask
        Inherits ServiceTask

        Private ReadOnly Request As UpdateTagsRequest
        Private ReadOnly TagsAdded As TagSet
        Private ReadOnly TagsRemoved As TagSet

        ''' <summary>
        ''' The request's tag lists are wrapped in TagSets once, here. Process can then test their
        ''' counts, and every entity reuses the same sets.
        ''' </summary>
        Private Sub New(req As UpdateTagsRequest)
            MyBase.New()
            Request = req
            TagsAdded = New TagSet(req.TagsAdded)
            TagsRemoved = New TagSet(req.TagsRemoved)
        End Sub

        Friend Shared Function Run(req As UpdateTagsRequest) As TaskDTO
            Dim task As New UpdateTagsTask(req)
            'Run
            task.RunTask(AddressOf task.Process, Nothing)
            'Return the task ID
            Return New TaskDTO(task.Id)
        End Function

        'Processes the task.
        Private Sub Process(state As Object)

            'Check for nothing to do
            If Request.EntityIDs Is Nothing OrElse Request.EntityIDs.Count = 0 Then
                ' A missing or empty entity list ends the task with a warning before any session
                ' is opened.
                AddWarn("Nothing to update.")
                Exit Sub
            End If
            ' The task also ends early with a warning when there are no tags to add and none to
            ' remove.
            If TagsAdded.Count = 0 AndAlso TagsRemoved.Count = 0 Then
                AddWarn("Nothing to update.")
                Exit Sub
            End If

            'Wrap everything in a session
            Using New CoreSession()

                'Update tags
                UpdateTags()

            End Using

        End Sub

        'Update tags on set of entities
        Private Sub UpdateTags()

            'Prepare progress
            AddSteps(Request.EntityIDs.Count)

            'Cache tags
            Dim tags As TagSet = Nothing

            'Run all tasks.
            For Each id As Integer In Request.EntityIDs
                'Prepare transaction
                Using New CoreTransaction()
                    'Load Entity
                    Dim ent = EntityBase.Load(id)
                    ' IDs that don't load are skipped without a message but still count a progress
                    ' step.
                    If ent IsNot Nothing Then
                        ' The known-tag set is fetched at the first entity that loads and is
                        ' reused for all later ones. If no entity loads, TagCache is never
                        ' queried.
                        If tags Is Nothing Then tags = TagCache.GetTags()
                        'Update tags
                        UpdateTags(ent, tags)
                    End If
                End Using
                ' Runs after the entity's transaction has closed, so each step marks one entity
                ' whose transaction is finished, whether it was updated or skipped.
                NextStep(1)
            Next

        End Sub

        'Update tags on entity
        Private Sub UpdateTags(ent As EntityBase, tags As TagSet)

            AddInfo("Updating '{0}' ...", ent.Name)

            'Remove tags
            For Each tag In TagsRemoved
                ' Removals run before additions, so a tag that is both removed and added ends up
                ' present when it is a known tag. A removed tag containing "*" goes to Tags.Clear;
                ' any other tag goes to Tags.Remove.
                If tag.Contains("*") Then
                    ent.Tags.Clear(tag)
                Else
                    ent.Tags.Remove(tag)
                End If
            Next

            'Add tags
            For Each tag In TagsAdded
                ' Only tags found in the cached tag set are added; tags in TagsAdded that aren't
                ' in it are skipped with no warning.
                If tags.Contains(tag) Then
                    ent.Tags.Add(tag)
                End If
            Next

        End Sub

    End Class

#End Region

End Namespace
