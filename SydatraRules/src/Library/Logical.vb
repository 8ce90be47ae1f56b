' Boolean connectives for rule trees: AND, NOT and OR evaluate their node's sub-terms as booleans.
' Each has a nested Factory that builds the term from a TreeNode under the keyword it passes to
' TermFactory. AND and OR always return True or False, while NOT passes Nothing through.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class LogicalAND
		Inherits BooleanTerm

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Stops at the first sub-term that is False or Nothing, so later sub-terms are not
		''' evaluated, and Nothing counts as false. Example: and(true, null, x) returns False
		''' without reading x.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			For Each subTerm In Me.Node.SubTerms
				Dim x = subTerm.GetBoolean(ctx)

				If x Is Nothing OrElse x.Value = False Then
					Return False
				End If
			Next

			Return True
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("and", 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New LogicalAND(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class LogicalNOT
		Inherits BooleanTerm

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Only the first sub-term is read. An unknown input stays unknown instead of turning into
		''' True.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			Dim x = Me.Node.SubTerms(0).GetBoolean(ctx)

			If x Is Nothing Then
				Return Nothing
			Else
				Return Not (x.Value)
			End If

		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("not", 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New LogicalNOT(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class LogicalOR
		Inherits BooleanTerm

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Stops at the first True, and Nothing is treated as not true. So or(null, false) gives
		''' False rather than Nothing, and or(false, true, x) never reads x.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			For Each subTerm In Me.Node.SubTerms
				Dim x = subTerm.GetBoolean(ctx)

				If x IsNot Nothing AndAlso x.Value = True Then
					Return True
				End If
			Next

			Return False
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("or", 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New LogicalOR(node)
			End Function

		End Class

	End Class

End Namespace
