' Takes the second, 0 to 59, from the date given by the first sub-term. An empty date passes
' through as Nothing.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The second from a date.
''' </summary>
Friend NotInheritable Class Second : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim dt = Node.SubTerms(0).GetDate(ctx)
        If Not dt.HasValue Then Return Nothing
        ' Fractions of a second are dropped: 10:00:07.9 gives 7.
        Return dt.Value.Second
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("second", 1, 1)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Second(node)
        End Function
    End Class

End Class
End Namespace
