' Rule term that returns the source line number recorded on its own tree node. The value depends
' on where the term appears in the source, not on the context.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class SourceLine
    Inherits IntegerTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("source-line")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New SourceLine(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
        Return Node.SourceLine
    End Function

End Class
End Namespace
