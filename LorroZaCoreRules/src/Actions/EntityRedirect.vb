' Records a redirect on the entity context. The redirect names a target entity, an optional
' explorer folder, an optional prompt and whether the user may cancel. Execute resolves the entity
' first and builds the redirect only when one is found, because a folder looked up by key depends
' on that entity's type. Entity, folder and prompt are terms evaluated per run, while allow-cancel
' is literal and defaults to False.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Rules

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>ent-redirect</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>entity</description></item>
	'''	<item><description>ent</description></item>
	'''	<item><description>folder</description></item>
	'''	<item><description>fold</description></item>
	'''	<item><description>prompt</description></item>
	'''	<item><description>allow-cancel</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>entity</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>ent</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>folder</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>fold</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>prompt</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>allow-cancel</term><description><see cref="Boolean">boolean</see> description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class EntityRedirect
		Inherits Internals.ActionBase

		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			EntityTerm = node.GetTerm("entity", False)
			FolderTerm = node.GetTerm("folder", False)
			PromptTerm = node.GetTerm("prompt", False)
			AllowCancel = node.GetBoolean("allow-cancel", False)
		End Sub

		Private ReadOnly AllowCancel As Boolean
		Private ReadOnly EntityTerm As Internals.Term
		Private ReadOnly FolderTerm As Internals.Term
		Private ReadOnly PromptTerm As Internals.Term


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control

			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim [entity] As EntityBase = GetEntity(etx)
			If [entity] IsNot Nothing Then
				' Assigning replaces any redirect set earlier on the same context, so the last
				' ent-redirect that finds an entity wins.
				etx.Redirect = New RedirectDTO With {
					.EntityID = [entity].Id,
					.FolderID = GetFolderID(ctx, [entity]),
					.Prompt = GetPrompt(ctx),
					.AllowCancel = Me.AllowCancel
				}
			End If

			Return Internals.Control.NextSibling
		End Function

		''' <summary>
		''' Without an entity term, the context's current entity is used. With one, a term yielding
		''' no integer returns Nothing and so quietly skips the redirect. An integer that matches no
		''' entity is a rule error.
		''' </summary>
		Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
			If EntityTerm Is Nothing Then Return etx.GetEntity(Node, False)

			Dim entityID As Integer? = EntityTerm.GetInteger(etx)
			If Not entityID.HasValue Then Return Nothing

			Dim ent As EntityBase = etx.GetEntity(entityID.Value)
			If ent Is Nothing Then
				Throw New RuleException(EntityTerm.Node, "Redirect Entity not found.")
			End If

			Return ent
		End Function

		Private Function GetFolderID(ByVal ctx As Context, ByVal ent As EntityBase) As Integer?
			If FolderTerm Is Nothing Then Return Nothing

			Dim key As String = FolderTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(key) Then Return Nothing

			Dim id As Integer
			Dim folder As ExplorerFolder
			' A key that parses as an integer, such as "42", is loaded as a folder primary key.
			' Anything else, such as "Archive", is looked up within the entity type's custom id.
			' An all-digit key is therefore never looked up by name.
			If Integer.TryParse(key, id) Then
				folder = PersistableBase(Of ExplorerFolder, Integer).Load(id)
			Else
				folder = ExplorerFolder.Load(ent.Type.CustomId, key)
			End If
			' Both branches share this check. A non-blank folder value that resolves to no folder
			' aborts the rule instead of redirecting without a folder.
			If folder Is Nothing Then
				Throw New RuleException(FolderTerm.Node, "Redirect Folder not found.")
			End If

			Return folder.Id
		End Function

		''' <summary>
		''' A whitespace-only prompt counts as no prompt, so the redirect carries Nothing rather
		''' than blank text.
		''' </summary>
		Private Function GetPrompt(ByVal ctx As Context) As String
			If PromptTerm Is Nothing Then Return Nothing

			Dim s As String = PromptTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(s) Then Return Nothing

			Return s
		End Function


		Friend NotInheritable Class Factory
			Inherits Internals.ActionFactory

			Friend Sub New()
				MyBase.New("ent-redirect", 0, 3, 0, 0)

				RegisterStringTerm("entity")
				RegisterStringTerm("folder")
				RegisterStringTerm("prompt")
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New EntityRedirect(node)
			End Function
		End Class

	End Class

End Namespace
