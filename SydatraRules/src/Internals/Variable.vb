Namespace Internals

  Friend Interface IVariable
    Inherits Term
    ' Undefine, from IUndefinable, takes the Context, as ListTerm.Undefine does.
    Inherits IUndefinable
    ReadOnly Property DataType As DataType
    ReadOnly Property IsContext As Boolean
  End Interface

End Namespace
