' Evaluates its single sub-term as a string and returns that result unchanged.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ToString
        Inherits StringTerm

#Region "Constructors"

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

#End Region

#Region "Term Members"

        Public Overrides Function GetString(ctx As Context) As String
            ' Any conversion is done by the sub-term's own GetString, and a null string from it
            ' passes straight through.
            Return Me.Node.SubTerms(0).GetString(ctx)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Both keywords build this term, with exactly one sub-term.
                MyBase.New(New String() {"cstr", "to-string"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ToString(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
