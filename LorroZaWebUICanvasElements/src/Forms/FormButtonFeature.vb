' Edits a FormButton through flat properties. Load copies the button and its FormScript into them,
' and Save writes them back. The two Friend checks pair the context fields with each other. Only
' one context entry is surfaced, so Save reduces the script's Context dictionary to at most one
' key.
Imports LorroZa.Web.UI.Canvas.Initialization
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms
	<ResourceAssignment(GetType(CanvasRx), "FormButton")>
	Public Class FormButtonFeature
		Inherits ComponentFeatureBase(Of FormButton)

		Public Sub New(ByVal context As FeatureSets.TargetContext)
			MyBase.New(context)
		End Sub

		<[Order](1)>
		<StringEditor(AllowDataTags:=True)>
		Public Property Label As String

		<[Order](2)>
		<ResourceSelectionEditor("Image",
		                         {".jpeg", ".jpg", ".png", ".bmp", ".gif"})>
		Public Property Image As String

		<[Order](1)>
		<BooleanEditor()>
		Public Property Enabled As Boolean

		<[Order](2)>
		<StringEditor()>
		Public Property FormID As String

		<[Order](3)>
		<RuleScriptSelectorEditor("RuleScriptName",
		                          "DefaultScriptName")>
		Public Property RuleScriptId As Guid?

		Public Property RuleScriptName As String
		Public Property DefaultScriptName As String

		<[Order](4)>
		<StringEditor()>
		Public Property EventName As String

		<[Order](1)>
		<Required("IsContextIDRequired", True)>
		<StringEditor()>
		Public Property ContextID As String

		<[Order](2)>
		<Required("IsContextValueRequired", True)>
		<StringEditor()>
		Public Property ContextValue As String

		<[Order](1)>
		<BooleanEditor()>
		Public Property Enforced As Boolean

		Public Overrides Sub Load()
			Label = Target.Label
			FormID = Target.FormId
			Enabled = Target.Enabled
			Enforced = Target.EnforceSecurity
			RuleScriptId = Target.Script.ScriptId
			Image = Target.Image
			DefaultScriptName = Target.Script.DefaultScriptName

			' With no script selected, the displayed name falls back to the default name;
			' DefaultScriptName itself is read but never written back by Save.
			If Not Target.Script.ScriptId.HasValue Then
				RuleScriptName = Target.Script.DefaultScriptName
			Else
				RuleScriptName = Target.Script.ScriptName
			End If

			EventName = Target.Script.EventName
			' Only the first enumerated entry is shown; any other entries are lost on the next
			' Save, because Save clears the dictionary.
			If Target.Script.Context.Count > 0 Then
				Dim c = Target.Script.Context.First
				ContextID = c.Key
				ContextValue = CStr(c.Value)
			End If
		End Sub

		Public Overrides Sub Save()
			Target.Label = Label
			Target.FormId = FormID
			Target.Enabled = Enabled
			Target.EnforceSecurity = Enforced
			Target.Script.ScriptId = RuleScriptId
			Target.Script.ScriptName = RuleScriptName
			Target.Image = Image

			' Blank or whitespace event names are stored as Nothing rather than as the raw text.
			If Not String.IsNullOrWhiteSpace(EventName) Then
				Target.Script.EventName = EventName
			Else
				Target.Script.EventName = Nothing
			End If

			Target.Script.Context.Clear()
			' A blank ContextID writes no entry, so a ContextValue entered alone is discarded; for
			' example, ID "" with value "5" leaves Context empty.
			If Not String.IsNullOrWhiteSpace(ContextID) Then
				Target.Script.Context(ContextID) = ContextValue
			End If
		End Sub

		''' <summary>
		''' Named by the Required attribute on ContextID: the ID becomes required once a value is
		''' typed, and IsContextValueRequired mirrors this for the value.
		''' </summary>
		Friend Function IsContextIDRequired() As Boolean
			Return Not String.IsNullOrWhiteSpace(ContextValue)
		End Function

		Friend Function IsContextValueRequired() As Boolean
			Return Not String.IsNullOrWhiteSpace(ContextID)
		End Function

		Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of FormButton))
			MyBase.RegisterDynamics(e)
			e.RegisterClient(Of Boolean)(Function(o) o.Enabled)
			e.RegisterClient(Of String)(Function(o) o.Image)
			e.RegisterClient(Of String)(Function(o) o.Label)
		End Sub
	End Class
End Namespace
