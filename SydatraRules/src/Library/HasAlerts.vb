' Rule term that reports, as a Boolean, whether the evaluation context currently holds alerts. It
' reads no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class HasAlerts
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("has-alerts")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New HasAlerts(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        ' The value is read at evaluation time, so it reflects the context's state at that moment
        ' rather than when the term was built.
        Return ctx.HasAlerts
    End Function

End Class
End Namespace
