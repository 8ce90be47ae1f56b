' Rule term that converts its single sub-term to a string by asking that sub-term for its String
' value. The factory also passes "cstr".
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ToString
    Inherits StringTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("to-string", New String() {"cstr"}, 1, 1)
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ToString(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
        ' Formatting rules and failures belong to the sub-term's GetString, not to this class.
        Return Node.SubTerms(0).GetString(ctx)
    End Function

End Class
End Namespace
