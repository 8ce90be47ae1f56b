' Edits the label, label colour, required flag and, for text inputs, the placeholder of a
' FormField. Load and Save copy values between these properties and the target. The Ignore
' attributes name the private type checks below, which tie Placeholder to ITextInputField targets
' and IsRequired to BooleanField targets.
Imports System.Linq.Expressions
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.UI.Canvas.Initialization
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms
	<ResourceAssignment(GetType(CanvasRx), "FormField")>
	Public Class FormFieldFeature
		Inherits ComponentFeatureBase(Of FormField, FormFieldDTO)

		Public Sub New(ByVal context As FeatureSets.TargetContext)
			MyBase.New(context)
		End Sub

		<[Order](1)>
		<StringEditor(AllowDataTags:=True)>
		Public Property Label As String

		<[Order](2)>
		<ColorEditor(DefaultId:="veldemex-theme-base-1-text-color")>
		Public Property LabelColor As String

		<[Order](3)>
		<Ignore("IsTextInputField", False)>
		<StringEditor>
		Public Property Placeholder As String

		<[Order](4)>
		<Ignore("IsBooleanField", True)>
		<BooleanEditor()>
		Public Property IsRequired As Boolean

		Public Overrides Sub Load()
			Label = Target.Label
			LabelColor = Target.LabelColor
			IsRequired = Target.IsRequired
			' Placeholder is read only from targets implementing ITextInputField, such as
			' TextField; for other targets it is left unset.
			If TypeOf (Target) Is ITextInputField Then
				Placeholder = CType(Target, ITextInputField).Placeholder
			End If
		End Sub

		Public Overrides Sub Save()
			Target.Label = Label
			Target.LabelColor = LabelColor
			Target.IsRequired = IsRequired

			' Mirrors Load: non-text fields never receive a placeholder.
			If TypeOf (Target) Is ITextInputField Then
				CType(Target, ITextInputField).Placeholder = Placeholder
			End If
		End Sub

		Private Function IsBooleanField() As Boolean
			Return TypeOf (Target) Is BooleanField
		End Function

		Private Function IsTextInputField() As Boolean
			Return TypeOf (Target) Is ITextInputField
		End Function

		Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of FormField, FormFieldDTO))
			MyBase.RegisterDynamics(e)
			e.RegisterClient(Of String)(Function(o) o.Label)
			e.RegisterClient(Of String)(Function(o) o.LabelColor)
			' IsRequired goes through RegisterServer, while the label values go through
			' RegisterClient.
			e.RegisterServer(Of Boolean)(Function(o) o.IsRequired)
		End Sub
	End Class
End Namespace
