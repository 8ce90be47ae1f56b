Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Terms

Namespace Actions
    ''' <summary>
    ''' Adds one or more terms plus 1 from the target, i.e. X% = X% + 1
    ''' </summary>
    Friend NotInheritable Class Increment
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("inc", 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Increment(node)
            End Function
        End Class

        Private ReadOnly Right As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' With only the target given, the "by" amount (default 1) is added as a second
            ' sub-term. This changes the node's own SubTerms list once, at construction.
            If (node.SubTerms.Count < 2) Then
                Dim n As Decimal = node.GetDecimal("by", 1D)
                Dim t As New DecimalLiteral(New TreeNode(node), n)
                node.SubTerms.Add(t)
            End If

            ' The target is the first operand of Add, so X% with 2 and 3 gives X% + 2 + 3.
            Me.Right = New Add(New TreeNode(node, node.SubTerms))
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' SubTerms(0) is still the target, because the constructor only appends.
            Dim left As Term = Me.Node.SubTerms(0)
            left.AssignTo(ctx, Me.Right)

            Return Control.Continue
        End Function

    End Class


End Namespace
