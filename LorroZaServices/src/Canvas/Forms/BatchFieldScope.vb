Namespace Canvas.Forms

  ''' <summary>
  ''' Specifies the scope of a batch field.
  ''' </summary>
  Public Enum BatchFieldScope
    ''' <summary>
    ''' Entity is 0, so an unset BatchFieldScope reads as Entity scope.
    ''' </summary>
    Entity = 0
    [Global] = 1
  End Enum

End Namespace
