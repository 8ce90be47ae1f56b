' Rule term that drops the time of day from the date given by its single sub-term, leaving
' midnight of the same day. A missing date stays Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class DateOnly
    Inherits DateTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("date-only", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New DateOnly(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
        Dim d As Date? = Node.SubTerms(0).GetDate(ctx)
        ' CType gives the If operator a nullable branch, so Nothing is not turned into a default
        ' Date.
        Return If(d.HasValue, d.Value.Date, CType(Nothing, Date?))
    End Function

End Class
End Namespace
