' Clears one extension column's value in the entity context's pending data, without saving it. The
' column id is read from the node at parse time unless an "id" term is given; in that case the
' term is evaluated on each run. Execute sets the column's value to Nothing through the DAL for
' that column.
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Resets and clears values in single data extension. Does not save any changes.</summary>
    Friend NotInheritable Class ExtClear
        Inherits ActionBase

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("ext-clear", 0, 1, 0, 0)
                RegisterStringTerm("id")
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New ExtClear(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            ' When the term exists, ID stays Nothing; both fields are handed on to
            ' LoadExtensionColumn at run time.
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID(Of ExtensionColumn)()
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim col As ExtensionColumn = etx.LoadExtensionColumn(Me.Node, Me.ID, Me.IDTerm)
            Dim dal As ExtensionDAL = etx.GetDAL(Me.Node, col)
            ' If GetDAL returns no DAL for the column, nothing is cleared and the action still
            ' returns Ok.
            If dal IsNot Nothing Then dal.SetObject(col, Nothing)
            Return Control.Ok
        End Function

#End Region

    End Class

End Namespace
