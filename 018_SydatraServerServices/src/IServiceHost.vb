Public Interface IServiceHost

  ''' <summary>
  ''' Called once, right after construction and before the host is registered.
  ''' </summary>
  Sub InitService()

End Interface
