Namespace Canvas

  ''' <summary>
  ''' Defines a common property to get/set attributes.
  ''' </summary>
  Public Interface IHasAttributes

    ''' <summary>
    ''' Gets/sets the element attributes.
    ''' </summary>
    Property Attributes As AttributesDTO

  End Interface

End Namespace
