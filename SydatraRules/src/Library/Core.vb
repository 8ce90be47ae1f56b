Imports Sydatra.Rules.Internals

Namespace Library

    'undefine-map
    '[UNDEFINE MAP]
    'Undefines the map with the given ID.
    'ID [ID]			String 	Name of the map. This can be omitted if the current term is in a resource.
    Friend NotInheritable Class UndefineMap
        Inherits ActionBase

        Private ReadOnly ID As String

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ctx.Maps.Undefine(Me.Node, Me.ID)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("undefine-map", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New UndefineMap(node)
            End Function
        End Class
    End Class

    'append
    '[APPEND]
    'Appends any term to a string, list, or map.
    'list	[list]	REFERENCE	List to append to.
    '[Term]		TERM		Term to append.
    Friend NotInheritable Class Append
        Inherits ActionBase

        Private ReadOnly Left As Term
        Private ReadOnly Right As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Left = node.SubTerms(0)
            ' The concatenation covers every subterm, including the target at index 0, so the
            ' target's current value comes first in what is written back to it.
            Me.Right = New Concat(New TreeNode(node, node.SubTerms, Nothing))
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Me.Left.AssignTo(ctx, Me.Right)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("append", 2, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New Append(node)
            End Function
        End Class
    End Class

    'set
    '[SET]
    'Assigns the last term to each of the preceding terms.
    '[Term]...	REFERENCE	Terms that receive the value.
    '[Term]		TERM		Value to assign.
    Friend NotInheritable Class AssignTo
        Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The last subterm is the value; every earlier subterm is a target.
            Dim right As Term = Me.Node.SubTerms.Last()

            ' Take(Count - 1) leaves out the value term so it is never assigned to itself.
            For Each left As Term In Me.Node.SubTerms.Take(Me.Node.SubTerms.Count - 1)
                ' The value is passed as a term rather than as one evaluated result.
                left.AssignTo(ctx, right)
            Next

            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("set", 2, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New AssignTo(node)
            End Function
        End Class
    End Class

End Namespace
