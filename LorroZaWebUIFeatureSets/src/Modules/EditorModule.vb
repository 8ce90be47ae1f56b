' Gives editor modules empty load hooks to override and a default of not being allowed to run, so
' a subclass must override AllowModuleExecution to take effect. EditorModuleEventArgs carries the
' feature, the micro editor and, optionally, its details into those hooks.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Modules
Public Class EditorModule
	Implements IEditorModule

	Public Sub New()
	End Sub

	Public Overridable Sub OnLoad(args As EditorModuleEventArgs) Implements IEditorModule.OnLoad
	End Sub

	Public Overridable Sub OnLoadComplete(args As EditorModuleEventArgs) Implements IEditorModule.OnLoadComplete
	End Sub

	Public Overridable Function AllowModuleExecution(args As EditorModuleEventArgs) As Boolean Implements IEditorModule.AllowModuleExecution
		Return False
	End Function
End Class

Public Class EditorModuleEventArgs

	Private _feature As IFeature = Nothing
	Private _editor As MicroEditor = Nothing
	Private _editorDetails As MicroEditorDetails = Nothing

	Public Sub New(feature As IFeature, editor As MicroEditor)
		_feature = feature
		_editor = editor
	End Sub

	''' <summary>
	''' The two-argument constructor leaves EditorDetails as Nothing, and ModifierModule reads its
	''' Modifiers, so that module needs this overload.
	''' </summary>
	Public Sub New(feature As IFeature, editor As MicroEditor, editorDetails As MicroEditorDetails)
		Me.New(feature, editor)
		_editorDetails = editorDetails
	End Sub

	Public ReadOnly Property Feature As IFeature
		Get
			Return _feature
		End Get
	End Property

	Public ReadOnly Property Editor As MicroEditor
		Get
			Return _editor
		End Get
	End Property

	Public ReadOnly Property EditorDetails As MicroEditorDetails
		Get
			Return _editorDetails
		End Get
	End Property

End Class
End Namespace
