' Rule term that converts its single sub-term to a Long by asking that sub-term for its Long
' value. The factory also passes "clng".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToLong
    Inherits LongTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-long", New String() {"clng"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToLong(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
        ' Conversion rules and failures belong to the sub-term's GetLong, not to this class.
        Return Node.SubTerms(0).GetLong(ctx)
    End Function

End Class
End Namespace
