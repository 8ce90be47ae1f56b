' Rule term that gives the day-of-month number, 1 to 31, of the date from its single sub-term, or
' Nothing when that date is missing. The factory also passes the name "day-of-month".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class DayOfMonth
    Inherits IntegerTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("day", New String() {"day-of-month"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New DayOfMonth(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        Dim d As Date? = Node.SubTerms(0).GetDate(ctx)
        ' The typed Nothing keeps the If result nullable instead of turning it into zero.
        Return If(d.HasValue, d.Value.Day, CType(Nothing, Integer?))
    End Function

End Class
End Namespace
