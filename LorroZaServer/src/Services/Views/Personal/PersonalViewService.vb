Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Services.Views.Personal
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Personalization
Imports LorroZa.Core.Security
Imports LorroZa.Core.Workspace
Imports LorroZa.Server.Configuration
Imports LorroZa.Server.DataLoader
Imports LorroZa.Core.Maintenance
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Actions
Imports LorroZa.Services
Imports Sydatra.Logging

Namespace Services.Views.Personal
	''' <summary>
	''' Exposes personal view operations to session callers: loading, editing, copying, categorising
	''' and deleting views, and committing or reverting their cached state. Access is checked per
	''' operation: Load allows public views, the owner or an admin; Save needs ownership; Delete and
	''' SetCategory skip views owned by others.
	''' </summary>
	Friend NotInheritable Class PersonalViewService
		Inherits ServiceHost(Of IPersonalViewService, PersonalViewService)
		Implements IPersonalViewService

		''' <summary>
		''' Custom IDs passed to GetViewStateID to look up the state IDs of the global and personal
		''' view browsers.
		''' </summary>
		Private Const VIEW_GLOBAL As String = "ViewBrowserGlobal"
		Private Const VIEW_PERSONAL As String = "ViewBrowserPersonal"

		<SessionOperation()>
		Friend Function Commit(ByVal viewID As Integer) As ServiceResponse Implements IPersonalViewService.Commit
			Dim v = LoadView(viewID)
			' Looks up the state ID from the cache by view ID alone, unlike Load, which also
			' passes the current user, and commits that state.
			v.GetState(ViewCache.GetViewStateID(v.Id), False).Commit()
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function Delete(ByVal req As DeleteRequest) As ServiceResponse Implements IPersonalViewService.Delete
			Dim currentUser = User.GetCurrentUser
			' Each ID is handled on its own: missing views and views owned by others are skipped
			' without error, so the call returns OK even if nothing was deleted.
			For Each id In req.ViewIDs
				Dim item = View.Load(id)
				If item IsNot Nothing AndAlso item.Owner.Id = currentUser.Id Then
					item.Delete()
				End If
			Next
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function GetCategories() As ServiceResponse(Of List(Of String)) Implements IPersonalViewService.GetCategories
			Dim v = View.GetCategories(ViewType.Standard, True)
			Return New ServiceResponse(Of List(Of String))(v.ToList)
		End Function

		<SessionOperation()>
		Friend Function GetGlobalViewStateID() As ServiceResponse(Of String) Implements IPersonalViewService.GetGlobalViewStateID
			' Throws ViewNotFound instead of returning a blank ID when the cache has no state for
			' the global browser.
			Return New ServiceResponse(Of String)(GetViewStateID(VIEW_GLOBAL))
		End Function

		<SessionOperation()>
		Friend Function GetPersonalViewStateID() As ServiceResponse(Of String) Implements IPersonalViewService.GetPersonalViewStateID
			Return New ServiceResponse(Of String)(GetViewStateID(VIEW_PERSONAL))
		End Function


		<SessionOperation()>
		Friend Function Load(ByVal viewID As String) As ServiceResponse(Of PersonalViewDTO) Implements IPersonalViewService.Load
			Dim v = LoadView(viewID)
			Dim currentUser = User.GetCurrentUser
			' A view is readable when it is public, when the caller owns it, or when the caller is
			' an admin; any other case throws ViewNotAccessible tagged with the requested ID.
			If Not (v.IsPublic OrElse v.IsOwner OrElse currentUser.IsAdmin(Nothing)) Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.ViewNotAccessible, "View not accessible.").AddTag("ID", viewID)
			Else
				' The view is recorded in the user's recent views only after the access check
				' passes, before the DTO is built.
				currentUser.Preferences.RecentViews.Insert(v.Id)
				Dim dto As New PersonalViewDTO With {
					.ViewID = v.Id,
					.ViewStateID = ViewCache.GetViewStateID(v.Id, currentUser),
					.[Type] = v.Template.Name,
					.Category = v.Category,
					.Name = v.Name,
					.Description = v.Description,
					.IsPublic = v.IsPublic,
					.IsOwner = v.IsOwner
				}
				Return New ServiceResponse(Of PersonalViewDTO)(dto)
			End If

		End Function

		<SessionOperation()>
		Friend Function Reset(ByVal viewID As Integer) As ServiceResponse Implements IPersonalViewService.Reset
			Dim v = LoadView(viewID)
			' Reverts the cached state to its source, the counterpart of Commit, using the same
			' state ID lookup.
			v.GetState(ViewCache.GetViewStateID(v.Id), False).RevertToSource()
			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function Save(ByVal src As PersonalViewDTO) As ServiceResponse Implements IPersonalViewService.Save
			' Validation runs before the view is loaded, so bad input is reported even when the ID
			' does not exist.
			Validate(src)
			Dim v = LoadView(src.ViewID)
			If Not v.IsOwner Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.ViewNotAccessible, "View not accessible.").AddTag("ID", src.ViewID)
			End If

			'Load the data from the model
			v.Category = src.Category
			v.Name = src.Name
			v.Description = src.Description
			v.IsPublic = src.IsPublic

			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function SaveAs(ByVal src As PersonalViewDTO) As ServiceResponse(Of Integer?) Implements IPersonalViewService.SaveAs
			Validate(src)

			' The new view's state ID provider is keyed by the current user and the source view's
			' ID.
			Dim provider As New ViewStateIDProvider With {
				.UserID = User.GetCurrentUser.Id,
				.ViewID = src.ViewID
			}

			' Creates a new user view from the source view and returns the new view's ID, not the
			' source's.
			Dim v = LoadView(src.ViewID).CreateUserView(provider, src.Name, src.Description)

			'Load the data from the model
			v.Category = src.Category
			v.IsPublic = src.IsPublic

			Return New ServiceResponse(Of Integer?)(v.Id)
		End Function
		<SessionOperation()>
		Friend Function SetCategory(ByVal req As CategoryRequest) As ServiceResponse Implements IPersonalViewService.SetCategory
			' The category is validated once, before the loop, so one bad category rejects the
			' whole request.
			ValidateCategory(req.Category)

			Dim currentUser = User.GetCurrentUser
			For Each id In req.ViewIDs
				Dim item = View.Load(id)
				If item IsNot Nothing AndAlso item.Owner.Id = currentUser.Id Then
					item.Category = req.Category
				End If
			Next
			Return ServiceResponse.OK
		End Function

		Private Shared Function GetViewStateID(ByVal customID As String) As String
			' Nothing is passed as the second argument, so the lookup is not tied to a user; a
			' null or blank result becomes ViewNotFound.
			Dim str = ViewCache.GetViewStateID(customID, Nothing)
			If String.IsNullOrWhiteSpace(str) Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.ViewNotFound, "View not found.").AddTag("ID", customID)
			Else
				Return str
			End If
		End Function

		Private Shared Function LoadView(ByVal viewID As String) As View
			Dim v As View
			Dim id As Integer
			' A numeric string such as "42" loads by integer ID; any other string, such as "abc",
			' loads by that string.
			If Integer.TryParse(viewID, id) Then
				v = View.Load(id)
			Else
				v = View.Load(viewID)
			End If
			If v Is Nothing Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.ViewNotFound, "View not found.").AddTag("ID", viewID)
			Else
				Return v
			End If
		End Function

		Private Shared Function LoadView(ByVal viewID As Integer) As LorroZa.Core.Queries.View
			Dim v = View.Load(viewID)
			If v Is Nothing Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.ViewNotFound, "View not found.").AddTag("ID", viewID)
			Else
				Return v
			End If
		End Function

		''' <summary>
		''' Checks run in order and the first failure is thrown: Name must be non-blank and at most
		''' 255 characters (256 fails), Description may be blank but at most 1000 characters, then
		''' the category is checked.
		''' </summary>
		Private Shared Sub Validate(ByVal src As PersonalViewDTO)
			If String.IsNullOrWhiteSpace(src.Name) Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.InvalidName, "Name is required.")
			ElseIf src.Name.Length > 255 Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.InvalidName, "Name must be 255 characters or less.")
			ElseIf Not String.IsNullOrWhiteSpace(src.Description) AndAlso src.Description.Length > 1000 Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.InvalidDescription, "Description must be 1000 characters or less.")
			Else
				ValidateCategory(src.Category)
			End If
		End Sub
		Private Shared Sub ValidateCategory(ByVal category As String)
			' A blank or null category is always accepted; a non-blank one of 101 characters or
			' more throws InvalidCategory.
			If Not String.IsNullOrWhiteSpace(category) AndAlso category.Length > 100 Then
				Throw New Sydatra.Server.Services.ServiceException(IPersonalViewService.Error.InvalidCategory, "Category must be 100 characters or less.")
			End If
		End Sub

	End Class

End Namespace
