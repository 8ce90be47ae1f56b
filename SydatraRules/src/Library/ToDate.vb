' Rule term that converts its single sub-term to a date by asking that sub-term for its Date
' value. The factory also passes "cdate".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToDate
    Inherits DateTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-date", New String() {"cdate"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToDate(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
        ' Conversion rules and failures belong to the sub-term's GetDate, not to this class.
        Return Node.SubTerms(0).GetDate(ctx)
    End Function

End Class
End Namespace
