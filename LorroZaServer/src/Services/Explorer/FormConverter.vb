' Builds the property map that describes how an explorer folder's form is set up for a given
' entity request. Convert looks up the form's FormClass, ignoring case, in a table of converters.
' The matching converter casts the form to its concrete type and writes values into the shared map
' under fixed keys: document, view and extension ids, query context filters scoped to the entity
' and folder, per-user view-state ids, and permission flags read from the request. An unknown form
' class gives an empty map. Helpers build the filter collections, list the child entity types the
' user may create, resolve view ids and substitute data tags in URLs and HTML.
Imports LorroZa.Core
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Explorer
Imports Sydatra.Data.Entities

Namespace Services.Explorer
	Friend NotInheritable Class FormConverter
		''' <summary>
		''' Key strings of the returned map; renaming one changes the names every consumer of the
		''' map must read.
		''' </summary>
		Private Const ALLOW_ADD_CHILDREN As String = "AllowAddChildren"
		Private Const ALLOW_ADD_FILES As String = "AllowAddFiles"
		Private Const ALLOW_DELETE_FILES As String = "AllowDeleteFiles"
		Private Const ALLOW_EDIT As String = "AllowEdit"
		Private Const ALLOW_REPLACE_FILE As String = "AllowReplaceFile"
		Private Const ALLOW_CREATE_ENTITY As String = "AllowCreateEntity"
		Private Const ALLOW_UPLOADS As String = "AllowUploads"
		Private Const DOUBLE_CLICK_MODE As String = "DoubleClickMode"
		Private Const LIST_DATA_ENABLE_CREATE As String = "EnableCreateListData"
		Private Const LIST_DATA_ENABLE_DELETE As String = "EnableDeleteListData"
		Private Const LIST_DATA_ENABLE_UPDATE As String = "EnableUpdateListData"
		Private Const LIST_DATA_ALLOW_EDIT As String = "AllowUpdateListData"
		Private Const LIST_DATA_ALLOW_DELETE As String = "AllowDeleteListData"
		Private Const HIDE_NAVIGATION As String = "HideNavigation"
		Private Const PROMPT_AFTER_CREATE As String = "PromptAfterCreate"

		Private Const CANVAS_ID As String = "CanvasID"
		Private Const CONTEXT_FILTERS As String = "ContextFilters"
		Private Const ENTITY_TYPES As String = "EntityTypes"
		Private Const HTML As String = "HTML"
		Private Const URL As String = "URL"

		Private Const VIEW_STATE_ID As String = "ViewStateID"
		Private Const EXTENSION_ID As String = "ExtensionID"

		''' <summary>
		''' Converters fill the map they are given in place instead of returning a new one, so
		''' Convert owns creation of the map.
		''' </summary>
		Private Delegate Sub Converter(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
		''' <summary>
		''' A FormClass such as "canvasform" also matches, but the form object must really be of the
		''' named type or the converter's DirectCast throws InvalidCastException.
		''' </summary>
		Private Shared ReadOnly Converters As New Dictionary(Of String, Converter)(StringComparer.OrdinalIgnoreCase) From {
			{"CanvasForm", AddressOf ConvertCanvas},
			{"ContentListForm", AddressOf ConvertContentList},
			{"CustomForm", AddressOf ConvertCustom},
			{"FileExplorerForm", AddressOf ConvertFileExplorer},
			{"FileFolderForm", AddressOf ConvertFileFolder},
			{"HtmlTemplateForm", AddressOf ConvertHtml},
			{"ListDataForm", AddressOf ConvertListData}
		}

		Friend Shared Function Convert(folder As ExplorerFolder, req As EntityRequest) As PropertyCollection
			Dim map As New PropertyCollection

			Dim proc As Converter = Nothing
			' An unmatched form class is not an error; the caller simply receives an empty map.
			If Converters.TryGetValue(folder.Form.FormClass, proc) Then
				proc(folder, req, map)
			End If

			Return map
		End Function

		Private Shared Sub ConvertCanvas(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As CanvasForm = DirectCast(folder.Form, CanvasForm)
			map(CANVAS_ID) = form.Document.ID
		End Sub

		Private Shared Sub ConvertContentList(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As ContentListForm = DirectCast(folder.Form, ContentListForm)

			' Content lists are scoped with a single "DescendantsOnly" filter on the request's
			' entity id.
			map(CONTEXT_FILTERS) = GetContextFilters("DescendantsOnly", req.Entity.ID)
			map(VIEW_STATE_ID) = GetViewStateID(req, folder.ID, form.View.ID)

			map(ALLOW_CREATE_ENTITY) = form.AllowCreateEntity
			map(DOUBLE_CLICK_MODE) = CInt(form.DoubleClickMode)
			map(PROMPT_AFTER_CREATE) = form.PromptAfterCreate

			' ALLOW_ADD_CHILDREN is written whatever the form setting is, but ENTITY_TYPES is
			' computed only when the form allows creation and the user holds AddChildren, so the
			' key is absent otherwise.
			Dim allowAdds As Boolean = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.AddChildren)
			map(ALLOW_ADD_CHILDREN) = allowAdds
			If form.AllowCreateEntity AndAlso allowAdds Then
				map(ENTITY_TYPES) = GetEntityTypes(req, form.View)
			End If
		End Sub

		Private Shared Sub ConvertCustom(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As CustomForm = DirectCast(folder.Form, CustomForm)

			map(URL) = ReplaceTags(req.Entity.ID, form.URL)
			map(HIDE_NAVIGATION) = form.IsNavigationHidden
		End Sub

		Private Shared Sub ConvertFileExplorer(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As FileExplorerForm = DirectCast(folder.Form, FileExplorerForm)

			' Which filters are produced depends on the form's ExplorerMode; see
			' GetFileExplorerFilters.
			map(CONTEXT_FILTERS) = GetFileExplorerFilters(req.Entity.ID, folder.ID, form.ExplorerMode)
			' GetViewID may load a built-in view from storage, so the view id here is not always a
			' plain property of the form.
			map(VIEW_STATE_ID) = GetViewStateID(req, folder.ID, GetViewID(form))
		End Sub

		Private Shared Sub ConvertFileFolder(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As FileFolderForm = DirectCast(folder.Form, FileFolderForm)

			map(CONTEXT_FILTERS) = GetFileFolderFilters(req.Entity.ID, folder.ID)
			map(VIEW_STATE_ID) = GetViewStateID(req, folder.ID, GetViewID(form))
			map(ALLOW_UPLOADS) = form.AllowUploads
			' These flags come from the request user's permissions on the entity, not from the
			' form; only ALLOW_UPLOADS is a form setting.
			map(ALLOW_ADD_FILES) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.AddFiles)
			map(ALLOW_DELETE_FILES) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.DeleteFiles)
			map(ALLOW_EDIT) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.EditFormData)
			map(ALLOW_REPLACE_FILE) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ReplaceFile)
		End Sub

		Private Shared Sub ConvertHtml(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As HtmlTemplateForm = DirectCast(folder.Form, HtmlTemplateForm)

			' A form without a Resource yields Nothing through the null-conditional call, and
			' ReplaceTags hands that back unchanged, so HTML is then Nothing.
			map(HTML) = ReplaceTags(req.Entity.ID, form.Resource?.GetStringContent())
		End Sub

		Private Shared Sub ConvertListData(folder As ExplorerFolder, req As EntityRequest, map As PropertyCollection)
			Dim form As ListDataForm = DirectCast(folder.Form, ListDataForm)

			' List data forms carry both a document id and an extension id, and are scoped to the
			' entity alone rather than its descendants.
			map(CANVAS_ID) = form.Document.ID
			map(EXTENSION_ID) = form.Extension.ID
			map(VIEW_STATE_ID) = GetViewStateID(req, folder.ID, form.View.ID)
			map(CONTEXT_FILTERS) = GetContextFilters("EntityOnly", req.Entity.ID)
			' The LIST_DATA_ALLOW keys report user permissions, while the LIST_DATA_ENABLE keys
			' report the form's own settings.
			map(LIST_DATA_ALLOW_EDIT) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.EditFormData)
			map(LIST_DATA_ALLOW_DELETE) = req.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.Delete)
			map(LIST_DATA_ENABLE_CREATE) = form.IsCreateAllowed
			map(LIST_DATA_ENABLE_DELETE) = form.IsDeleteAllowed
			map(LIST_DATA_ENABLE_UPDATE) = form.IsUpdateAllowed
		End Sub

#Region "Context Filters"
		''' <summary>
		''' Builds a collection holding one filter, named by id, on the "entityId" parameter.
		''' </summary>
		Private Shared Function GetContextFilters(id As String, entID As Integer) As ContextFilterCollection
			Return New ContextFilterCollection(id, "entityId", entID)
		End Function

		Private Shared Function GetFileExplorerFilters(entID As Integer, folderID As Integer, mode As FileExplorerMode) As ContextFilterCollection
			Dim filters As New ContextFilterCollection

			' A mode not listed below leaves the collection empty. EntityAndFolder adds two
			' filters, the entity itself plus the folder and its descendants.
			Select Case mode
				Case FileExplorerMode.EntityAndDescendants
					filters.Add("EntityAndDescendants", "entityId", entID)

				Case FileExplorerMode.EntityOnly
					filters.Add("EntityOnly", "entityId", entID)

				Case FileExplorerMode.EntityAndFolder
					filters.Add("EntityOnly", "entityId", entID)
					filters.Add("FolderAndDescendants", "folderId", folderID)

			End Select

			Return filters
		End Function

		''' <summary>
		''' File folders always get exactly two filters: the entity alone and the folder alone.
		''' </summary>
		Private Shared Function GetFileFolderFilters(entID As Integer, folderID As Integer) As ContextFilterCollection
			Dim filters As New ContextFilterCollection
			filters.Add("EntityOnly", "entityId", entID)
			filters.Add("FolderOnly", "folderId", folderID)

			Return filters
		End Function
#End Region

		''' <summary>
		''' Collects the child types linked from the entity's type into a dictionary keyed by type
		''' id, so a type linked twice appears once. If the view has entity-type targets, only ids
		''' listed in view.Bounds.Anchor(0) are kept, in that order; otherwise all linked types are.
		''' Each candidate must grant CreateEntity to the user. Example: linked types 5 and 7 with
		''' anchor ids {7, 9} give only type 7, because 9 is not linked and is skipped.
		''' </summary>
		Private Shared Function GetEntityTypes(req As EntityRequest, view As View) As EntityTypeCollection
			Dim children As New EntityTypeCollection

			Dim dict As New Dictionary(Of Integer, EntityType)
			For Each link As EntityTypeLink In req.Entity.Type.Links
				dict(link.ChildType.ID) = link.ChildType
			Next

			Dim et As EntityType = Nothing
			If view.HasEntTypeTargets Then
				For Each id As Integer In view.Bounds.Anchor(0)
					et = Nothing
					If dict.TryGetValue(id, et) AndAlso et.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.CreateEntity, req.User) Then
						children.Add(ConvertEntityType(et))
					End If
				Next
			Else
				For Each type As EntityType In dict.Values
					If type.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.CreateEntity, req.User) Then
						children.Add(ConvertEntityType(type))
					End If
				Next
			End If

			' Results are ordered by Name using String.CompareTo, which is culture-sensitive.
			If children.Count > 1 Then
				children.Sort(Function(t1, t2) t1.Name.CompareTo(t2.Name))
			End If

			Return children
		End Function

		''' <summary>
		''' Copies only id, icon and name, which is all the map exposes about each creatable type.
		''' </summary>
		Private Shared Function ConvertEntityType(src As EntityType) As EntityTypeDTO
			Return New EntityTypeDTO With {
				.ID = src.ID,
				.Icon = src.Icon,
				.Name = src.Name
			}
		End Function

		''' <summary>
		''' With UseBuiltInView set, the view is loaded by BuiltInViewID and its loaded ID is
		''' returned; otherwise the form's own View supplies the id.
		''' </summary>
		Private Shared Function GetViewID(form As ViewFormBuiltInOptional) As Integer
			Dim viewID As Integer
			If form.UseBuiltInView Then
				viewID = ElementWithCustomId(Of View, Integer).Load(form.BuiltInViewID).ID
			Else
				viewID = form.View.ID
			End If
			Return viewID
		End Function

		''' <summary>
		''' The id is derived from user, entity, folder and view together, so each user sees
		''' separate saved state for the same view in different folders or entities.
		''' </summary>
		Private Shared Function GetViewStateID(req As EntityRequest, folderID As Integer, viewID As Integer) As String
			Return New ViewStateIDProvider With {
				.UserID = req.User.ID,
				.EntityID = req.Entity.ID,
				.FolderID = folderID,
				.ViewID = viewID
			}.GetID()
		End Function

		''' <summary>
		''' Blank or whitespace text is returned as is without creating a tag session. Otherwise
		''' tags are resolved against entID, with 0 and Nothing for the remaining context arguments.
		''' </summary>
		Private Shared Function ReplaceTags(entID As Integer, text As String) As String
			If String.IsNullOrWhiteSpace(text) Then Return text
			Return New DataTagSession(Nothing, Nothing, Nothing, Nothing).ReplaceTags(text, entID, 0, Nothing)
		End Function
	End Class
End Namespace
