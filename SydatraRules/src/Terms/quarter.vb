' Maps the month of the date sub-term to a quarter from 1 to 4, with quarters starting in January.
' An empty date gives Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The fiscal quarter (between 1-4) from a date.
''' </summary>
Friend NotInheritable Class Quarter : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' Integer division groups months in threes: March gives (3+2)\3 = 1, April gives 6\3 = 2,
        ' and December gives 14\3 = 4.
        Return (dt.Value.Month + 2) \ 3
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("quarter", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Quarter(node)
        End Function
    End Class

End Class
End Namespace
