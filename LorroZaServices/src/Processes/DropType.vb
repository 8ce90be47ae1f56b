Imports System
Namespace Processes

  ''' <summary>
  ''' This type is distinct from Explorer.Model.DropType, though both number Over 0, Before 1 and
  ''' After 2.
  ''' </summary>
  Public Enum DropType

    [Over]

    Before

    After

    ' Another name that the callers use.
    Inside = [Over]

  End Enum

End Namespace
