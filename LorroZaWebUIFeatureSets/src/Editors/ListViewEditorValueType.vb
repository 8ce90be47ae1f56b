' Enumerates four forms a list-view editor value can take.
Imports System

Namespace Editors

  Public Enum ListViewEditorValueType
    List
    DelimitedString
    Flags
    Array
  End Enum
End Namespace
