' Decimal constant whose value is fixed at construction and returned unchanged on every
' evaluation. The Factory path reads the value from the node's own text, while the Friend
' constructor takes an already computed value.
Imports Sydatra.Rules.Internals

Namespace Library
  Friend NotInheritable Class DecimalLiteral
    Inherits DecimalTerm

    Private ReadOnly Value As Decimal

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Value = node.GetDecimalValue()
    End Sub

    ''' <summary>
    ''' Lets other code wrap a decimal it has computed, without reading anything from the node's
    ''' text.
    ''' </summary>
    Friend Sub New(ByVal node As TreeNode, ByVal value As Decimal)
      MyBase.New(node)

      Me.Value = value
    End Sub

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Return Me.Value
    End Function

    '' TermFactory ''

    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New("decimal", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New DecimalLiteral(node)
      End Function
    End Class
  End Class
End Namespace
