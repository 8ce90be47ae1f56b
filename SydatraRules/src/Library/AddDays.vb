' Rule term that shifts a date by a whole number of days. The first sub-term supplies the date and
' the second supplies the count. If either one evaluates to Nothing, the result is Nothing.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class AddDays
    Inherits DateTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("add-days", 2, 2)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New AddDays(node)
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

        ' Negative counts move the date backwards. DateTime.AddDays throws if the result falls
        ' outside the Date range.
        Return d.Value.AddDays(n.Value)
    End Function

End Class
End Namespace
