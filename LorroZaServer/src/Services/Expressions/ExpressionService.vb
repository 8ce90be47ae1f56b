' Manages named expressions for each operation marked SessionOperation: creating, loading by ID or
' name, saving, deleting through a background task, assigning expressions to explorer folders, and
' listing folder assignments and references. Incoming expression DTOs go through Validate first,
' which checks the name and description and compiles the text so that tags unknown to TagCache are
' rejected. Lookups use private Load helpers that turn a missing entity into a ServiceException,
' and Convert helpers flatten entities into DTOs. Changing an expression or a folder assignment
' clears the matching TagReferenceCache or ExpressionReferenceCache entries, so references are
' rebuilt on the next request.
Imports Sydatra.Data.Entities
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Decisions
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Tags
Imports LorroZa.Server.Services
Imports LorroZa.Services.Expressions

Namespace Services.Expressions
	Friend NotInheritable Class ExpressionService
		Inherits ServiceHost(Of IExpressionService, ExpressionService)
		Implements IExpressionService

		#Region "Service Operations"

		<SessionOperation>
		Friend Function AddExpression(ByVal src As ExpressionDTO) As ServiceResponse(Of Guid?) Implements IExpressionService.AddExpression
			' Validation runs before the uniqueness check, so a malformed name is reported as a
			' format error even when it also duplicates an existing name.
			Validate(src)
			If NamedExpression.Exists(src.Name) Then Throw New ServiceException(ServiceError.InvalidName, "Name must be unique.")

			Dim expr As New NamedExpression(src.Name, src.Description, src.Text)
			expr.Persist()

			Return New ServiceResponse(Of Guid?)(expr.ID)
		End Function

		<SessionOperation>
		Friend Function DeleteExpressions(ByVal req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IExpressionService.DeleteExpressions
			' Deletion is handed to DeleteExpressionsTask, so the response carries the task's DTO
			' and not a deletion result; callers follow the task to learn the outcome.
			Dim task As TaskDTO = DeleteExpressionsTask.Run(req)
			Return New ServiceResponse(Of TaskDTO)(task)
		End Function

		<SessionOperation>
		Friend Function LoadExpression(ByVal expID As Guid) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Dim dto As ExpressionDTO = Convert(Load(expID))
			Return New ServiceResponse(Of ExpressionDTO)(dto)
		End Function

		<SessionOperation>
		Friend Function LoadExpressionByName(ByVal name As String) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Dim dto As ExpressionDTO = Convert(Load(name))
			Return New ServiceResponse(Of ExpressionDTO)(dto)
		End Function

		<SessionOperation>
		Friend Function SaveExpression(ByVal src As ExpressionDTO) As ServiceResponse Implements IExpressionService.SaveExpression
			Validate(src)

			Dim id As Guid? = src.ID
			' The DTO must carry an ID: id.Value throws on an empty nullable, and an ID with no
			' stored expression throws ExpressionNotFound.
			Dim expr As NamedExpression = Load(id.Value)

			' The uniqueness check only runs when the name differs ignoring case, so an expression
			' is never rejected for clashing with its own stored name.
			If Not String.Equals(src.Name, expr.Name, StringComparison.OrdinalIgnoreCase) Then
				If NamedExpression.Exists(src.Name) Then Throw New ServiceException(ServiceError.InvalidName, "Name must be unique.")
				expr.Name = src.Name
			End If

			expr.Description = src.Description
			expr.Text = src.Text

			'Force the tag references to be recached on next request
			TagReferenceCache.Instance.ClearReferencesFromExpression(expr.ID)

			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function AssignExpressions(ByVal req As ExpressionAssignmentCollection) As ServiceResponse Implements IExpressionService.AssignExpressions
			' A missing ExpressionID leaves expr as Nothing, which clears the folder's expression.
			' An unknown expression ID throws, but an unknown folder ID is skipped without error.
			For Each expAssign As ExpressionAssignmentDTO In req
				Dim expr As NamedExpression = Nothing
				If expAssign.ExpressionID.HasValue Then expr = Load(expAssign.ExpressionID.Value)
				Dim folder As ExplorerFolder = PersistableBase(Of ExplorerFolder, Integer).Load(expAssign.FolderID)

				If Not folder Is Nothing Then
					folder.Expression = expr

					'Force the expression references to be recached for the folder on next request
					ExpressionReferenceCache.Instance.ClearReferencesFromFolder(folder.ID)
				End If
			Next

			Return ServiceResponse.OK
		End Function

		<SessionOperation>
		Friend Function GetAllFolderExpressions(ByVal entTypeID As Integer) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetAllFolderExpressions
			Dim folders As New FolderExpressionCollection()
			' Produces every descendant folder of the entity type's root as one flat list, not
			' just the top level.
			Dim entType As EntityType = LoadEntityType(entTypeID)
			AddFolders(folders, entType.RootFolder)
			Return New ServiceResponse(Of FolderExpressionCollection)(folders)
		End Function

		<SessionOperation>
		Friend Function GetFolderExpressions(ByVal entTypeID As Integer, ByVal parentID As Integer?) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetFolderExpressions
			Dim dtos As New FolderExpressionCollection()

			Dim parent As ExplorerFolder = Nothing
			' When parentID is given, entTypeID is not used; the children of that folder are
			' listed. Otherwise the children of the entity type's root folder are listed.
			If parentID.HasValue Then
				parent = LoadFolder(parentID.Value)
			Else
				Dim entType As EntityType = LoadEntityType(entTypeID)
				parent = entType.RootFolder
			End If

			For Each folder As ExplorerFolder In parent.Children
				dtos.Add(Convert(folder))
			Next

			Return New ServiceResponse(Of FolderExpressionCollection)(dtos)
		End Function

		<SessionOperation>
		Friend Function GetReferences(ByVal expID As Guid) As ServiceResponse(Of ExpressionReferencesDTO) Implements IExpressionService.GetReferences
			Dim expr As NamedExpression = Load(expID)

			Dim dto As New ExpressionReferencesDTO()
			dto.FromDecisions = ExpressionReferenceCache.Instance.GetReferencesFromDecision(expr)
			dto.FromFolders = ExpressionReferenceCache.Instance.GetReferencesFromFolder(expr)

			Return New ServiceResponse(Of ExpressionReferencesDTO)(dto)
		End Function

		#End Region
		#Region "Private Methods"

		''' <summary>
		''' Walks the tree depth-first and adds each folder before its children. For example, a root
		''' with children A (which has child A1) and B yields A, A1, B.
		''' </summary>
		Private Shared Sub AddFolders(ByVal folders As FolderExpressionCollection, ByVal parent As ExplorerFolder)
			For Each folder As ExplorerFolder In parent.Children
				folders.Add(Convert(folder))
				AddFolders(folders, folder)
			Next
		End Sub

		Private Shared Function Convert(ByVal src As ExplorerFolder) As FolderExpressionDTO
			' isTab is only True when the folder is marked as a tab and its parent has a form of
			' type TabbedForm. A tab flag under any other form, or under no form, reports False.
			Dim isTab As Boolean = False
			If src.IsTab Then
				If src.Parent?.Form IsNot Nothing Then
					isTab = TypeOf src.Parent.Form Is TabbedForm
				End If
			End If

			Dim dto As New FolderExpressionDTO()
			dto.FolderID = src.ID
			dto.FolderIcon = src.Icon
			dto.FolderName = src.Name
			' The null-conditional operators leave ParentID, ExpressionID and ExpressionName as
			' Nothing when the folder has no parent or no assigned expression.
			dto.ParentID = src.Parent?.ID
			dto.HasChildren = src.Children.Count > 0
			dto.IsTab = isTab
			dto.ExpressionID = src.Expression?.ID
			dto.ExpressionName = src.Expression?.Name
			Return dto
		End Function

		Private Shared Function Convert(ByVal src As NamedExpression) As ExpressionDTO
			Dim dto As New ExpressionDTO()
			dto.ID = src.ID
			dto.Name = src.Name
			dto.Description = src.Description
			dto.Text = src.Text
			dto.CreatedBy = src.CreatedBy
			dto.CreatedDate = src.CreatedDate
			dto.ChangedBy = src.ChangedBy
			dto.ChangedDate = src.ChangedDate
			Return dto
		End Function

		''' <summary>
		''' Each Load helper converts a Nothing result into a ServiceException with a specific error
		''' code, so callers never receive Nothing.
		''' </summary>
		Private Shared Function Load(ByVal expID As Guid) As NamedExpression
			Dim expr As NamedExpression = PersistableBase(Of NamedExpression, Guid).Load(expID)
			If expr Is Nothing Then Throw New ServiceException(ServiceError.ExpressionNotFound, "Expression not found.")

			Return expr
		End Function

		Private Shared Function Load(ByVal name As String) As NamedExpression
			Dim expr As NamedExpression = NamedExpression.Load(name)
			If expr Is Nothing Then Throw New ServiceException(ServiceError.ExpressionNotFound, "Expression not found.")

			Return expr
		End Function

		''' <summary>
		''' The callers pass an entity type ID here; the value is used as the EntityType key.
		''' </summary>
		Private Shared Function LoadEntityType(ByVal folderID As Integer) As EntityType
			Dim entType As EntityType = PersistableBase(Of EntityType, Integer).Load(folderID)
			If entType Is Nothing Then Throw New ServiceException(ServiceError.EntityTypeNotFound, "Entity Type not found.")

			Return entType
		End Function

		Private Shared Function LoadFolder(ByVal folderID As Integer) As ExplorerFolder
			Dim folder As ExplorerFolder = PersistableBase(Of ExplorerFolder, Integer).Load(folderID)
			If folder Is Nothing Then Throw New ServiceException(ServiceError.FolderNotFound, "Folder not found.")

			Return folder
		End Function

		''' <summary>
		''' The checks stop at the first failure and run in this order: name required, at most 50
		''' characters, matching Tag.Pattern; then description length; then expression text.
		''' </summary>
		Private Shared Sub Validate(ByVal src As ExpressionDTO)
			If String.IsNullOrWhiteSpace(src.Name) Then
				Throw New ServiceException(ServiceError.InvalidName, "Name is required.")
			ElseIf src.Name.Length > 50 Then
				Throw New ServiceException(ServiceError.InvalidName, "Name must be 50 characters or less.")
			ElseIf Not Tag.Pattern.IsMatch(src.Name) Then
				Throw New ServiceException(ServiceError.InvalidName, Tag.Pattern.GetMessage("Name"))
			End If

			' A blank description is allowed; only a non-blank description over 1000 characters is
			' rejected.
			If Not String.IsNullOrWhiteSpace(src.Description) AndAlso src.Description.Length > 1000 Then
				Throw New ServiceException(ServiceError.InvalidDescription, "Description must be 1000 characters or less.")
			End If

			If String.IsNullOrWhiteSpace(src.Text) Then
				Throw New ServiceException(ServiceError.InvalidExpression, "Expression is required.")
			Else
				' Compile errors surface as InvalidExpression through GetExpression. Referenced
				' tags missing from TagCache are reported sorted. For example, undefined tags Zeta
				' and Alpha produce a Tags entry of "Alpha, Zeta".
				Dim undefined As TagSet = GetUndefined(GetExpression(src.Text))
				If undefined.Count > 0 Then
					Throw New ServiceException(ServiceError.InvalidExpression, "References undefined tags.").AddTag("Tags", String.Join(", ", undefined.OrderBy(Function(n) n)))
				End If
			End If
		End Sub

		Private Shared Function GetExpression(ByVal text As String) As Expression
			Try
				Return ExpressionEngine.Compile(text, True)
			Catch ex As LorroZa.Core.Expressions.SyntaxException
				' Wraps the syntax error as InvalidExpression and keeps the compiler's message, so
				' callers see the same error type as for the other validation failures.
				Throw New ServiceException(ServiceError.InvalidExpression, ex.Message)
			End Try
		End Function

		Private Shared Function GetUndefined(ByVal expr As Expression) As TagSet
			Dim undefined As New TagSet()
			Dim definedTags As TagSet = TagCache.GetTags()

			' Each tag name the compiled expression references is checked against the full set of
			' tags currently held by TagCache.
			For Each tagName As String In expr.TagReferences
				If Not definedTags.Contains(tagName) Then undefined.Add(tagName)
			Next

			Return undefined
		End Function

		#End Region

	End Class

End Namespace
