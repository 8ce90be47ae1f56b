' Takes the year from the date given by the first sub-term. An empty date passes through as
' Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The year from a date.
''' </summary>
Friend NotInheritable Class Year : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' The full year is returned, for example 2024, not a two-digit form.
        Return dt.Value.Year
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("year", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Year(node)
        End Function
    End Class

End Class
End Namespace
