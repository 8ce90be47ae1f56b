Namespace Events

  ''' <summary>
  ''' Specifies supported event levels.
  ''' </summary>
  Public Enum EventLevel
    ''' <summary>
    ''' Values are implicit, so Success is 0, Information 1, Warning 2 and Error 3.
    ''' </summary>
    [Success]
    Information
    Warning
    [Error]
    Info = Information
  End Enum

End Namespace
