Imports Sydatra.Data
Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Services.Views

Namespace Services.Views
    Friend NotInheritable Class ViewService
        Inherits ServiceHost(Of IViewService, ViewService)
        Implements IViewService

#Region "IViewService Implementation"

        ''' <summary>
        ''' Rejects a non-blank custom ID that fails the pattern before any template lookup or
        ''' persistence. A blank or whitespace custom ID skips this check and is passed on to
        ''' SetCustomId unchanged.
        ''' </summary>
        <SessionOperation()>
        Friend Function AddView(view As ViewDTO) As ServiceResponse(Of Integer?) Implements IViewService.AddView
            If Not String.IsNullOrWhiteSpace(view.CustomId) AndAlso Not Pattern.CustomID.IsMatch(view.CustomId) Then Throw New ServiceException(IViewService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))

            Try
                ' TemplateId is a nullable value, so a DTO without one fails here with
                ' InvalidOperationException rather than a ServiceException.
                Dim template As QueryTemplate = QueryTemplate.Load(view.TemplateId.Value)
                ' A template that exists but is not creatable is reported the same way as a
                ' missing one, so callers cannot tell the two cases apart.
                If template Is Nothing OrElse Not template.IsCreatable Then
                    Throw New ServiceException(IViewService.Error.TemplateNotFound, My.Resources.VIEW_TEMPLATE_NOT_FOUND)
                End If

                ' New views from this service are always of ViewType.Default. The remaining fields
                ' are copied straight from the DTO.
                Dim queryView As New View(ViewType.Default, template, view.Name, view.Description, Nothing) With {
                    .Category = view.Category,
                    .IsPublic = view.IsPublic,
                    .IsShortcut = view.IsShortcut
                }

                ' A False result from SetCustomId is treated as a duplicate custom ID. The same
                ' error code is raised if the database rejects the value later during Persist.
                If Not queryView.SetCustomId(view.CustomId, True) Then
                    Throw New ServiceException(IViewService.Error.CustomIdNotUnique, My.Resources.VIEW_CUSTOM_ID_NOT_UNIQUE, view.CustomId)
                End If

                queryView.Persist()

                ' The Id is read after Persist, so it holds the identifier the new view received
                ' when it was stored.
                Return New ServiceResponse(Of Integer?)(queryView.Id)
            Catch e As UniqueConstraintException
                Log.Warn("Failed to add View.", e)
                Throw New ServiceException(IViewService.Error.CustomIdNotUnique, My.Resources.VIEW_CUSTOM_ID_NOT_UNIQUE, view.CustomId)
            End Try
        End Function

        <SessionOperation()>
        Friend Function CopyView(viewID As Integer) As ServiceResponse(Of Integer?) Implements IViewService.CopyView
            ' GetView throws ViewNotFound for an unknown ID, so the type check below only ever
            ' sees a loaded view.
            Dim queryView As View = GetView(viewID)
            If queryView.Type <> ViewType.Default Then Throw New NotSupportedException

            ' Only the copy is persisted; the source view is left untouched, and the caller
            ' receives the new view's Id.
            Dim copy As View = queryView.CopySourceView
            copy.Persist()

            Return New ServiceResponse(Of Integer?)(copy.Id)
        End Function

        <SessionOperation>
        Friend Function DeleteView(viewID As Integer, deleteLinked As Boolean) As ServiceResponse Implements IViewService.DeleteView
            ' Uses View.Load directly instead of GetView, so deleting an ID that does not exist is
            ' not an error and still returns OK.
            Dim queryView As View = View.Load(viewID)

            If queryView IsNot Nothing Then
                ' The type check runs before the admin check, so a non-default view gives
                ' NotSupportedException even for non-admins.
                If queryView.Type <> ViewType.Default Then Throw New NotSupportedException

                If Not User.GetCurrentUser.IsAdmin(Nothing) Then Throw New ServiceException(IViewService.Error.OperationNotAllowed, My.Resources.VIEW_DELETE_NOT_ALLOWED)

                ' Views linked to this one are either deleted with it or detached from it. Either
                ' way that happens before the view itself is deleted.
                If deleteLinked Then
                    queryView.DeleteLinkedViews()
                Else
                    queryView.UnlinkLinkedViews()
                End If

                queryView.Delete()
            End If

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function GetCategories() As ServiceResponse(Of List(Of String)) Implements IViewService.GetCategories
            Dim categories As List(Of String) = View.GetCategories(ViewType.Default, False).ToList

            Return New ServiceResponse(Of List(Of String))(categories)
        End Function

        ''' <summary>
        ''' Resolves a view by numeric ID or by custom ID and returns its name together with the
        ''' current user's view-state ID.
        ''' </summary>
        <SessionOperation()>
        Friend Function GetViewInfo(req As ViewInfoRequest) As ServiceResponse(Of ViewInfoDTO) Implements IViewService.GetViewInfo
            ' The numeric ID wins when both are supplied. The custom ID is only resolved through
            ' the cache when ID is empty, and the result is written back into the request.
            If Not req.ID.HasValue Then
                If String.IsNullOrWhiteSpace(req.CustomID) Then Throw New ServiceException(IViewService.Error.InvalidRequest, "ID or CustomID is required.")
                req.ID = GetViewID(req.CustomID)
            End If

            Dim queryView As View = GetView(req.ID.Value)
            Dim userID As Integer = User.GetCurrentUser.Id

            Dim viewInfo As New ViewInfoDTO With {
                .ID = queryView.Id,
                .Name = queryView.Name,
                .ViewStateID = ViewCache.GetViewStateID(queryView.Id, userID, req.IsEditor)
            }

            Return New ServiceResponse(Of ViewInfoDTO)(viewInfo)
        End Function

        <SessionOperation()>
        Friend Function GetViewStateID(customID As String) As ServiceResponse(Of String) Implements IViewService.GetViewStateID
            Dim userID As Integer = User.GetCurrentUser.Id
            ' Always asks for the non-editor state ID. An unknown custom ID throws ViewNotFound
            ' from GetViewID.
            Dim viewStateID As String = ViewCache.GetViewStateID(GetViewID(customID), userID, False)

            Return New ServiceResponse(Of String)(viewStateID)
        End Function

        <SessionOperation()>
        Friend Function GetViewStateIDs() As ServiceResponse(Of ViewStateIDs) Implements IViewService.GetViewStateIDs
            Dim ids As New ViewStateIDs
            Dim userID As Integer = User.GetCurrentUser.Id

            ' Each Add resolves one fixed custom ID and stores its state ID under that custom ID.
            ' If any one of these views is missing from the cache, the whole call fails with
            ' ViewNotFound and no partial map is returned.
            Add(ids, userID, "BuiltInViews")
            Add(ids, userID, "DataLoaderJobs")
            Add(ids, userID, "DocTypeAssignment")
            Add(ids, userID, "DocTypeSelection")
            Add(ids, userID, "DocTypes")
            Add(ids, userID, "EntitySecurity")
            Add(ids, userID, "EntTypeSecurity")
            Add(ids, userID, "EntityTypeSelection")
            Add(ids, userID, "EntityTypes")
            Add(ids, userID, "EventLog")
            Add(ids, userID, "ExpressionSelection")
            Add(ids, userID, "Expressions")
            Add(ids, userID, "ExtensionColumns")
            Add(ids, userID, "ExtensionColumnsAll")
            Add(ids, userID, "Extensions")
            Add(ids, userID, "FormFieldSelection")
            Add(ids, userID, "EntitySearch")
            Add(ids, userID, "GroupMembers")
            Add(ids, userID, "GroupUsers")
            Add(ids, userID, "Groups")
            Add(ids, userID, "IdentitySearch")
            Add(ids, userID, "Insights")
            Add(ids, userID, "JobHistory")
            Add(ids, userID, "Jobs")
            Add(ids, userID, "Licenses")
            Add(ids, userID, "MailQueue")
            Add(ids, userID, "ParentSelection")
            Add(ids, userID, "Plugins")
            Add(ids, userID, "Processes")
            Add(ids, userID, "RecycleBin")
            Add(ids, userID, "Reports")
            Add(ids, userID, "Resources")
            Add(ids, userID, "RuleScriptHistory")
            Add(ids, userID, "RuleScriptTagSelection")
            Add(ids, userID, "RuleScriptTags")
            Add(ids, userID, "RuleScriptSelection")
            Add(ids, userID, "RuleScripts")
            Add(ids, userID, "SearchColumnSelection")
            Add(ids, userID, "SearchGroupItems")
            Add(ids, userID, "SearchGroups")
            Add(ids, userID, "SelectionListItemsAll")
            Add(ids, userID, "SelectionLists")
            Add(ids, userID, "SyncSettings")
            Add(ids, userID, "SystemSettings")
            Add(ids, userID, "VariableSelection")
            Add(ids, userID, "Variables")
            Add(ids, userID, "TagSelection")
            Add(ids, userID, "Tags")
            Add(ids, userID, "UserGroups")
            Add(ids, userID, "Users")
            Add(ids, userID, "ViewPublisher")

            Return New ServiceResponse(Of ViewStateIDs)(ids)
        End Function

        <SessionOperation()>
        Friend Function LoadView(viewID As Integer) As ServiceResponse(Of ViewDTO) Implements IViewService.LoadView
            Dim queryView As View = GetView(viewID)
            ' The editor state (IsEditor = True) for the current user is the one that SaveView and
            ' CommitView commit later.
            Dim map As New ViewStateIDProvider With {.UserID = User.GetCurrentUser.Id, .ViewID = queryView.Id, .IsEditor = True}

            ' The editor state is reverted before the DTO is built, so loading a view for editing
            ' starts from its committed state.
            queryView.GetState(map).Revert()

            Dim dto As New ViewDTO With {
                .Id = queryView.Id,
                .CustomId = queryView.CustomId,
                .Category = queryView.Category,
                .Name = queryView.Name,
                .Description = queryView.Description,
                .IsBuiltIn = (queryView.Type = ViewType.BuiltIn),
                .IsPublic = queryView.IsPublic,
                .IsShortcut = queryView.IsShortcut,
                .IsSystem = (queryView.Type = ViewType.System),
                .TemplateId = queryView.Template.Id,
                .CreatedBy = queryView.CreatedBy,
                .CreatedDate = queryView.CreatedDate,
                .ChangedBy = queryView.ChangedBy,
                .ChangedDate = queryView.ChangedDate
            }

            Return New ServiceResponse(Of ViewDTO)(dto)
        End Function

        <SessionOperation(CommitOnEntry:=True)>
        Friend Function SaveView(view As ViewDTO) As ServiceResponse Implements IViewService.SaveView
            Try
                Dim queryView As View = GetView(view.Id.Value)

                ' Custom IDs of built-in views cannot be changed here. A blank custom ID on other
                ' views leaves the stored one in place rather than clearing it.
                If queryView.Type <> ViewType.BuiltIn AndAlso Not String.IsNullOrWhiteSpace(view.CustomId) Then
                    If Not Pattern.CustomID.IsMatch(view.CustomId) Then Throw New ServiceException(IViewService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
                    If Not queryView.SetCustomId(view.CustomId, True) Then
                        Throw New ServiceException(IViewService.Error.CustomIdNotUnique, My.Resources.VIEW_CUSTOM_ID_NOT_UNIQUE, view.CustomId)
                    End If
                End If

                ' Unlike the custom ID, these fields are always overwritten, so a DTO with an
                ' empty Name or Category clears those values.
                queryView.Category = view.Category
                queryView.Name = view.Name
                queryView.Description = view.Description
                queryView.IsPublic = view.IsPublic
                queryView.IsShortcut = view.IsShortcut

                Dim map As New ViewStateIDProvider With {.UserID = User.GetCurrentUser.Id, .ViewID = queryView.Id, .IsEditor = True}

                ' After the metadata update, the current user's editor state is committed as part
                ' of the same save.
                queryView.GetState(map).Commit()
            Catch e As UniqueConstraintException
                Throw New ServiceException(IViewService.Error.CustomIdNotUnique, My.Resources.VIEW_CUSTOM_ID_NOT_UNIQUE, view.CustomId)
            End Try

            Return ServiceResponse.OK
        End Function

#End Region

#Region "Public Functions"

        <SessionOperation()>
        Public Function CommitView(viewID As Integer) As ServiceResponse Implements IViewService.CommitView
            ' Commits the current user's editor state without touching any view metadata; this is
            ' the state-only counterpart of SaveView.
            Dim queryView As View = GetView(viewID)
            Dim map As New ViewStateIDProvider With {.IsEditor = True, .UserID = User.GetCurrentUser.Id, .ViewID = queryView.Id}

            queryView.GetState(map).Commit()

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function GetViewState(viewStateID As String) As ServiceResponse(Of String) Implements IViewService.GetViewState
            ' The view, user and editor flag are all parsed from the state ID string. The view ID
            ' in it must be present, and the view must still exist or GetView throws.
            Dim map As New ViewStateIDProvider(viewStateID)
            Dim viewState As ViewState = GetView(map.ViewID.Value).GetState(map)
            ' The result is "bounds|design", each part being Base64 of the binary-serialized
            ' object. Base64 output never contains '|', so the separator cannot clash with the
            ' data.
            Dim bounds As String = Convert.ToBase64String(ContractSerializer.ToBinary(viewState.Bounds))
            Dim design As String = Convert.ToBase64String(ContractSerializer.ToBinary(viewState.Design))

            Return New ServiceResponse(Of String)($"{bounds}|{design}")
        End Function

        <SessionOperation()>
        Friend Function SetViewState(viewStateID As String, state As String) As ServiceResponse Implements IViewService.SetViewState
            Dim map As New ViewStateIDProvider(viewStateID)
            Dim viewState As ViewState = GetView(map.ViewID.Value).GetState(map)
            ' Expects exactly the format produced by GetViewState: components(0) holds the bounds
            ' and components(1) holds the design.
            Dim components() As String = state.Split("|"c)

            viewState.Bounds = ContractSerializer.FromBinary(Of ViewBounds)(Convert.FromBase64String(components(0)))
            viewState.Design = ContractSerializer.FromBinary(Of ViewDesign)(Convert.FromBase64String(components(1)))
            ' Both parts are assigned before a single Save, so bounds and design are stored
            ' together.
            viewState.Save()

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function ResetViews(req As ViewResetRequest) As ServiceResponse Implements IViewService.ResetViews
            Dim currentUserID As Integer = User.GetCurrentUser.Id
            ' Non-admins may reset only their own views. They must send a non-empty UserIDs list
            ' containing nothing but their own ID. For example, if the current user is 7, the list
            ' {7} is accepted, while {7, 9}, an empty list or no list is rejected.
            If Not User.GetCurrentUser.IsAdmin(Nothing) AndAlso
                (req.UserIDs Is Nothing OrElse req.UserIDs.Count = 0 OrElse req.UserIDs.Any(Function(id) id <> currentUserID)) Then
                Throw New ServiceException(IViewService.Error.OperationNotAllowed, "Resetting views of other users is not allowed.")
            End If

            ' The mask is filled in step by step and its ID is taken after each change. Fields
            ' that are left unset widen the reset; with no view IDs and no user IDs, only the
            ' empty mask's ID is passed, once.
            Dim map As New ViewStateMask

            If req.ViewIDs Is Nothing OrElse req.ViewIDs.Count = 0 Then
                If req.UserIDs Is Nothing OrElse req.UserIDs.Count = 0 Then
                    View.ResetViews(map.GetID)
                Else
                    ' Only UserID is set on this path, so each call resets one user's state across
                    ' views.
                    For Each userID As Integer In req.UserIDs
                        map.UserID = userID
                        View.ResetViews(map.GetID)
                    Next
                End If
            Else
                For Each viewID As Integer In req.ViewIDs
                    ' ViewID stays set while the user loop below rewrites UserID. For example,
                    ' views {1, 2} with users {5, 6} give four resets: (1,5), (1,6), (2,5) and
                    ' (2,6).
                    map.ViewID = viewID

                    ' With no user list, UserID is never assigned on this path, so each call
                    ' covers one view for every user.
                    If req.UserIDs Is Nothing OrElse req.UserIDs.Count = 0 Then
                        View.ResetViews(map.GetID)
                    Else
                        For Each userID As Integer In req.UserIDs
                            map.UserID = userID
                            View.ResetViews(map.GetID)
                        Next
                    End If
                Next
            End If

            Return ServiceResponse.OK
        End Function

#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Looks up the non-editor state ID of one view by its custom ID and stores it in the map
        ''' under that same custom ID.
        ''' </summary>
        Private Shared Sub Add(map As ViewStateIDs, userID As Integer, customID As String)
            Dim viewStateID As String = ViewCache.GetViewStateID(GetViewID(customID), userID, False)
            map.Add(customID, viewStateID)
        End Sub

        ''' <summary>
        ''' Resolves a custom ID through the view cache. When nothing is found it throws
        ''' ViewNotFound, tagged with the custom ID.
        ''' </summary>
        Private Shared Function GetViewID(customID As String) As Integer
            Dim viewID As Integer? = ViewCache.GetViewID(customID)
            If Not viewID.HasValue Then Throw _
                New ServiceException(IViewService.Error.ViewNotFound, My.Resources.VIEW_NOT_FOUND) _
                .AddTag("CustomID", customID)

            Return viewID.Value
        End Function

        ''' <summary>
        ''' Shared loader for the operations that need an existing view. When the view is missing it
        ''' throws ViewNotFound, tagged with the numeric ID, instead of returning Nothing.
        ''' </summary>
        Private Shared Function GetView(viewID As Integer) As View
            Dim queryView As View = View.Load(viewID)
            If queryView Is Nothing Then Throw _
                New ServiceException(IViewService.Error.ViewNotFound, My.Resources.VIEW_NOT_FOUND) _
                .AddTag("ID", viewID)

            Return queryView
        End Function

#End Region

    End Class
End Namespace
