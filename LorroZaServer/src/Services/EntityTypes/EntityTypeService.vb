Imports Sydatra.Data.Collections
Imports Sydatra.Core.Internals
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Data
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.Security
Imports LorroZa.Server.Security
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Files
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags

Namespace Services.EntityTypes

	''' <summary>
	''' Serves entity type create, read, update, delete, listing and search operations. Each
	''' operation loads records through the private Get helpers, which throw a ServiceException with
	''' an IEntityTypeService.Error code instead of returning Nothing, so callers never see a null
	''' type, document type or identity.
	''' </summary>
	Friend NotInheritable Class EntityTypeService
		Inherits ServiceHost(Of IEntityTypeService, EntityTypeService)
		Implements IEntityTypeService

#Region "Methods"

		<SessionOperation>
		Friend Function AddEntityType(src As EntityTypeDTO) As ServiceResponse(Of Integer?) Implements IEntityTypeService.AddEntityType
			' Validate trims CustomID, Name, Description and Icon in place on src, so the
			' duplicate check and Create below see the trimmed values; for example " ab " is
			' checked and stored as "ab".
			Validate(src)
			If ElementWithCustomId(Of EntityType, Integer).Exists(src.CustomID) Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidCustomID, My.Resources.ENT_TYPE_DUPLICATE_CUSTOM_ID)
			End If

			Dim type = EntityType.Create(src.CustomID, src.Icon, src.Name, src.Description)
			type.IsRoot = src.IsRoot
			type.IsSecurable = src.IsSecurable
			type.IsShortcut = src.IsShortcut
			type.IsParentSecurityCopied = src.IsParentSecurityCopied
			' With no ACL in the DTO the new type keeps the ACL it was created with; otherwise
			' UpdateACL replaces it and throws if any identity ID does not load.
			If src.ACL IsNot Nothing Then
				UpdateACL(type, src.ACL)
			End If
			type.CreatorAllowed = src.CreatorAllowed
			type.CreatorDenied = src.CreatorDenied
			' An ID that does not load throws DocumentTypeNotFound; with no ID the default
			' document type is left as Create set it.
			If src.DefaultDocTypeID.HasValue Then
				type.DefaultDocType = GetDocumentType(src.DefaultDocTypeID.Value)
			End If

			Return New ServiceResponse(Of Integer?)(type.ID)
		End Function

		<SessionOperation>
		Friend Function DeleteEntityType(typeID As Integer) As ServiceResponse Implements IEntityTypeService.DeleteEntityType
			Dim type = GetEntityType(typeID)

			' Built-in types are refused with the same EntityTypeInUse code used for types that
			' still have instances, so only the message tells the two cases apart.
			If type.IsBuiltIn Then
				Throw New ServiceException(IEntityTypeService.Error.EntityTypeInUse, "The entity type cannot be deleted because it is required by the system.")
			End If

			Dim count = type.GetEntityCount
			If count > 0 Then
				' With 3 instances the message reads "The entity type cannot be deleted because
				' there are 3 instance(s)."
				Throw New ServiceException(IEntityTypeService.Error.EntityTypeInUse, "The entity type cannot be deleted because there are {0} instance(s).", count)
			End If

			' Report, script and expression references to this type ID are cleared before the
			' delete, so those caches are not left pointing at a removed type.
			ReportReferenceCache.Instance.ClearReferencesFromEntType(type.ID)
			ScriptReferenceCache.Instance.ClearReferencesFromEntType(type.ID)
			ExpressionReferenceCache.Instance.ClearReferencesFromEntityType(type.ID)
			type.Delete()

			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function GetEntityTypeName(typeID As Integer) As ServiceResponse(Of String) Implements IEntityTypeService.GetEntityTypeName
			Dim type = GetEntityType(typeID)

			Return New ServiceResponse(Of String)(type.Name)
		End Function

		<SessionOperation>
		Friend Function LoadEntityType(typeID As Integer) As ServiceResponse(Of EntityTypeDTO) Implements IEntityTypeService.LoadEntityType
			Dim type = GetEntityType(typeID)

			' Convert fills only the scalar fields and related IDs; the ACL, the permission list
			' and the document type details are added here, so the list operations that also use
			' Convert do not carry them.
			Dim dto = Convert(type)
			dto.ACL = Convert(type.ACL)
			dto.Permissions = SecurityManager.GetPermissions(ACLType.EntityType)

			If type.DefaultDocType IsNot Nothing Then
				dto.DefaultDocTypeID = type.DefaultDocType.ID
				dto.DefaultDocTypeName = type.DefaultDocType.Name
			End If
			' The fallback name is always the system default document type, filled even when this
			' type has its own default.
			dto.FallbackDocTypeName = DocumentType.LoadDefault.Name

			Return New ServiceResponse(Of EntityTypeDTO)(dto)
		End Function

		<SessionOperation(CommitOnEntry:=True)>
		Friend Function SaveEntityType(src As EntityTypeDTO) As ServiceResponse Implements IEntityTypeService.SaveEntityType
			Validate(src)

			Dim type = GetEntityType(src.ID.Value)
			' SetCustomId returns False when the custom ID cannot be set, which is reported with
			' the same duplicate message used by AddEntityType.
			If Not type.SetCustomId(src.CustomID, True) Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidCustomID, My.Resources.ENT_TYPE_DUPLICATE_CUSTOM_ID)
			End If
			type.Name = src.Name
			type.Description = src.Description
			type.Icon = src.Icon
			type.IsRoot = src.IsRoot
			type.IsShortcut = src.IsShortcut
			type.IsSecurable = src.IsSecurable
			type.IsParentSecurityCopied = src.IsParentSecurityCopied
			type.CreatorAllowed = src.CreatorAllowed
			type.CreatorDenied = src.CreatorDenied
			If src.ACL IsNot Nothing Then
				UpdateACL(type, src.ACL)
			End If

			' A missing ID clears the default. Otherwise the document type is assigned first and
			' then checked: it must be the system default, have no links, or be linked to this
			' type; a type linked only to other entity types throws DocumentTypeNotAllowed.
			If Not src.DefaultDocTypeID.HasValue Then
				type.DefaultDocType = Nothing
			Else
				type.DefaultDocType = GetDocumentType(src.DefaultDocTypeID.Value)
				If Not type.DefaultDocType.IsDefault AndAlso type.DefaultDocType.Links.Count > 0 AndAlso Not type.DefaultDocType.Links.Contains(type) Then
					Throw New ServiceException(IEntityTypeService.Error.DocumentTypeNotAllowed, "The selected Document Type is not allowed on this Entity Type.")
				End If
			End If

			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function CanManageEntities() As ServiceResponse(Of Boolean) Implements IEntityTypeService.CanManageEntities
			Dim result = False

			Dim user = LorroZa.Core.Security.User.GetCurrentUser()

			' Admins get True without any ACL check; other users get True at the first explorable
			' type granting ManageEntities, and False when none does or none exist.
			If user.IsAdmin(Nothing) Then
				result = True
			Else
				For Each type In EntityType.ListExplorable()
					If type.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.ManageEntities, user) Then
						result = True
						Exit For
					End If
				Next
			End If

			Return New ServiceResponse(Of Boolean)(result)
		End Function

		<SessionOperation>
		Friend Function ListExplorable() As ServiceResponse(Of EntityTypeCollection) Implements IEntityTypeService.ListExplorable
			Dim result As New EntityTypeCollection()

			For Each type In EntityType.ListExplorable()
				result.Add(Convert(type))
			Next

			Return New ServiceResponse(Of EntityTypeCollection)(result)
		End Function

		<SessionOperation>
		Friend Function ListManageable() As ServiceResponse(Of EntityTypeCollection) Implements IEntityTypeService.ListManageable
			Dim result As New EntityTypeCollection()

			Dim user = LorroZa.Core.Security.User.GetCurrentUser()
			' The admin check is made once, so for admins every explorable type is returned
			' without reading its ACL.
			Dim skipCheck = user.IsAdmin(Nothing)

			For Each type In EntityType.ListExplorable()
				If skipCheck OrElse type.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.ManageEntities, user) Then
					result.Add(Convert(type))
				End If
			Next

			Return New ServiceResponse(Of EntityTypeCollection)(result)
		End Function

		<ServiceOperation>
		Friend Function ListPermissions() As ServiceResponse(Of PermissionCollection) Implements IEntityTypeService.ListPermissions
			Dim result = SecurityManager.GetPermissions(ACLType.EntityType)

			Return New ServiceResponse(Of PermissionCollection)(result)
		End Function

		<SessionOperation>
		Friend Function Query(text As String) As ServiceResponse(Of EntityTypeResults) Implements IEntityTypeService.Query

			Dim result As New EntityTypeResults

			Dim palette = QueryPalette.Load("EntityTypes.xml", Nothing)
			Dim q As New LorroZa.Core.Queries.Query(palette, True)

			Dim colID = palette.Column("ObjectId")
			Dim colName = palette.Column("ObjectName")
			Dim colIcon = palette.Column("Icon")
			' The order columns are added here fixes the row indices read below: 0 is the ID, 1
			' the icon and 2 the name.
			q.Columns.Add(colID)
			q.Columns.Add(colIcon)
			q.Columns.Add(colName)

			' Null or blank text adds no filter, so every entity type is matched and ordered by
			' name.
			If Not String.IsNullOrWhiteSpace(text) Then
				q.Filters.Add(colName.CreateFilter(FilterOperator.Like, text))
			End If
			q.OrderBy.Add(OrderDirection.Ascending, colName)

			' Execute returns at most the first 10 rows, while Count comes from GetRowCount, so a
			' client can show, for example, 10 items out of 37 matches.
			Dim results = q.Execute(0, New Integer?(10))
			For Each row In results.Rows
				Dim dto As New EntityTypeResultDTO With {
					.ID = CInt(row(0)),
					.Icon = CStr(row(1)),
					.Name = CStr(row(2))
				}
				result.Items.Add(dto)
			Next
			result.Count = q.GetRowCount

			Return New ServiceResponse(Of EntityTypeResults)(result)
		End Function

#End Region

#Region "Helper Methods"

		Private Shared Function Convert(src As EntityType) As EntityTypeDTO
			Dim dto As New EntityTypeDTO

			dto.ID = src.ID
			dto.CustomID = src.CustomId
			dto.Name = src.Name
			dto.Description = src.Description
			dto.Icon = src.Icon
			dto.IsRoot = src.IsRoot
			dto.IsShortcut = src.IsShortcut
			dto.IsSecurable = src.IsSecurable
			dto.IsParentSecurityCopied = src.IsParentSecurityCopied
			dto.CreatorAllowed = src.CreatorAllowed
			dto.CreatorDenied = src.CreatorDenied

			' Null-conditional access leaves these IDs as Nothing when the canvas, root folder or
			' view is not set.
			dto.CreateCanvasID = src.CreateCanvas?.ID
			dto.PropertiesCanvasID = src.PropertiesCanvas?.ID

			dto.RootFolderID = src.RootFolder?.ID
			dto.ViewID = src.View?.ID

			Return dto
		End Function

		Private Shared Function Convert(src As IACL) As ACL_DTO
			Dim result As New ACL_DTO() With {
				.Type = ACL_Type.EntityType,
				.ACEs = New ACE_Collection()
			}

			' Each ACE becomes one ACE_DTO in the same order, with the ACL type fixed to
			' EntityType.
			For Each ace In src
				result.ACEs.Add(Convert(ace))
			Next

			Return result
		End Function

		Private Shared Function Convert(src As ACE) As ACE_DTO
			' Allowed and Denied are both ANDed with the same constant, so only the bits it keeps
			' are sent to the client.
			Return New ACE_DTO() With {
				.IdentityID = src.Identity.ID,
				.IdentityName = src.Identity.DisplayName,
				.Allowed = src.Allowed And 225919,
				.Denied = src.Denied And 225919
			}
		End Function

		Private Shared Function GetDocumentType(id As Integer) As DocumentType
			Dim type = PersistableBase(Of DocumentType, Integer).Load(id)
			If type Is Nothing Then
				Throw New ServiceException(IEntityTypeService.Error.DocumentTypeNotFound, "Document Type not found.")
			End If

			Return type
		End Function

		Private Shared Function GetEntityType(id As Integer) As EntityType
			Dim type = PersistableBase(Of EntityType, Integer).Load(id)
			If type Is Nothing Then
				Throw New ServiceException(IEntityTypeService.Error.EntityTypeNotFound, "Entity Type not found.")
			End If

			Return type
		End Function

		Private Shared Function GetIdentity(id As Integer) As Identity
			Dim ident = PersistableBase(Of Identity, Integer).Load(id)
			If ident Is Nothing Then
				Throw New ServiceException(IEntityTypeService.Error.IdentityNotFound, "Identity not found.")
			End If

			Return ident
		End Function

		''' <summary>
		''' The DTO's entries are first gathered into a separate ACL and applied with a single
		''' Update, so an unknown identity ID throws before the type's own ACL is changed.
		''' </summary>
		Private Shared Sub UpdateACL(et As EntityType, acl As ACL_DTO)
			Dim temp As New ACL()

			For Each ace In acl.ACEs
				Dim ident = GetIdentity(ace.IdentityID)
				temp.Add(ident, ace.Allowed, ace.Denied)
			Next

			et.ACL.Update(temp)
		End Sub

		''' <summary>
		''' Checks run in the order custom ID, name, description, icon, and the first failure
		''' throws; lengths are measured after trimming, so a 50-character ID padded with spaces
		''' passes.
		''' </summary>
		Private Shared Sub Validate(type As EntityTypeDTO)

			' Custom ID
			If String.IsNullOrWhiteSpace(type.CustomID) Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidCustomID, My.Resources.ENT_TYPE_CUSTOM_ID_REQUIRED)
			End If
			type.CustomID = type.CustomID.Trim()
			If type.CustomID.Length > 50 Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidCustomID, My.Resources.ENT_TYPE_CUSTOM_ID_LENGTH)
			End If
			' The pattern is checked only after the required and length checks have passed, on the
			' trimmed value.
			If Not Pattern.CustomID.IsMatch(type.CustomID) Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
			End If

			' Name
			If String.IsNullOrWhiteSpace(type.Name) Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidName, My.Resources.ENT_TYPE_NAME_REQUIRED)
			End If
			type.Name = type.Name.Trim()
			If type.Name.Length > 50 Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidName, My.Resources.ENT_TYPE_NAME_LENGTH)
			End If

			' Description
			If Not String.IsNullOrWhiteSpace(type.Description) Then
				type.Description = type.Description.Trim()
				If type.Description.Length > 1000 Then
					Throw New ServiceException(IEntityTypeService.Error.InvalidDescription, My.Resources.ENT_TYPE_DESC_LENGTH)
				End If
			End If

			' Icon
			If String.IsNullOrWhiteSpace(type.Icon) Then
				' Icon is required like CustomID and Name, with the same 50-character limit after
				' trimming.
				Throw New ServiceException(IEntityTypeService.Error.InvalidIcon, My.Resources.ENT_TYPE_ICON_REQUIRED)
			End If
			type.Icon = type.Icon.Trim()
			If type.Icon.Length > 50 Then
				Throw New ServiceException(IEntityTypeService.Error.InvalidIcon, My.Resources.ENT_TYPE_ICON_LENGTH)
			End If

		End Sub

#End Region

	End Class

End Namespace
