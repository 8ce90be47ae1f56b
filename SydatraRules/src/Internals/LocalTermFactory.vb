Namespace Internals

''' <summary>
''' An object that can create terms as needed
''' </summary>
Public MustInherit Class LocalTermFactory
  Inherits TermFactory

  ''' <summary>
  ''' By default this factory accepts no sub-terms.
  ''' </summary>
  Protected Sub New(Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0)
    MyBase.New(minSubTerms, maxSubTerms)
  End Sub

End Class

End Namespace
