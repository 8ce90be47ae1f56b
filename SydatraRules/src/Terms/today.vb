' Returns the current date with its time set to midnight. It uses the local date by default, or
' the UTC date when the node's utc option is true.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The current date, without the time.
''' </summary>
Friend NotInheritable Class Today : Inherits DateTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        UTC = node.GetBoolean("utc", False)
    End Sub

    Private ReadOnly UTC As Boolean

    Public Overrides Function GetDate(ctx As Context) As Date?
        ' Near midnight, the UTC date can differ from the local date by one day.
        Return If(UTC, Date.UtcNow.Date, Date.Today)
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("today", 0, 0)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New Today(node)
        End Function
    End Class

End Class
End Namespace
