' Rule term that shifts a date by a whole number of years. It takes the date from the first
' sub-term and the count from the second. A missing value in either gives Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class AddYears
    Inherits DateTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("add-years", 2, 2)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New AddYears(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
        Dim d As Date? = Node.SubTerms(0).GetDate(ctx)
        If d Is Nothing Then
            Return Nothing
        End If

        Dim n As Integer? = Node.SubTerms(1).GetInteger(ctx)
        If n Is Nothing Then
            Return Nothing
        End If

        ' A 29 February moved into a non-leap year becomes 28 February. Results outside the Date
        ' range make AddYears throw.
        Return d.Value.AddYears(n.Value)
    End Function

End Class
End Namespace
