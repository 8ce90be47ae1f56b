Public Interface IServiceHost

  ''' <summary>
  ''' Called once, right after construction and before the host is registered.
  ''' </summary>
  Sub InitService()

  ''' <summary>
  ''' The service contract the host is registered under.
  ''' </summary>
  ReadOnly Property Contract As Type

End Interface
