' Rule term that reports whether a procedure with the ID read from its node is defined in the
' context's procedure registry.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsProcedure
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-proc")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsProcedure(node)
        End Function

    End Class

    Private ReadOnly ID As String

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
        ' The ID is fixed at construction; only the registry lookup, which is also passed the
        ' node, happens on each evaluation.
        ID = node.GetID
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        Return ctx.Procedures.IsDefined(Node, ID)
    End Function

End Class
End Namespace
