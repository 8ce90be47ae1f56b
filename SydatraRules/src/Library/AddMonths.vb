' Rule term that shifts a date by a whole number of calendar months. It takes the date from the
' first sub-term and the count from the second. A missing value in either gives Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class AddMonths
    Inherits DateTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("add-months", 2, 2)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New AddMonths(node)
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

        ' DateTime.AddMonths clamps the day to the target month's length, so the 31st of January
        ' plus one month gives the 28th or 29th of February.
        Return d.Value.AddMonths(n.Value)
    End Function

End Class
End Namespace
