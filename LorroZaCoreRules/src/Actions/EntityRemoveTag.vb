' Removes one or more tags from the context entity. A node without sub-terms names a single tag
' read at parse time. Otherwise every sub-term is evaluated per run, and each non-blank result is
' removed.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>ent-tag-remove</description></item>
	''' <item><description>ent-remove-tag</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>tag</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>tag</term><description><see cref="String">text</see> description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class EntityRemoveTag
		Inherits Internals.ActionBase

		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count = 0 Then
				Me.TagName = node.GetName()
			End If
		End Sub

		Private ReadOnly TagName As String


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control

			Dim [entity] As EntityBase = DirectCast(ctx, EntityContext).GetEntity(Node, True)
			If [entity] IsNot Nothing Then
				' Unlike the add action, no existence check is made before RemoveTag, so an
				' unknown name raises no rule error here.
				If TagName IsNot Nothing Then
					[entity].RemoveTag(TagName)
				Else
					For Each subTerm As Term In Node.SubTerms
						Dim name As String = subTerm.GetString(ctx)
						' Blank or whitespace results are skipped, so a sub-term that yields
						' nothing simply drops out of the list.
						If Not String.IsNullOrWhiteSpace(name) Then
							[entity].RemoveTag(name)
						End If
					Next subTerm
				End If
			End If

			' Control moves on to the next sibling even when there is no entity in context.
			Return Internals.Control.NextSibling
		End Function


		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New(New String() {"ent-tag-remove", "ent-remove-tag"}, 0, Int32.MaxValue, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New EntityRemoveTag(node)
			End Function
		End Class

	End Class

End Namespace
