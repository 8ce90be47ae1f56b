' Contract for modifiers that run through Activate with editor modifier arguments.
Namespace Editors.Modifiers
  Public Interface IEditorModifier

    Sub Activate(args As EditorModifierEventArgs)

  End Interface
End Namespace
