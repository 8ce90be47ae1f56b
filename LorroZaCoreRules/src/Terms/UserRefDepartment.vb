' Returns the department of a user referenced by a user column of the current entity. The column
' is resolved first, then its value is read through the context's data-access object, and that
' value is loaded as a user ID. Nothing comes back when there is no data-access object, no stored
' value or no user with that ID.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Terms

	Friend NotInheritable Class UserRefDepartment
		Inherits StringTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly OldValue As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			' An id term, when given, replaces the literal column ID read through GetID(Of
			' UserColumn).
			Me.IDTerm = node.GetTerm("id", False)

			If Me.IDTerm Is Nothing Then
				Me.ID = node.GetID(Of UserColumn)()
			End If

			Me.OldValue = node.UseOldValue()
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entCtx = DirectCast(ctx, EntityContext)
			Dim column = entCtx.LoadUserColumn(Me.Node, Me.ID, Me.IDTerm)
			Dim dal = entCtx.GetDAL(Me.Node, column)

			If dal Is Nothing Then Return Nothing

			' OldValue selects the stored value from before the current change. The value must
			' convert to an Integer through CInt.
			Dim userID = dal.GetObject(column, Me.OldValue)

			If userID Is Nothing Then Return Nothing

			Dim refUser = User.Load(CInt(userID))

			If refUser Is Nothing Then Return Nothing

			Return refUser.Department
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"ext-user-department", "ext-user-dept"}, 0, 1)

				Me.RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New UserRefDepartment(node)
			End Function
		End Class


	End Class

End Namespace
