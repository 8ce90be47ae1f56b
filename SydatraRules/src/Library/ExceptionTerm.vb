' Rule term whose string value is the message of the context's currently active exception.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ExceptionTerm
    Inherits StringTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("exception")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ExceptionTerm(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
        ' The null-conditional yields Nothing when GetActive returns no exception, so the term
        ' reads as a missing string rather than throwing.
        Return ctx.Exceptions.GetActive()?.Message
    End Function

End Class
End Namespace
