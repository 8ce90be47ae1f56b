Imports System
Namespace Personalization
  ''' <summary>
  ''' Describes the ways in which you can suppress or order ancestors in an entity caption.
  ''' </summary>
  Public Enum AncestorDisplayMode

    ''' <summary>
    ''' Indicates to not show any ancestors.
    ''' </summary>
    None

    ''' <summary>
    ''' Indicates to show ancestors in ascending order.
    ''' </summary>
    Ascending

    ''' <summary>
    ''' Indicates to show ancestors in descending order.
    ''' </summary>
    Descending

  End Enum

End Namespace
