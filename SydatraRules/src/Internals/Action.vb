Namespace Internals

  Public Interface Action 'walk like a duck block of code
    ReadOnly Property Node As TreeNode
    ReadOnly Property Keyword As String

    ''' <summary>
    ''' Returns Abort, Break or Continue to steer the caller's sequence.
    ''' </summary>
    Function Execute(ByVal ctx As Context) As Control
  End Interface

End Namespace
