Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Queries

	''' <summary>
	''' Checks, when a rule is built, that a [Where] filter uses only terms that ForEachFilter can
	''' turn into SQL. Subclasses add the keywords that their filter adds.
	''' </summary>
	Friend Class ForEachValidator

		''' <summary>
		''' Terms whose value is taken as a whole: their sub-terms are not SQL.
		''' </summary>
		Private Shared ReadOnly Values As New HashSet(Of String) From {
			"false", "true", "date", "decimal", "int", "long", "string", "var", "now", "today"}

		Protected ReadOnly Keywords As New HashSet(Of String) From {
			"and", "or", "not", "eq", "neq", "ge", "gt", "le", "lt", "is-null", "not-null", "has-value",
			"month", "quarter", "year", "diff-days", "contains", "ends-with", "starts-with", "column"}

		Friend Sub New()
			Keywords.UnionWith(Values)
		End Sub

		''' <summary>
		''' Validates the sub-terms of the [Where] term.
		''' </summary>
		Friend Sub Validate(target As Term)
			For Each t In target.Node.SubTerms
				If Not Keywords.Contains(t.Keyword) Then
					Throw New RuleException(t.Node, My.Resources.Resources.QUERY_WHERE_NOT_SUPPORTED, t.Keyword)
				End If
				If Not Values.Contains(t.Keyword) Then Validate(t)
			Next
		End Sub

	End Class

End Namespace
