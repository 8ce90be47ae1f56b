' Deletes one row of a list data extension while rules run. The factory registers the "delete-row"
' keyword. Execute removes the row addressed by the DAL's current entity and row ids, from the
' list extension that an enclosing RowAction such as for-each-row has made active.
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Removes the current entity from the current identity list.</summary>
    ''' <remarks>This action only works when used within a 'for-each-row' block.</remarks>
    Friend NotInheritable Class DeleteRow
        Inherits ActionBase

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("delete-row", 0, 0, 0, 0)
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New DeleteRow(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim lex As Extension = etx.GetListExtension()
            ' When no enclosing row action has set a list extension, this raises a rule error
            ' instead of deleting anything.
            If lex Is Nothing Then Throw New Sydatra.Rules.RuleException(Me.Node, "List Data Extension not active.")
            ExtensionDAO.Delete(lex, etx.DAL.EntId, etx.DAL.RowId)
            Return Control.Ok
        End Function

#End Region

    End Class

End Namespace
