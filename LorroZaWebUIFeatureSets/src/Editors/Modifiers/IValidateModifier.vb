' Contract for modifiers that validate through editor modifier event arguments.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Newtonsoft.Json

Namespace Editors.Modifiers
  Public Interface IValidateModifier


    Sub Validate(args As EditorModifierEventArgs)

  End Interface
End Namespace
