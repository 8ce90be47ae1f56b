' Rule term that converts its single sub-term to an Integer by asking that sub-term for its
' Integer value. The factory also passes "cint".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToInteger
    Inherits IntegerTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-int", New String() {"cint"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToInteger(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        ' Conversion rules and failures belong to the sub-term's GetInteger, not to this class.
        Return Node.SubTerms(0).GetInteger(ctx)
    End Function

End Class
End Namespace
