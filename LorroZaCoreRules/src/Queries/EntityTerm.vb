' Holds the parsed settings of an entity(...) rule term: the sort direction, the ancestor depth
' and the requested field. The entity filters and queries read these to pick SQL columns.
' Instances come only from the nested Factory.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Queries
	Friend NotInheritable Class EntityTerm
		Inherits StringTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			' A missing direction counts as ascending.
			Me._Ascending = node.GetEnum(Of Direction)("direction", Direction.Ascending) = Direction.Ascending
			' Negative depths are clamped, so depth -2 becomes 0.
			Me._Depth = Math.Max(0, node.GetInteger("depth", 0))
			Me._GetID = node.GetString("get")
		End Sub

		Friend ReadOnly Property Ascending As Boolean
		Friend ReadOnly Property Depth As Integer

		Friend ReadOnly Property GetID As String
			Get
				Return _GetID
			End Get
		End Property
		Private _GetID As String

		''' <summary>
		''' StringTerms are not supported in this template type.
		''' </summary>
		Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
			' Evaluating the term as a string always fails.
			Throw New RuleException(Me.Node, "({0}) is not supported in this context.", Me.Keyword)
		End Function

		#Region "Factory"
		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Shared ReadOnly Property Instance As New Factory

			Friend Sub New()
				MyBase.New("entity", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New EntityTerm(node)
			End Function
		End Class
		#End Region

	End Class
End Namespace
