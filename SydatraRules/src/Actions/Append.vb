Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Terms

Namespace Actions
    ''' <summary>
    ''' Appends the specified values together and stores them in the specified target,
    ''' i.e. appends strings, i.e. U$ += X$[], X$[ + Y$]
    ''' </summary>
    Friend NotInheritable Class Append
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                ' The minimum of two sub-terms covers the target plus at least one value to
                ' append.
                MyBase.New("append", 2, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Append(node)
            End Function
        End Class

        Private ReadOnly Left As Term
        Private ReadOnly Right As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Left = node.SubTerms(0)
            ' Concat is built over every sub-term, target included, so the target's current value
            ' comes first: U$ "a" appended with "b" and "c" becomes "abc".
            Me.Right = New Concat(New TreeNode(node, node.SubTerms))
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' The Concat term itself is passed to AssignTo, not a string evaluated beforehand.
            Me.Left.AssignTo(ctx, Me.Right)

            Return Control.Continue
        End Function
    End Class
End Namespace
