' Holds the parsed settings of a file(...) rule term: the sort direction and the requested file
' field, which FileFilter reads to pick a column. Unlike EntityTerm, it carries no depth.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Queries
	Friend NotInheritable Class FileTerm
		Inherits StringTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			' A missing direction counts as ascending.
			Me._Ascending = node.GetEnum(Of Direction)("direction", Direction.Ascending) = Direction.Ascending
			Me._GetID = node.GetString("get")
		End Sub

		Friend ReadOnly Property Ascending As Boolean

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
				MyBase.New("file", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				' The constructor is private, so terms are built only through this factory.
				Return New FileTerm(node)
			End Function
		End Class
		#End Region

	End Class
End Namespace
