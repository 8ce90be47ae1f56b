' Rule term that gives the weekday number of the date from its single sub-term, or Nothing when
' the date is missing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class DayOfWeek
    Inherits IntegerTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("weekday", New String() {"day-of-week"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New DayOfWeek(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        Dim d As Date? = Node.SubTerms(0).GetDate(ctx)
        ' CInt of System.DayOfWeek counts from Sunday as 0 to Saturday as 6, so a Wednesday yields
        ' 3. The typed Nothing keeps the If result nullable.
        Return If(d.HasValue, CInt(d.Value.DayOfWeek), CType(Nothing, Integer?))
    End Function

End Class
End Namespace
