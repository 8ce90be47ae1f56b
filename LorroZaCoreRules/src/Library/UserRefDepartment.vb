' String rule term that reads a user reference stored in a user column and returns that user's
' department. The column comes from a fixed id resolved at construction or from an "id" sub-term.
' The entity context loads the column and finds its data accessor. The stored value, current or
' old, is then treated as a user id.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security
Imports LorroZa.Core

Namespace Library

    ''' <summary>
    ''' Returns the user Department from a user column
    ''' </summary>
    Friend NotInheritable Class UserRefDepartment
		Inherits StringTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly OldValue As Boolean

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			Me.IDTerm = node.GetTerm("id", False)
			If Me.IDTerm Is Nothing Then Me.ID = node.GetID(Of UserColumn)
			Me.OldValue = node.UseOldValue
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim appCtx = DirectCast(ctx, EntityContext)
            Dim col = appCtx.LoadUserColumn(MyBase.Node, Me.ID, Me.IDTerm)
            Dim dal = appCtx.GetDAL(MyBase.Node, col)
            ' Any step may come back empty: no accessor, no stored value or no matching user each
            ' give Nothing instead of an error.
            If dal Is Nothing Then Return Nothing

            Dim refid = dal.GetObject(col, Me.OldValue)
            If refid Is Nothing Then Return Nothing

            ' The stored value is converted with CInt, so it must be numeric.
            Dim usr = User.Load(CInt(refid))
            If usr Is Nothing Then Return Nothing

            Return usr.Department
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("ext-user-department", {"ext-user-dept"}, 0, 2)
				RegisterStringTerm("id")
				RegisterStringTerm("depth")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New UserRefDepartment(node)
            End Function

        End Class

	End Class

End Namespace
