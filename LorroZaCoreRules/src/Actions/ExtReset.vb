' Discards pending changes to one extension column by calling UndoChanges on the context DAL. The
' column id is read from the node at parse time; when an "id" term is present, that term is
' evaluated on each run inside LoadExtensionColumn.
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Resets all modified values in an extension column. Values are reset to their database values.</summary>
    Friend NotInheritable Class ExtReset
        Inherits ActionBase

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("ext-reset", 0, 1, 0, 0)
                RegisterStringTerm("id")
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New ExtReset(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID(Of ExtensionColumn)()
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim col As ExtensionColumn = etx.LoadExtensionColumn(Me.Node, Me.ID, Me.IDTerm)
            ' Unlike ext-clear, this calls etx.DAL directly instead of asking GetDAL for the
            ' column's DAL, so there is no skip when a DAL is missing.
            etx.DAL.UndoChanges(col)
            Return Control.Ok
        End Function

#End Region

    End Class

End Namespace
