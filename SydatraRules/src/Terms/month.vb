' Takes the month, 1 to 12, from the date given by the first sub-term. An empty date gives
' Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The month from a date.
''' </summary>
Friend NotInheritable Class Month : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' January is 1, so the value can be used directly as a calendar month number.
        Return dt.Value.Month
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("month", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Month(node)
        End Function
    End Class

End Class
End Namespace
