' Rule term that converts its single sub-term to a Boolean by asking that sub-term for its Boolean
' value. The factory also passes "cbool".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToBoolean
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-bool", New String() {"cbool"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToBoolean(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        ' Conversion rules and failures belong to the sub-term's GetBoolean, not to this class.
        Return Node.SubTerms(0).GetBoolean(ctx)
    End Function

End Class
End Namespace
