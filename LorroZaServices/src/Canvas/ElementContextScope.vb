Namespace Canvas

  ''' <summary>
  ''' Specifies the context scope of an element.
  ''' </summary>
  Public Enum ElementContextScope
    [Global] = 0
    DescendantsOnly = 1
    EntityOnly = 2
    EntityAndDescendants = 3
    ''' <summary>
    ''' None shares value 0 with Global, so the two compare equal.
    ''' </summary>
    None = 0
    ' Another name that the callers use.
    Entity = EntityOnly
  End Enum

End Namespace
