' Builds a term from a tree node after checking the node's sub-term count against the minimum and
' maximum passed to FactoryBase. TryCreate rejects a node with too few or too many sub-terms
' before the subclass's Create runs, and the keyword constructors default both limits to zero.
Namespace Internals

''' <summary>
''' An object that can create terms as needed
''' </summary>
Public MustInherit Class TermFactory
  Inherits FactoryBase

#Region "Public Overridables"

  ''' <summary>
  ''' Returns a term that representes the node
  ''' </summary>
  Public MustOverride Function Create(node As TreeNode) As Term

#End Region

#Region "Constructors"

  Protected Sub New(minSubTerms As Integer, maxSubTerms As Integer)
    MyBase.New(minSubTerms, maxSubTerms)
  End Sub

  Protected Sub New(keyword As String, Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0)
    MyBase.New(keyword, minSubTerms, maxSubTerms)
  End Sub

  Protected Sub New(keyword As String, aliases As String(), Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0)
    MyBase.New(keyword, aliases, minSubTerms, maxSubTerms)
  End Sub

#End Region

#Region "Friends"

  Friend Function TryCreate(node As Internals.TreeNode) As Internals.Term
    If node.SubTerms.Count < Me.MinSubTerms Then
      Throw New RuleException(node, My.Resources.ERR_TERM_TOO_FEW_SUB_TERMS, node.Keyword, MinSubTerms)
    End If
    If node.SubTerms.Count > Me.MaxSubTerms Then
      ' A maximum of zero means no sub-terms are allowed at all, so any sub-term gets its own
      ' message; for example, with a maximum of 2 and 3 sub-terms, the too-many message names 2.
      If MaxSubTerms = 0 Then
        Throw New RuleException(node, My.Resources.ERR_SUB_TERMS_NOT_ALLOWED, node.Keyword)
      Else
        Throw New RuleException(node, My.Resources.ERR_TERM_TOO_MANY_SUB_TERMS, node.Keyword, MaxSubTerms)
      End If
    End If
    Return Create(node)
  End Function

#End Region

End Class

End Namespace
