' Reports whether the script now being evaluated has the name given on the node.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class IsScript
        Inherits BooleanTerm

        Private ReadOnly Name As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The name comes from the node at construction, which is why the term takes no
            ' sub-terms.
            Me.Name = node.GetName()
        End Sub

#Region "Term Members"

        ''' <summary>
        ''' See <see cref="GetBoolean"/> for more information about rule comparisons and <see langword="NULL"/>.
        ''' </summary>
        Public Overrides Function GetBoolean(ctx As Context) As Boolean?
            ' The comparison is ordinal and ignores case, so "Main" matches "MAIN", but no
            ' culture-specific rules apply.
            Return (ctx.ScriptName.Equals(Me.Name, StringComparison.OrdinalIgnoreCase))
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-script", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsScript(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
