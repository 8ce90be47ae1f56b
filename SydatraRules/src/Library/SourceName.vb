' Rule term that returns the source name recorded on its own tree node. The value depends on where
' the term was parsed from, not on the context.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class SourceName
    Inherits StringTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("source-name")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New SourceName(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
        Return Node.SourceName
    End Function

End Class
End Namespace
