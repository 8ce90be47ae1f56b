Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Newtonsoft.Json
Imports System

Namespace Editors

  ''' <summary>
  ''' Specifies the valid selection types for the <see cref="IdentifierEditor"/>.
  ''' </summary>
  Public Enum IdentitySelectionType

    ''' <summary>
    ''' As the first member, All is 0 and is the default of an unset value.
    ''' </summary>
    All

    Users

    Groups

    ' Other names that the callers use.
    User = Users

    Role = Groups

  End Enum
End Namespace
