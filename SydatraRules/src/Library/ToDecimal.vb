' Rule term that converts its single sub-term to a Decimal by asking that sub-term for its Decimal
' value. The factory also passes "cdec".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToDecimal
    Inherits DecimalTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-decimal", New String() {"cdec"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToDecimal(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
        ' Conversion rules and failures belong to the sub-term's GetDecimal, not to this class.
        Return Node.SubTerms(0).GetDecimal(ctx)
    End Function

End Class
End Namespace
