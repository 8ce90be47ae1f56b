' Adds one mail attachment to an attachment list in the entity context, picking the list by the id
' term's value or else the node's own ID, in the same store that define-attachments fills. With a
' content term the attachment is built from inline text, with a media type from the type term, the
' name's extension or a generic fallback. Without a content term it attaches a file whose name,
' path and type come from terms or from the target entity when that entity is a File.
Imports Newtonsoft.Json

Imports System.IO
Imports System.Runtime.Caching

Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Files

Namespace Library

	Friend NotInheritable Class AddAttachment : Inherits ActionBase

		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("add-attachment", 0, 4, 0, 0)
				RegisterStringTerm("id")
				RegisterStringTerm("name")
				RegisterStringTerm("content")
				RegisterStringTerm("path")
				RegisterStringTerm("type")
			End Sub
			Public Overrides Function Create(node As TreeNode) As Action
				Return New AddAttachment(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			' A fixed ID is read from the node only when there is no id term; otherwise GetID
			' evaluates the term on every execution.
			Me.IDTerm = node.GetTerm("id", False)
			If Me.IDTerm Is Nothing Then Me.ID = node.GetID
			Me.ContentTerm = node.GetTerm("content", False)
			' Content mode never reads the path term and fetches the name term with the flag set
			' to True; in file mode name and path may fall back to the target File.
			If Me.ContentTerm Is Nothing Then
				Me.NameTerm = node.GetTerm("name", False)
				Me.PathTerm = node.GetTerm("path", False)
			Else
				Me.NameTerm = node.GetTerm("name", True)
			End If
			Me.TypeTerm = node.GetTerm("type", False)
		End Sub
		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly ContentTerm As Term
		Private ReadOnly NameTerm As Term
		Private ReadOnly PathTerm As Term
		Private ReadOnly TypeTerm As Term

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = ctx

			' The list is resolved before either branch, so a blank ID term fails the action
			' before any attachment data is evaluated.
			Dim attachments As MailAttachments = GetAttachments(etx)
			If Me.ContentTerm IsNot Nothing Then
				Dim name As String = GetName(ctx)
				Dim content As String = GetContent(ctx)
				Dim type As String = GetMediaType(ctx)
				' With no type term the extension picks the media type: a name like report.pdf
				' yields .pdf, which is looked up with FileType.Load. No extension, or no matching
				' FileType, ends at application/octet-stream.
				If String.IsNullOrWhiteSpace(type) Then
					Dim ext As String = Path.GetExtension(name)
					If Not String.IsNullOrWhiteSpace(ext) Then
						Dim extFileType As FileType = FileType.Load(ext)
						If extFileType IsNot Nothing Then
							type = extFileType.MimeType
						End If
					End If
					If String.IsNullOrWhiteSpace(type) Then type = "application/octet-stream"
				End If
				attachments.Add(MailAttachment.CreateContent(name, content, type))
			Else
				' TryCast leaves targetFile as Nothing when the target is not a File; name and
				' type may then stay Nothing, and a missing path term makes GetFilePath throw.
				Dim targetFile As Core.Files.File = TryCast(etx.GetTargetEntity, Core.Files.File)
				Dim name As String = GetName(ctx, targetFile)
				Dim filePath As String = GetFilePath(ctx, targetFile)
				Dim type As String = GetMediaType(ctx, targetFile)
				attachments.Add(MailAttachment.CreateFile(name, filePath, type))
			End If

			Return Control.Continue
		End Function

		Private Function GetAttachments(etx As EntityContext) As MailAttachments
			Return etx.Attachments.GetAttachments(Me.Node, GetID(etx))
		End Function

		Private Function GetID(ctx As Context) As String
			If Me.IDTerm Is Nothing Then Return Me.ID
			Dim value As String = IDTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(value) Then Throw New RuleException(Me.IDTerm.Node, "ID term must have a value.")
			Return value
		End Function

		''' <summary>
		''' Returns the trimmed term value, else the source file's FileName, else Nothing; a term
		''' that is present but blank throws.
		''' </summary>
		Private Function GetName(ctx As Context,
		 Optional sourceFile As Core.Files.File = Nothing) As String
			If Me.NameTerm IsNot Nothing Then
				Dim name As String = NameTerm.GetString(ctx)
				If String.IsNullOrWhiteSpace(name) Then Throw New RuleException(Me.NameTerm.Node, "Name term must have value.")
				Return name.Trim
			ElseIf sourceFile IsNot Nothing Then
				Return sourceFile.FileName
			End If
			Return Nothing
		End Function

		Private Function GetContent(ctx As Context) As String
			Dim content As String = Me.ContentTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(content) Then Throw New RuleException(Me.ContentTerm.Node, "Content term must have value.")
			Return content
		End Function

		Private Function GetFilePath(ctx As Context,
		 Optional sourceFile As Core.Files.File = Nothing) As String
			If Me.PathTerm IsNot Nothing Then
				Dim filePath As String = PathTerm.GetString(ctx)
				If String.IsNullOrWhiteSpace(filePath) Then Throw New RuleException(Me.PathTerm.Node, "Path term must have value.")
				Return filePath.Trim
			ElseIf sourceFile IsNot Nothing Then
				Return sourceFile.RepositoryPath
			Else
				Throw New RuleException(Me.Node, "Path term is required.")
			End If
		End Function

		''' <summary>
		''' A blank type term throws, and a missing one defers to the source file's FileType. With
		''' neither, the result is Nothing, which Execute replaces only in content mode.
		''' </summary>
		Private Function GetMediaType(ctx As Context,
		 Optional sourceFile As Core.Files.File = Nothing) As String
			If Me.TypeTerm IsNot Nothing Then
				Dim media As String = TypeTerm.GetString(ctx)
				If String.IsNullOrWhiteSpace(media) Then _
				 Throw New RuleException(Me.TypeTerm.Node, "Type term must have value.")
				Return media.Trim
			ElseIf sourceFile IsNot Nothing Then
				Return sourceFile.FileType.MimeType
			End If
			Return Nothing
		End Function

	End Class

End Namespace
