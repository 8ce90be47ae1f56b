' Rule term that gives the ordinal day within the year, 1 to 366, of the date from its single
' sub-term, or Nothing when the date is missing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class DayOfYear
    Inherits IntegerTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("day-of-year", 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New DayOfYear(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        Dim d As Date? = Node.SubTerms(0).GetDate(ctx)
        ' For example, 1 February gives 32, since January contributes 31 days.
        Return If(d.HasValue, d.Value.DayOfYear, CType(Nothing, Integer?))
    End Function

End Class
End Namespace
