' Returns the context's script name as a string term; the term takes no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ScriptName
        Inherits StringTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetString(ctx As Context) As String
            ' Read from the context on each evaluation, unlike source-name, which comes from the
            ' rule tree node.
            Return ctx.ScriptName
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("script-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ScriptName(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
