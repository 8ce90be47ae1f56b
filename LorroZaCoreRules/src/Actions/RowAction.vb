' Base for row blocks that work on a list data extension. The extension id comes at parse time
' from the "ext" attribute or the node id, and its existence is checked then. Execute makes that
' extension the context's list extension while the subclass's Exec runs, then restores the
' previous one.
Imports Sydatra
Imports Sydatra.Data.Entities
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    Friend MustInherit Class RowAction
        Inherits ActionBase

#Region " Public Methods "

        Private ReadOnly ExtID As String

        Protected MustOverride Function Exec(ByVal etx As EntityContext, ByVal lex As Extension) As Control

        Protected Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.ExtID = GetID(node)
        End Sub

        Protected NotOverridable Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim aex As Extension = etx.LoadExtension(Me.Node, Me.ExtID, False)
            If Not aex.IsList Then Throw New Sydatra.Rules.RuleException(Me.Node, "'{0}' is not a List Data Extension.", Me.ExtID)
            ' The previous list extension is saved and restored in Finally. Nested row blocks and
            ' delete-row therefore see the innermost list, and the outer list comes back even if
            ' Exec throws.
            Dim cex As Extension = etx.GetListExtension()
            etx.SetListExtension(aex)
            Try
                Return Me.Exec(etx, aex)
            Finally
                etx.SetListExtension(cex)
            End Try
        End Function

        Private Shared Function GetID(ByVal node As TreeNode) As String
            Dim id As String = Nothing
            If node.Contains("ext") Then
                id = node.GetString("ext")
            Else
                id = node.GetID()
            End If
            If Not ElementWithCustomId(Of Extension, Integer).Exists(id) Then Throw New Sydatra.Rules.RuleException(node, "Extension '{0}' not found.", id)
            Return id
        End Function

#End Region

    End Class

End Namespace
