' Rule term that tests whether the running script's name equals the name given on its node.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class IsScript
    Inherits BooleanTerm

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("is-script")
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New IsScript(node)
        End Function

    End Class

    Private ReadOnly Name As String

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
        Name = node.GetName
    End Sub

    Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
        ' The comparison is ordinal and ignores case, so "Main" matches "MAIN", but no
        ' culture-specific folding applies.
        Return ctx.ScriptName.Equals(Name, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
End Namespace
