' Adds one or more existing tags to the context entity and fails the rule when a tag name is
' unknown. A node without sub-terms names its single tag directly, and that name is read once at
' parse time. Otherwise each sub-term is evaluated on every run.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Tags

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>ent-tag-add</description></item>
	''' <item><description>ent-add-tag</description></item>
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
	Friend NotInheritable Class EntityAddTag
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
				If Me.TagName IsNot Nothing Then
					' Existence is checked before AddTag, so an unknown name raises a
					' RuleException located at this node before AddTag is called.
					If Not Tag.Exists(Me.TagName) Then
						Throw New RuleException(Node, "Tag not found: {0}", Me.TagName)
					End If
					[entity].AddTag(Me.TagName)
				Else
					' Blank results are skipped. An unknown name throws at its own sub-term, and
					' by then the tags from earlier sub-terms have already been passed to AddTag.
					For Each subTerm As Term In Node.SubTerms
						Dim name As String = subTerm.GetString(ctx)
						If Not String.IsNullOrWhiteSpace(name) Then
							If Not Tag.Exists(name) Then
								Throw New RuleException(subTerm.Node, "Tag not found: {0}", name)
							End If
							[entity].AddTag(name)
						End If
					Next subTerm
				End If
			End If

			Return Internals.Control.NextSibling
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New(New String() {"ent-tag-add", "ent-add-tag"}, 0, Int32.MaxValue, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New EntityAddTag(node)
			End Function
		End Class

	End Class

End Namespace
