Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Executes a block of commands that create a new row of values in the currently active identity list.</summary>
    ''' <remarks>This action is now DEPRECATED. Use 'for' instead.</remarks>
    Friend NotInheritable Class NewRow
        Inherits RowAction

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("new-row", 0, 0, 1, Integer.MaxValue)
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New NewRow(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Exec(ByVal etx As EntityContext, ByVal lex As Extension) As Control
            ' The block runs with the current entity and row 0 as its target, so it fills in the
            ' new row.
            etx.PushTarget(etx.DAL.EntId, 0)
            Try
                Return CType(etx, Sydatra.Rules.Context).ExecuteBlock(Me.Node)
            Finally
                ' Flush and PopTarget are in Finally, so values set before an exception are still
                ' saved and the target stack stays balanced.
                etx.DAL.Flush(lex, True)
                etx.PopTarget()
            End Try
        End Function

#End Region

    End Class

End Namespace
