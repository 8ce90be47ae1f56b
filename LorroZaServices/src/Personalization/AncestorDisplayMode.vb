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

    ''' <summary>
    ''' Shows the current entity alone, without its ancestors (as None).
    ''' </summary>
    Current = None

    ''' <summary>
    ''' Shows all ancestors from the base down to the current entity (as Descending).
    ''' </summary>
    All = Descending

    ''' <summary>
    ''' Shows the ancestors from the base down (as Descending).
    ''' </summary>
    FromBase = Descending

  End Enum

End Namespace
