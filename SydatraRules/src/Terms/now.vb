' Returns the current date and time each time it is evaluated. It uses local time by default, or
' UTC when the node's utc option is true.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The current date &amp; time.
''' </summary>
Friend NotInheritable Class Now : Inherits DateTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        UTC = node.GetBoolean("utc", False)
    End Sub

    Private ReadOnly UTC As Boolean

    Public Overrides Function GetDate(ctx As Context) As Date?
        ' The clock is read on every call, so two evaluations in the same rule can differ.
        Return If(UTC, Date.UtcNow, Date.Now)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("now", 0, 0)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Now(node)
        End Function
    End Class

End Class
End Namespace
