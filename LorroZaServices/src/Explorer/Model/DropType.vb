Imports System
Namespace Explorer.Model
  ''' <summary>
  ''' Describes the relationship between a dragged item and a drop target.
  ''' </summary>
  Public Enum DropType

    ''' <summary>
    ''' Indicates that the dragged item will be moved into the dropped-on object.
    ''' </summary>
    [Over]

    ''' <summary>
    ''' Indicates that the dragged item will be moved before the dropped-on object.
    ''' </summary>
    Before

    ''' <summary>
    ''' Indicates that the dragged item will be moved after the dropped-on object.
    ''' </summary>
    After

    ' Other names that the callers use.
    INTO_FOLDER = [Over]
    AFTER_FOLDER = After

  End Enum

End Namespace
