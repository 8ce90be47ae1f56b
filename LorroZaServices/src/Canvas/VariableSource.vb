Namespace Canvas

  ''' <summary>
  ''' Specifies the source of a variable.
  ''' </summary>
  Public Enum VariableSource
    ''' <summary>
    ''' Values start at 1; a zero value matches no named member.
    ''' </summary>
    Local = 1
    System = 2
    Context = 3
  End Enum

End Namespace
