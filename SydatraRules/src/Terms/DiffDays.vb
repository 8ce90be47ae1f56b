' Gives the whole number of days from the second date sub-term to the first, as first minus
' second. With the date-only option, which defaults to true, the time of day is dropped before
' subtracting.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The number of days between two dates.
''' </summary>
Friend NotInheritable Class DiffDays : Inherits IntegerTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        DateOnly = node.GetBoolean("date-only", True)
    End Sub

    Private ReadOnly DateOnly As Boolean

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Dim a = Me.Node.SubTerms(0).GetDate(ctx)
        If Not a.HasValue Then Return Nothing
        Dim b = Me.Node.SubTerms(1).GetDate(ctx)
        If Not b.HasValue Then Return Nothing
        Dim ts As TimeSpan
        If DateOnly Then
            ' For example, 10:00 on day 2 minus 23:00 on day 1 gives 1 here, but 0 without
            ' date-only, because only 11 hours pass.
            ts = a.Value.Date - b.Value.Date
        Else
            ts = a.Value - b.Value
        End If
        ' Floor rounds toward negative infinity: minus 36 hours is -1.5 days, which gives -2, not
        ' -1.
        Return CInt(Math.Floor(ts.TotalDays))
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("diff-days", 2, 2)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New DiffDays(node)
        End Function
    End Class

End Class
End Namespace
