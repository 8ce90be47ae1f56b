''' <summary>
''' Configuration is read-only here.
''' </summary>
Public Interface IFeatureSetRegistrar
  ReadOnly Property Configuration() As Configuration

  ''' <summary>
  ''' Executed before the registration of feature sets begin. Put any custom code here.
  ''' </summary>
  Sub Register()
End Interface
