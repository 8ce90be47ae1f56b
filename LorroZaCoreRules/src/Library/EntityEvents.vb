' Rule term that returns, as a JSON string, the events recorded for the entity chosen by the rule
' node. The events can be filtered by category and by a minimum and maximum date. Each filter is
' either a fixed value read once in the constructor or a sub-term evaluated against the context on
' every call. The three Get helpers pick whichever form was set and pass the results, with the
' entity id, to EntityEvent.QueryJSON.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Events
Imports LorroZa.Core.Rules.Internals

Namespace Library

    Friend NotInheritable Class EntityEvents
        Inherits StringTerm

        ''' <summary>
        ''' Each filter has a literal field and a term field, and the constructor sets at most one
        ''' of each pair. When neither is set, the matching helper returns Nothing.
        ''' </summary>
        Private ReadOnly Category As String
        Private ReadOnly CategoryTerm As Term
        Private ReadOnly MinDate As Date?
        Private ReadOnly MinDateTerm As Term
        Private ReadOnly MaxDate As Date?
        Private ReadOnly MaxDateTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.CategoryTerm = node.GetTerm("category", False)
            Me.MinDateTerm = node.GetTerm("min-date", False)
            Me.MaxDateTerm = node.GetTerm("max-date", False)
            ' A literal is read only when no sub-term exists for that key, so a sub-term takes
            ' precedence over a fixed value with the same name.
            If Me.CategoryTerm Is Nothing AndAlso node.Contains("category") Then Me.Category = node.GetString("category")
            If Me.MinDateTerm Is Nothing AndAlso node.Contains("min-date") Then Me.MinDate = node.GetDate("min-date", Nothing)
            If Me.MaxDateTerm Is Nothing AndAlso node.Contains("max-date") Then Me.MaxDate = node.GetDate("max-date", Nothing)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            ' No entity yields Nothing without running the query.
            If entity Is Nothing Then Return Nothing

            Dim categoryValue = Sydatra.Core.Extensions.StringExtensions.TrimOrNull(Me.GetCategory(ctx))
            Dim fromDate = Me.GetMinDate(ctx)
            Dim toDate = Me.GetMaxDate(ctx)

            Return EntityEvent.QueryJSON(entity.Id, categoryValue, fromDate, toDate)
        End Function

        Private Function GetCategory(ctx As Context) As String
            If Me.CategoryTerm Is Nothing Then
                Return Me.Category
            Else
                Return Me.CategoryTerm.GetString(ctx)
            End If
        End Function

        Private Function GetMinDate(ctx As Context) As Date?
            If Me.MinDateTerm Is Nothing Then
                Return Me.MinDate
            Else
                Return Me.MinDateTerm.GetDate(ctx)
            End If
        End Function

        Private Function GetMaxDate(ctx As Context) As Date?
            If Me.MaxDateTerm Is Nothing Then
                Return Me.MaxDate
            Else
                Return Me.MaxDateTerm.GetDate(ctx)
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Besides depth, this registers the three filter keys that the constructor reads.
                ' The two dates are registered as local terms with no default.
                MyBase.New("ent-events", 0, 4)
                RegisterStringTerm("depth")
                RegisterStringTerm("category")
                RegisterLocalTerm("min-date", Nothing)
                RegisterLocalTerm("max-date", Nothing)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityEvents(node)
            End Function

        End Class

    End Class

End Namespace
