Namespace Internals

  Friend Interface Variable
    Inherits Term
    ''' <summary>
    ''' Undefine takes the Context, as ListTerm.Undefine does.
    ''' </summary>
    Sub Undefine(ctx As Context)
  End Interface

End Namespace
