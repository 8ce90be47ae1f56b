Namespace Canvas

  ''' <summary>
  ''' Specifies the supported canvas types.
  ''' </summary>
  Public Enum CanvasType
    ''' <summary>
    ''' Explorer is 0, so an unset CanvasType field reads as Explorer.
    ''' </summary>
    Explorer = 0
    [Global] = 1
    Create = 2
    Properties = 3
    ListData = 4
    DocType = 5
  End Enum

End Namespace
