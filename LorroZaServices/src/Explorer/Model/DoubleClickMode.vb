Imports System
Namespace Explorer.Model

  ''' <summary>
  ''' Determines what happens when the user double-clicks on an item in the explorer.
  ''' </summary>
  Public Enum DoubleClickMode

    ''' <summary>
    ''' Opens the entity in its native form.
    ''' </summary>
    OpenEntity

    ''' <summary>
    ''' Opens a view on the entity.
    ''' </summary>
    OpenProperties

  End Enum

End Namespace
