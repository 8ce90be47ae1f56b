' IDelegate exposes a function name that is left out of JSON serialization; the generic interface
' adds a typed result callback.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Newtonsoft.Json
Imports System

Namespace Editors
  Public Interface IDelegate

    <JsonIgnore()> _
    Property FunctionName() As String

  End Interface

  Public Interface IDelegateAndCall(Of TResult)
    Inherits IDelegateAndCall

    Sub FunctionResult(result As TResult)

  End Interface
End Namespace
