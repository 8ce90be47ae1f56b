' Looks up the events recorded for the current entity and returns them as the string produced by
' EntityEvent.QueryJSON. The filters are category, earliest date and latest date. Each filter is
' either a term evaluated on every call or a literal read from the node once, at construction. A
' filter that is neither yields Nothing, which is passed on to the query as is. The nested Factory
' registers the ent-events name and the three filter parameters.
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Events

Namespace Terms

	Friend NotInheritable Class EntityEvents
		Inherits StringTerm

		''' <summary>
		''' Each filter is held as a pair. The constructor sets the literal only when no term was
		''' given, so at most one field of each pair is filled, and the Get helpers prefer the term.
		''' </summary>
		Private ReadOnly Category As String
		Private ReadOnly CategoryTerm As Term
		Private ReadOnly MinDate As Date?
		Private ReadOnly MinDateTerm As Term
		Private ReadOnly MaxDate As Date?
		Private ReadOnly MaxDateTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.CategoryTerm = node.GetTerm("category", False)
			Me.MinDateTerm = node.GetTerm("min-date", False)
			Me.MaxDateTerm = node.GetTerm("max-date", False)

			If Me.CategoryTerm Is Nothing AndAlso node.Contains("category") Then
				Me.Category = node.GetString("category")
			End If

			If Me.MinDateTerm Is Nothing AndAlso node.Contains("min-date") Then
				Me.MinDate = node.GetDate("min-date", Nothing)
			End If

			If Me.MaxDateTerm Is Nothing AndAlso node.Contains("max-date") Then
				Me.MaxDate = node.GetDate("max-date", Nothing)
			End If
		End Sub

		''' <summary>
		''' When there is no entity, Nothing is returned before any filter is evaluated. Otherwise
		''' the three filters are resolved in this context and passed with the entity's Id to the
		''' query. The category first goes through TrimOrNull.
		''' </summary>
		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Dim eventCategory = Me.GetCategory(ctx).TrimOrNull()
			Dim fromDate = Me.GetMinDate(ctx)
			Dim toDate = Me.GetMaxDate(ctx)

			Return EntityEvent.QueryJSON(entity.Id, eventCategory, fromDate, toDate)
		End Function

		Private Function GetCategory(ByVal ctx As Context) As String

			If Me.CategoryTerm Is Nothing Then Return Me.Category

			Return Me.CategoryTerm.GetString(ctx)
		End Function

		Private Function GetMinDate(ByVal ctx As Context) As Date?

			If Me.MinDateTerm Is Nothing Then Return Me.MinDate

			Return Me.MinDateTerm.GetDate(ctx)
		End Function

		Private Function GetMaxDate(ByVal ctx As Context) As Date?

			If Me.MaxDateTerm Is Nothing Then Return Me.MaxDate

			Return Me.MaxDateTerm.GetDate(ctx)
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-events", 0, 3)

				Me.RegisterStringTerm("category")
				Me.RegisterLocalTerm("min-date", Nothing)
				Me.RegisterLocalTerm("max-date", Nothing)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New EntityEvents(node)
			End Function
		End Class

	End Class

End Namespace
