Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Imports LorroZa.Core
Imports LorroZa.Services
Imports LorroZa.Services.Rules



Namespace Library

	''' <summary>
	''' Sets a prompt with options on the context; optionally rolls back the rule.
	''' </summary>
	Friend NotInheritable Class Prompt : Inherits ActionBase

		''' <summary>
		''' Registers the "prompt" action with title and message as string terms and "option" as a
		''' local action, so each option child node is built by the shared PromptOption factory
		''' instead of by name lookup.
		''' </summary>
		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("prompt", 0, 2, 0, Integer.MaxValue)
				RegisterStringTerm("title")
				RegisterStringTerm("message")
				RegisterLocalAction("option", PromptOption.Factory.Instance)
			End Sub
			Public Overrides Function Create(node As TreeNode) As Action
				Return New Prompt(node)
			End Function
		End Class

		''' <summary>
		''' Settings are read once when the rule is built and shared by every run. Title and message
		''' are each either a fixed string or a term, never both, and the getters depend on that
		''' split.
		''' </summary>
		Private Sub New(node As TreeNode)
			MyBase.New(node)
			' Defaults: no cancel, shown on alerts, hidden on errors, no rollback.
			Me.AllowCancel = node.GetBoolean("allow-cancel", False)
			Me.AllowOnAlert = node.GetBoolean("allow-on-alert", True)
			Me.AllowOnError = node.GetBoolean("allow-on-error", False)
			Me.Rollback = node.GetBoolean("rollback", False)
			Me.Mode = node.GetEnum(Of PromptMode)("mode", PromptMode.Default)
			Me.Type = node.GetEnum(Of PromptType)("type", PromptType.Question)
			Me.TitleTerm = node.GetTerm("title", False)
			' Title is read only when there is no title term, so Title stays Nothing whenever
			' TitleTerm is set.
			If Me.TitleTerm Is Nothing Then Me.Title = node.GetString("title").TrimOrNull
			Me.MessageTerm = node.GetTerm("message", False)
			If Me.MessageTerm Is Nothing Then
				Me.Message = node.GetString("message").TrimOrNull
				' Only Default mode requires a fixed message; Radio mode may have none.
				If Me.Mode = PromptMode.Default AndAlso
				 String.IsNullOrWhiteSpace(Me.Message) Then _
				 Throw New RuleException(node, "Message is required.")
			End If
		End Sub
		Private ReadOnly AllowCancel As Boolean
		Private ReadOnly AllowOnAlert As Boolean
		Private ReadOnly AllowOnError As Boolean
		Private ReadOnly Mode As PromptMode
		Private ReadOnly Type As PromptType
		Private ReadOnly Title As String
		Private ReadOnly TitleTerm As Term
		Private ReadOnly Message As String
		Private ReadOnly MessageTerm As Term
		Private ReadOnly Rollback As Boolean

		''' <summary>
		''' A rollback prompt returns Control.Abort instead of Control.Continue after the prompt has
		''' been stored, so the steps after this one are not reached.
		''' </summary>
		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = ctx

			' An ignored prompt also skips the rollback, so the rule continues.
			If etx.IsPromptIgnored Then
				etx.Task?.AddWarn("Ignored prompt.")
			Else
				' Assigning replaces any prompt an earlier step already stored on the context.
				etx.Prompt = GetPrompt(etx)
				If Me.Rollback Then Return Control.Abort
			End If

			Return Control.Continue
		End Function

		''' <summary>
		''' The allow flags and rollback are copied from fixed settings. Title, message and options
		''' are evaluated against the current context, so a blank term fails here, at run time.
		''' </summary>
		Private Function GetPrompt(etx As EntityContext) As PromptDTO
			Dim promptDto As New PromptDTO With {
			 .AllowCancel = Me.AllowCancel,
			 .AllowOnAlert = Me.AllowOnAlert,
			 .AllowOnError = Me.AllowOnError}
			With promptDto
				' Enum names are sent in lower case, e.g. PromptType.Success gives "success", so
				' renaming a member changes the value sent.
				.Mode = Me.Mode.ToString.ToLower
				.Type = Me.Type.ToString.ToLower
				.Title = GetTitle(etx)
				.Message = GetMessage(etx)
				.Rollback = Me.Rollback
				' Options are evaluated on every run, in node order.
				For Each opt As PromptOption In Me.Node.GetActions("option", 0, Integer.MaxValue).OfType(Of PromptOption)
					Dim o As PromptOptionDTO = opt.GetOption(etx)
					If o IsNot Nothing Then .Options.Add(o)
				Next
			End With
			Return promptDto
		End Function

		Private Function GetTitle(ctx As Context) As String
			If Me.TitleTerm Is Nothing Then Return Me.Title
			Dim value As String = Me.TitleTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(value) Then Throw New RuleException(Me.TitleTerm.Node, "Title term must have a value.")
			Return value
		End Function

		''' <summary>
		''' The constructor checks only a fixed message. An evaluated message must be non-blank in
		''' every mode, Radio included.
		''' </summary>
		Private Function GetMessage(ctx As Context) As String
			If Me.MessageTerm Is Nothing Then Return Me.Message
			Dim value As String = Me.MessageTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(value) Then Throw New RuleException(Me.MessageTerm.Node, "Message term must have a value.")
			Return value
		End Function

		''' <summary>
		''' Validates its combination of label, entity, folder, URL and script when the rule is
		''' built, then turns into one PromptOptionDTO per run through GetOption.
		''' </summary>
		Private NotInheritable Class PromptOption : Inherits ActionBase

			''' <summary>
			''' Shared singleton registered by the Prompt factory. Its script local action is built
			''' through PromptScript's own singleton factory.
			''' </summary>
			Friend NotInheritable Class Factory : Inherits LocalActionFactory
				Friend Shared ReadOnly Property Instance As New Factory
				Private Sub New()
					MyBase.New(0, 4, 0, 1)
					RegisterStringTerm("label")
					RegisterStringTerm("detail")
					RegisterStringTerm("entity")
					RegisterStringTerm("folder")
					RegisterStringTerm("url")
					RegisterLocalAction("script", PromptScript.Factory.Instance)
				End Sub
				Public Overrides Function Create(node As TreeNode) As Action
					Return New PromptOption(node)
				End Function
			End Class

			Private Sub New(node As TreeNode)
				MyBase.New(node)
				Me.LabelTerm = node.GetTerm("label", False)
				If Me.LabelTerm Is Nothing Then
					Me.Label = node.GetString("label").TrimOrNull
					If String.IsNullOrWhiteSpace(Me.Label) Then _
					 Throw New RuleException(node, "Label is required.")
				End If
				Me.DetailTerm = node.GetTerm("detail", False)
				' Unlike the label, a missing fixed detail is allowed and leaves Detail as
				' Nothing.
				If Me.DetailTerm Is Nothing Then Me.Detail = node.GetString("detail", Nothing).TrimOrNull
				Me.EntityTerm = node.GetTerm("entity", False)
				Me.FolderTerm = node.GetTerm("folder", False)
				Me.URLTerm = node.GetTerm("url", False)
				' The script child is optional; passing False makes a missing one yield Nothing
				' rather than an error.
				Me.ScriptAction = node.GetAction("script", False)
				' A script excludes entity, folder and URL; a URL excludes entity and folder;
				' entity and folder may be combined.
				If Me.ScriptAction IsNot Nothing Then
					If Me.EntityTerm IsNot Nothing Then Throw New RuleException(Me.ScriptAction.Node, "Script not allowed in combination with Entity.")
					If Me.FolderTerm IsNot Nothing Then Throw New RuleException(Me.ScriptAction.Node, "Script not allowed in combination with Folder.")
					If Me.URLTerm IsNot Nothing Then Throw New RuleException(Me.ScriptAction.Node, "Script not allowed in combination with URL.")
				ElseIf Me.URLTerm IsNot Nothing Then
					If Me.EntityTerm IsNot Nothing Then Throw New RuleException(Me.URLTerm.Node, "URL not allowed in combination with Entity.")
					If Me.FolderTerm IsNot Nothing Then Throw New RuleException(Me.URLTerm.Node, "URL not allowed in combination with Folder.")
				End If
			End Sub
			Private ReadOnly Label As String
			Private ReadOnly LabelTerm As Term
			Private ReadOnly Detail As String
			Private ReadOnly DetailTerm As Term
			Private ReadOnly EntityTerm As Term
			Private ReadOnly FolderTerm As Term
			Private ReadOnly URLTerm As Term
			Private ReadOnly ScriptAction As Action

			''' <summary>
			''' Label, detail and script are evaluated on every call. Blank label or detail terms
			''' throw, so a bad term stops the whole prompt from being built.
			''' </summary>
			Friend Function GetOption(etx As EntityContext) As PromptOptionDTO
				Dim dto As New PromptOptionDTO With {
				 .Label = GetLabel(etx),
				 .Detail = GetDetail(etx),
				 .Script = GetScript(etx)
				}
				' At run time a script wins, then a non-blank URL, then the entity with its
				' folder.
				If dto.Script Is Nothing Then
					' GetURL throws on a blank evaluated value, so the blank check below is true
					' only when there is no URL term. Because the constructor forbids a URL term
					' together with entity or folder, the entity branch runs only when the URL
					' term is absent.
					dto.URL = GetURL(etx)
					If String.IsNullOrWhiteSpace(dto.URL) Then
						' Without an entity term this is Nothing, so EntityID and FolderID stay
						' unset and any folder term is never evaluated.
						Dim ent As EntityBase = GetEntity(etx)
						If ent IsNot Nothing Then
							dto.EntityID = ent.ID
							' A folder is only resolved when there is an entity to resolve it
							' against.
							dto.FolderID = GetFolderID(etx, ent)
						End If
					End If
				End If
				Return dto
			End Function

			Private Function GetLabel(ctx As Context) As String
				If Me.LabelTerm Is Nothing Then Return Me.Label
				Dim value As String = Me.LabelTerm.GetString(ctx)
				If String.IsNullOrWhiteSpace(value) Then Throw New RuleException(Me.LabelTerm.Node, "Label term must have a value.")
				Return value
			End Function

			Private Function GetDetail(ctx As Context) As String
				If Me.DetailTerm Is Nothing Then Return Me.Detail
				Dim value As String = Me.DetailTerm.GetString(ctx)
				If String.IsNullOrWhiteSpace(value) Then Throw New RuleException(Me.DetailTerm.Node, "Detail term must have a value.")
				Return value
			End Function

			Private Function GetEntity(etx As EntityContext) As EntityBase
				If Me.EntityTerm Is Nothing Then Return Nothing
				' An entity term with no sub-terms and blank text means the current target;
				' anything else must evaluate to an entity ID.
				If Me.EntityTerm.Node.SubTerms.Count = 0 AndAlso
				 String.IsNullOrWhiteSpace(Me.EntityTerm.GetString(etx)) Then Return etx.GetTargetEntity
				' Any entity term that has sub-terms or non-blank text must evaluate to an integer
				' ID. A non-integer result throws here rather than falling back to the target.
				Dim ID As Integer? = Me.EntityTerm.GetInteger(etx)
				If Not ID.HasValue Then Throw New RuleException(Me.EntityTerm.Node, "Entity term must have a value.")
				Dim ent As EntityBase = etx.GetEntity(ID.Value)
				If ent Is Nothing Then Throw New RuleException(Me.EntityTerm.Node, "Entity not found.")
				Return ent
			End Function

			''' <summary>
			''' Both lookup paths return the folder's own numeric ID. For example, non-numeric text
			''' is resolved against ent.Type.CustomId, and the result is that folder's ID, not the
			''' text.
			''' </summary>
			Private Function GetFolderID(ctx As Context, ent As EntityBase) As Integer?
				If Me.FolderTerm Is Nothing Then Return Nothing
				Dim idStr As String = Me.FolderTerm.GetString(ctx).TrimOrNull
				If String.IsNullOrWhiteSpace(idStr) Then Throw New RuleException(Me.FolderTerm.Node, "Folder term must have a value.")
				Dim intval As Integer
				Dim folder As Explorer.ExplorerFolder
				' A numeric value loads the folder by its own ID; other text is looked up within
				' the entity type's CustomId, e.g. "12" loads folder 12.
				If Integer.TryParse(idStr, intval) Then
					folder = Explorer.ExplorerFolder.Load(intval)
				Else
					folder = Explorer.ExplorerFolder.Load(ent.Type.CustomId, idStr)
				End If
				' Either lookup failing gives the same error, which shows the trimmed text.
				If folder Is Nothing Then Throw New RuleException(Me.FolderTerm.Node, "Folder not found: {0}", idStr)
				Return folder.ID
			End Function

			''' <summary>
			''' Without a URL term this returns Nothing. Any URL that does not start with "~" is
			''' returned trimmed but otherwise unchanged.
			''' </summary>
			Private Function GetURL(ctx As Context) As String
				If Me.URLTerm Is Nothing Then Return Nothing
				Dim url As String = Me.URLTerm.GetString(ctx).TrimOrNull
				If String.IsNullOrWhiteSpace(url) Then Throw New RuleException(Me.URLTerm.Node, "URL term must have a value.")
				' "~" and "~/" become the application URL; "~/contacts" becomes the application
				' URL followed by "/contacts".
				If url.Equals("~") OrElse url.Equals("~/") Then
					url = LorroZa.Core.Application.URL
				ElseIf url.StartsWith("~/") Then
					url = LorroZa.Core.Application.URL & url.Substring(1)
				End If
				Return url
			End Function

			''' <summary>
			''' The script action comes from the PromptScript factory, so the cast yields Nothing
			''' only if a different action type is supplied.
			''' </summary>
			Private Function GetScript(ctx As Context) As PromptScriptDTO
				If Me.ScriptAction Is Nothing Then Return Nothing
				Dim scr As PromptScript = TryCast(Me.ScriptAction, PromptScript)
				Return If(scr Is Nothing, Nothing, scr.GetScript)
			End Function

		End Class

		''' <summary>
		''' Names a rule script checked at build time, with an optional context ID and value taken
		''' from the node. It produces a script DTO without evaluating anything against the context.
		''' </summary>
		Private NotInheritable Class PromptScript : Inherits ActionBase

			Friend NotInheritable Class Factory : Inherits LocalActionFactory
				Friend Shared ReadOnly Property Instance As New Factory
				Private Sub New()
					MyBase.New(0, 0, 0, 0)
				End Sub
				Public Overrides Function Create(node As TreeNode) As Action
					Return New PromptScript(node)
				End Function
			End Class

			Private Sub New(node As TreeNode)
				MyBase.New(node)
				Me.Name = node.GetName
				' A missing script fails when the rule is built, not when the prompt is shown.
				If Not RuleScript.Exists(Me.Name) Then _
				 Throw New RuleException(node, "Rule Script not found: {0}", Me.Name)
				' Without a node ID, both ContextID and ContextValue stay Nothing.
				If node.HasID Then
					Me.ContextID = node.GetID
					' The node's string value is paired with its ID, so the two are always set
					' together.
					Me.ContextValue = node.GetStringValue
				End If
			End Sub
			Private ReadOnly Name As String
			Private ReadOnly ContextID As String
			Private ReadOnly ContextValue As String

			''' <summary>
			''' Builds a new DTO on every call from fields fixed at build time, so the result is the
			''' same on every run.
			''' </summary>
			Friend Function GetScript() As PromptScriptDTO
				Return New PromptScriptDTO With {
				 .Name = Me.Name,
				 .ContextID = Me.ContextID,
				 .ContextValue = Me.ContextValue
				}
			End Function

		End Class

		''' <summary>
		''' In Default mode a fixed message is required when there is no message term. The
		''' lower-cased name is sent, e.g. "default" or "radio".
		''' </summary>
		Private Enum PromptMode
			[Default]
			Radio
		End Enum

		''' <summary>
		''' Sent lower-cased. Question is the constructor default, so a prompt with no type
		''' attribute sends "question".
		''' </summary>
		Private Enum PromptType
			[Error]
			Info
			Question
			[Success]
			Warn
		End Enum

	End Class

End Namespace
