' Rule term whose string value is the name of the script the context is currently running. It is
' read from the context at each evaluation, not from the node.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ScriptName
    Inherits StringTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("script-name")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ScriptName(node)
        End Function

    End Class

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
        Return ctx.ScriptName
    End Function

End Class
End Namespace
