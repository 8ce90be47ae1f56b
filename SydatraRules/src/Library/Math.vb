Imports Sydatra.Rules.Internals

Namespace Library

    'dec
    '[DECREMENT]
    'Basically, subtracts one number from another. If there is only one term, "By" defaults o one.
    'n1		TERM	Minuend (number subtracted from).
    '[n2]		TERM	Subtrahand (number substracted). If there is only one number, this defaults to by=1.
    'by [by]		DECIMAL DECIMAL	Integer to subtract. This has any effect only if there is a single term.
    Friend NotInheritable Class Decrement
        Inherits ActionBase

        Private ReadOnly Right As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' With a single term, a literal holding "by" (default 1) is appended to the node's own
            ' list. A later construction then sees two terms and appends nothing more.
            If node.SubTerms.Count < 2 Then
                Dim n As Decimal = node.GetDecimal("by", Decimal.One)
                Dim l As New DecimalLiteral(New TreeNode(node, Nothing, Nothing), n)
                node.SubTerms.Add(l)
            End If

            ' Subtraction runs over all subterms with the target first. For example, x = 10 with
            ' by = 3 gives 7, and terms 10, 2, 3 give 5.
            Me.Right = New Subtract(New TreeNode(node, node.SubTerms, Nothing))
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The difference is written back to the first term, which is both minuend and
            ' receiver.
            Me.Node.SubTerms(0).AssignTo(ctx, Me.Right)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("dec", 1, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New Decrement(node)
            End Function
        End Class
    End Class

    'inc
    '[INCREMENT]
    'Basically, adds one number to another. If there is only one term, "By" defaults o one.
    'n1		TERM	Augend (also receives result).
    '[n2]		TERM	Addend. If there is only one number, this defaults to by=1.
    'by [by]		DECIMAL INTEGER	Integer to add. This has any effect only if there is a single term.
    Friend NotInheritable Class Increment
        Inherits ActionBase

        Private ReadOnly Right As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' As in dec, a lone term gets a "by" literal (default 1) appended to the node's list.
            If node.SubTerms.Count < 2 Then
                Dim n As Decimal = node.GetDecimal("by", Decimal.One)
                Dim l As New DecimalLiteral(New TreeNode(node, Nothing, Nothing), n)
                node.SubTerms.Add(l)
            End If

            ' The sum includes the target's current value. For example, x = 10 with no "by" gives
            ' 11.
            Me.Right = New Add(New TreeNode(node, node.SubTerms, Nothing))
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Me.Node.SubTerms(0).AssignTo(ctx, Me.Right)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("inc", 1, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New Increment(node)
            End Function
        End Class
    End Class

End Namespace
