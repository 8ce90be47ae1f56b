' Runs its child block once for each row id that ExtensionDAO lists for the current entity, in the
' list extension that RowAction has activated. Each pass goes through ExecuteUsing, with the
' current entity id and that row id as target.
Imports System.Collections.Generic
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    '''<summary>Executes a block of commands, once for each row in the currently active identity list.</summary>
    ''' <remarks>This action is now DEPRECATED. Use 'for' instead.</remarks>
    Friend NotInheritable Class ForEachRow
        Inherits RowAction

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("for-each-row", 0, 0, 1, Integer.MaxValue)
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New ForEachRow(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Exec(ByVal etx As EntityContext, ByVal lex As Extension) As Control
            For Each rowid As Integer In ExtensionDAO.ListRowIDs(lex, etx.DAL.EntId)
                Dim ctrl As Control = etx.ExecuteUsing(Me.Node, etx.DAL.EntId, rowid)
                ' The first control other than Ok ends the loop, so later rows are not visited;
                ' that control is passed through ActionBase.ConsumeBreak and its result returned.
                If ctrl <> Control.Ok Then Return ActionBase.ConsumeBreak(ctrl)
            Next
            Return Control.Ok
        End Function

#End Region

    End Class

End Namespace
