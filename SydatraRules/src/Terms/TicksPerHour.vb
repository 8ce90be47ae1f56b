' Supplies the constant TimeSpan.TicksPerHour, which is 36,000,000,000 ticks of 100 nanoseconds
' each. Nothing is read from the context, so every call gives the same value.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' The number of ticks in one hour.
''' </summary>
Friend NotInheritable Class TicksPerHour : Inherits LongTerm

    Private Sub New(node As TreeNode)
        MyBase.New(node)
    End Sub

    Public Overrides Function GetLong(ctx As Context) As Long?
        ' The value is never Nothing.
        Return TimeSpan.TicksPerHour
    End Function

    Friend NotInheritable Class Factory : Inherits TermFactory
        Friend Sub New()
            MyBase.New("ticks-per-hour", 0, 0)
        End Sub
        Public Overrides Function Create(node As TreeNode) As Term
            Return New TicksPerHour(node)
        End Function
    End Class

End Class
End Namespace
