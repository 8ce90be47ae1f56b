' Clears tags from the context entity, passing an optional pattern through to the entity's
' ClearTags. The pattern is literal text read once when the rule is parsed. The Factory registers
' no terms, so the pattern cannot vary per run.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>ent-tag-clear</description></item>
	''' <item><description>ent-clear-tags</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>like</description></item>
	'''	<item><description>pattern</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>like</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>pattern</term><description><see cref="String">text</see> description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class EntityClearTags
		Inherits Internals.ActionBase

		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			' "like" wins when both attributes are present. With neither, Pattern stays Nothing
			' and ClearTags receives Nothing.
			If node.Contains("like") Then
				Me.Pattern = node.GetString("like")
			ElseIf node.Contains("pattern") Then
				Me.Pattern = node.GetString("pattern")
			End If
		End Sub

		Private Pattern As String


		Protected Overrides Function Execute(ctx As Context) As Internals.Control

			Dim [entity] As EntityBase = DirectCast(ctx, EntityContext).GetEntity(Node, True)
			If [entity] IsNot Nothing Then
				[entity].ClearTags(Pattern)
			End If

			' Returns NextSibling even when no entity is in context, so a missing entity makes the
			' action do nothing.
			Return Internals.Control.NextSibling
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New(New String() {"ent-tag-clear", "ent-clear-tags"}, 0, 0, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New EntityClearTags(node)
			End Function
		End Class

	End Class

End Namespace
