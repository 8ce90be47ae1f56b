' Exposes an array of integer error codes together with a System.Type discriminator.
Imports System
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Editors.Modifiers
  Public Interface IMapErrorCodes

  ReadOnly Property ErrorCodes() As Integer()
    ReadOnly Property Discriminator() As System.Type

  End Interface
End Namespace
