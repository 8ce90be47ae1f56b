' Gives the whole hours from the second date sub-term to the first, as first minus second. It
' returns Nothing when either date is empty, and skips the second date when the first is empty.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The number hours between two dates.
''' </summary>
Friend NotInheritable Class DiffHours : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim a = Me.Node.SubTerms(0).GetDate(ctx)
        If Not a.HasValue Then Return Nothing
        Dim b = Me.Node.SubTerms(1).GetDate(ctx)
        If Not b.HasValue Then Return Nothing
        Dim ts As TimeSpan = a.Value - b.Value
        ' Floor rounds downward, so 90 minutes gives 1 but minus 90 minutes gives -2.
        Return CInt(Math.Floor(ts.TotalHours))
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("diff-hours", 2, 2)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New DiffHours(node)
        End Function
    End Class

End Class
End Namespace
