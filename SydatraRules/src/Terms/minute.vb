' Takes the minute, 0 to 59, from the date given by the first sub-term. An empty date passes
' through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The minute from a date.
''' </summary>
Friend NotInheritable Class Minute : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' No rounding is applied: 10:59:59 gives 59, not the next minute.
        Return dt.Value.Minute
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("minute", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Minute(node)
        End Function
    End Class

End Class
End Namespace
