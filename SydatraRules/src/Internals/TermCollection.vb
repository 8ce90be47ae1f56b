' Holds the sub-terms of a node as a list and looks them up by keyword. The indexers return lazy
' filtered views of the list, while GetTerms with a node copies the matches into a list and
' enforces how many are allowed, raising a RuleException tied to that node.
Namespace Internals

''' <summary>
''' A collection of terms
''' </summary>
Public NotInheritable Class TermCollection
  Inherits List(Of Term)

#Region "Properties"

  Default Public Overloads ReadOnly Property Item(keyword As String) As IEnumerable(Of Term)
    Get
      Return GetTerms(keyword)
    End Get
  End Property

  Default Public Overloads ReadOnly Property Item(keywords As String()) As IEnumerable(Of Term)
    Get
      Return GetTerms(keywords)
    End Get
  End Property

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Creates a new term collection
  ''' </summary>
  Friend Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Creates a new term collection
  ''' </summary>
  Sub New(items As IEnumerable(Of Term))
    MyBase.New(items)
  End Sub

#End Region

#Region "Friend"

  Friend Function GetTerm(node As TreeNode, keyword As String, Optional required As Boolean = True) As Term
    ' A required term is fetched with bounds 1 to 1, so First always finds exactly one; otherwise
    ' bounds 0 to 1 let FirstOrDefault return Nothing when the term is absent.
    If required Then
      Return GetTerms(node, keyword, 1, 1).First
    Else
      Return GetTerms(node, keyword, 0, 1).FirstOrDefault
    End If
  End Function

  Friend Function GetTerms(node As TreeNode, keyword As String, Optional min As Integer = 0, Optional max As Integer = Integer.MaxValue) As List(Of Term)
    ' ToList materializes the matches once, so the count check and the returned list see the same
    ' items.
    Dim terms = GetTerms(keyword).ToList
    Select Case terms.Count
      Case Is < min : Throw New RuleException(node, My.Resources.ERR_LOCAL_TOO_FEW_SUB_TERMS, node.Keyword, min, keyword)
      Case Is > max : Throw New RuleException(node, My.Resources.ERR_LOCAL_TOO_MANY_SUB_TERMS, node.Keyword, max, keyword)
    End Select
    Return terms

  End Function

#End Region

#Region "Privates"

  Private Function GetTerms(keyword As String) As IEnumerable(Of Term)
    Return Me.Where(Function(item)
                      Return keyword = item.Keyword
                    End Function)
  End Function

  Private Function GetTerms(keywords As String()) As IEnumerable(Of Term)
    Return Me.Where(Function(item)
                      Return keywords.Contains(item.Keyword)
                    End Function)
  End Function

#End Region

End Class

End Namespace
