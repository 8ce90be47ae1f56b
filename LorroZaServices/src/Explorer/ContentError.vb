Namespace Explorer

  ''' <summary>
  ''' Specifies errors relating to the display of explorer content.
  ''' </summary>
  Public Enum ContentError
    ''' <summary>
    ''' Values start at 1, so zero is not a defined error.
    ''' </summary>
    Deprecated = 1
    NotAccessible = 2
    NotSelectable = 3
    NoAccessibleContent = 4
  End Enum

End Namespace
