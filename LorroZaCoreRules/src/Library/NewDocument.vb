' Creates a new file entity in a document folder of a parent entity, then runs the nested steps
' with that file as their target. The parent is resolved first because its entity type selects
' both the folder, looked up by the type's CustomId and the folder ID, and the fallback document
' type. Name, type and folder each come from a term evaluated per run or from a node value read
' once at construction.
Imports Sydatra.Data

Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Files

Namespace Library


	Friend NotInheritable Class NewDocument : Inherits ActionBase

		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("new-document", 0, 4, 0, Integer.MaxValue)
				RegisterStringTerm("name")
				RegisterStringTerm("type")
				RegisterStringTerm("folder")
				RegisterLocalTerm("parent", Nothing)
			End Sub
			Public Overrides Function Create(node As TreeNode) As Action
				Return New NewDocument(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			NameTerm = node.GetTerm("name", False)
			TypeTerm = node.GetTerm("type", False)
			FolderTerm = node.GetTerm("folder", False)
			ParentTerm = node.GetTerm("parent", False)
			' The type attribute defaults to Nothing, which later selects the chain of default
			' document types; the folder attribute is read without a default.
			If NameTerm Is Nothing Then Name = node.GetName()
			If TypeTerm Is Nothing Then Type = node.GetString("type", Nothing)
			If FolderTerm Is Nothing Then Folder = node.GetString("folder")
		End Sub
		Private ReadOnly Name As String
		Private ReadOnly NameTerm As Term
		Private ReadOnly Folder As String
		Private ReadOnly FolderTerm As Term
		Private ReadOnly Type As String
		Private ReadOnly TypeTerm As Term
		Private ReadOnly ParentTerm As Term

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = ctx

			Dim parentEnt As EntityBase = GetParent(etx)
			Dim targetFolder As Explorer.ExplorerFolder = GetFolder(ctx, parentEnt.Type)
			Dim docType As DocumentType = GetDocumentType(ctx, parentEnt.Type, targetFolder)
			Dim filePath As String = GetFilePath(ctx)

			Dim repo As FileRepository = FileRepository.Load
			Dim fileEntType As EntityType = File.GetEntityType
			' The file starts with a title built from the file entity type's name, for example New
			' Document when that type is named Document. The flush writes it before the nested
			' steps run with its ID.
			Dim document As File = repo.AddFile($"New {fileEntType.Name}", parentEnt, targetFolder, docType, filePath)
			CurrentSession.Flush()

			' ExecuteUsing flushes what the nested steps changed and pops the target even
			' when the block throws, so the target stack stays balanced.
			Return etx.ExecuteUsing(Me.Node, document.ID)
		End Function

		Private Function GetDocumentType(ctx As Context, entType As EntityType, targetFolder As Explorer.ExplorerFolder) As DocumentType
			Dim ID As String = GetDocumentTypeID(ctx)
			If String.IsNullOrWhiteSpace(ID) Then
				Dim fileFolder = DirectCast(targetFolder.Form, Explorer.FileFolderForm)
				' With no type ID the defaults cascade from the folder form's default, to the
				' parent entity type's default, to DocumentType.LoadDefault. The DirectCast holds
				' because GetFolder already required a FileFolderForm.
				Return If(fileFolder.DefaultDocType, If(entType.DefaultDocType, DocumentType.LoadDefault))
			End If

			Dim docType As DocumentType = DocumentType.Load(ID)
			If docType Is Nothing Then Throw New RuleException(Node, "Document Type not found: {0}", ID)
			Return docType
		End Function

		Private Function GetDocumentTypeID(ctx As Context) As String
			' A blank term value throws rather than falling back to the defaults used when no type
			' is given at all.
			If TypeTerm Is Nothing Then Return Type
			If String.IsNullOrWhiteSpace(TypeTerm.GetString(ctx)) Then _
			 Throw New RuleException(TypeTerm.Node, "Type sub-term must have a value.")
			Return TypeTerm.GetString(ctx)
		End Function

		Private Function GetFilePath(ctx As Context) As String
			Return WorkFilePath.GetFilePath(ctx, Node, Name, NameTerm)
		End Function

		Private Function GetFolder(ctx As Context, entType As EntityType) As Explorer.ExplorerFolder
			Dim ID As String = GetFolderID(ctx)

			Dim targetFolder As Explorer.ExplorerFolder = Explorer.ExplorerFolder.Load(entType.CustomId, ID)
			' When a folder term exists, errors are reported on that term, since it produced the
			' bad ID; otherwise they are reported on the action node.
			Dim errorNode As TreeNode = If(FolderTerm IsNot Nothing, FolderTerm.Node, Node)
			If targetFolder Is Nothing Then Throw New RuleException(
			 errorNode, "Folder not found: {0}:{1}", entType.CustomId, ID)
			If Not TypeOf targetFolder.Form Is Explorer.FileFolderForm Then Throw New RuleException(
			 errorNode, "Must be a Document Folder: {0}:{1}", entType.CustomId, ID)
			Return targetFolder
		End Function

		Private Function GetFolderID(ctx As Context) As String
			If FolderTerm Is Nothing Then Return Folder
			Dim ID As String = FolderTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(ID) Then Throw New RuleException(FolderTerm.Node, "Folder sub-term must have a value.")
			Return ID
		End Function

		Private Function GetParent(etx As EntityContext) As EntityBase
			' Without a parent term the current target entity is the parent; with one, a missing
			' integer or an unknown entity ID both throw.
			If ParentTerm Is Nothing Then Return etx.GetTargetEntity
			Dim ID As Integer? = ParentTerm.GetInteger(etx)
			If Not ID.HasValue Then Throw New RuleException(ParentTerm.Node, "Parent sub-term must have a value.")
			Dim parentEnt As EntityBase = etx.GetEntity(ID.Value)
			If parentEnt Is Nothing Then Throw New RuleException(ParentTerm.Node, "Parent not found: {0}", ID)
			Return parentEnt
		End Function

	End Class

End Namespace
