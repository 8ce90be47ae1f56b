' Exposes the context's IsReport flag as a boolean rule term named is-report that takes no
' arguments.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    '''<summary>
    '''Returns whether or not this is a report
    '''</summary>
    Friend NotInheritable Class IsReport
        Inherits BooleanTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        '''<inheritdoc/>
        Protected Overrides Function GetBooleanValue(ByVal ctx As Sydatra.Rules.Context) As Boolean?
            ' The context must be an EntityContext or the cast throws. EntityContext.IsReport is
            ' not declared Overridable and its getter returns True, so the term evaluates to True
            ' there.
            Return CType(ctx, EntityContext).IsReport
        End Function


        '''<summary>
        ''' Factory for IsReport
        '''</summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-report", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New IsReport(node)
            End Function

        End Class

    End Class

End Namespace
