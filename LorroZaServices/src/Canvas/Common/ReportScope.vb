Namespace Canvas.Common

  ''' <summary>
  ''' Specifies the scope of a report.
  ''' </summary>
  Public Enum ReportScope
    ''' <summary>
    ''' Entity is 0, so an unset ReportScope reads as Entity scope.
    ''' </summary>
    Entity = 0
    [Global] = 1
  End Enum

End Namespace
