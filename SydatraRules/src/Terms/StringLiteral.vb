' A string constant under the keyword "string": the node's text is read once at construction, and
' GetString returns it for any context.
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class StringLiteral
        Inherits StringTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            _Value = node.GetStringValue()
        End Sub

        Private ReadOnly _Value As String

        Public Overrides Function GetString(ctx As Context) As String
            ' Returns the stored reference unchanged on every call, with no trimming or copying.
            Return _Value
        End Function

        '-----------------------------------------------------------------------

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("string", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StringLiteral(node)
            End Function

        End Class

    End Class

End Namespace
