' Records an event against the entity in the rule context, built from a category, an action and a
' message. Each of the three values is either a term evaluated on every run or literal text read
' once when the rule tree is parsed. The constructor picks one form per value, and the three
' getters apply the same choice at run time. The nested Factory registers the three names as
' string terms. Because the constructor is private, the Factory is the only way to build the
' action.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Events

Namespace Actions


	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>ent-event-add</description></item>
	''' <item><description>ent-add-event</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>category</description></item>
	'''	<item><description>cat</description></item>
	'''	<item><description>action</description></item>
	'''	<item><description>act</description></item>
	'''	<item><description>message</description></item>
	'''	<item><description>msg</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>category</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>cat</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>action</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>act</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>message</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>msg</term><description><see cref="String">text</see> description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class EntityAddEvent
		Inherits Internals.ActionBase

		''' <summary>
		''' Terms are looked up first, and a literal is read only when no term exists for that name.
		''' So at most one field of each pair is set and the other stays Nothing. Category falls
		''' back to "Entity" when no category term is present.
		''' </summary>
		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			CategoryTerm = node.GetTerm("category", False)
			ActionTerm = node.GetTerm("action", False)
			MessageTerm = node.GetTerm("message", False)

			If CategoryTerm Is Nothing Then
				Category = node.GetString("category", "Entity")
			End If

			If ActionTerm Is Nothing Then
				[Action] = node.GetString("action")
			End If

			If MessageTerm Is Nothing Then
				Message = node.GetString("message")
			End If
		End Sub


		Private ReadOnly Action As String
		Private ReadOnly ActionTerm As Internals.Term
		Private ReadOnly Category As String
		Private ReadOnly CategoryTerm As Internals.Term
		Private ReadOnly Message As String
		Private ReadOnly MessageTerm As Internals.Term


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control

			Dim [entity] As EntityBase = DirectCast(ctx, EntityContext).GetEntity(Node, True)
			If [entity] IsNot Nothing Then
				Dim cat As String = GetCategory(ctx).TrimOrNull()
				Dim act As String = GetAction(ctx).TrimOrNull()
				Dim msg As String = GetMessage(ctx).TrimOrNull()
				' All three values must be present after TrimOrNull. If any comes back Nothing,
				' the event is skipped without raising a rule error.
				If cat IsNot Nothing AndAlso act IsNot Nothing AndAlso msg IsNot Nothing Then
					EntityEvent.Create([entity].Id, cat, act, msg)
				End If
			End If

			' Control passes to the next sibling whether or not an event was written, and also
			' when no entity is in context.
			Return Internals.Control.NextSibling
		End Function


		''' <summary>
		''' All three getters follow the same pattern. A term is re-evaluated against the given
		''' context on every call, so one parsed rule can yield different text per entity.
		''' </summary>
		Private Function GetAction(ByVal ctx As Context) As String
			If ActionTerm Is Nothing Then Return [Action]
			Return ActionTerm.GetString(ctx)
		End Function

		Private Function GetCategory(ByVal ctx As Context) As String
			If CategoryTerm Is Nothing Then Return Category
			Return CategoryTerm.GetString(ctx)
		End Function

		Private Function GetMessage(ByVal ctx As Context) As String
			If MessageTerm Is Nothing Then Return Message
			Return MessageTerm.GetString(ctx)
		End Function


		Friend NotInheritable Class Factory
			Inherits Internals.ActionFactory

			Friend Sub New()
				MyBase.New(New String() {"ent-event-add", "ent-add-event"}, 0, 3, 0, 0)

				RegisterStringTerm("category")
				RegisterStringTerm("action")
				RegisterStringTerm("message")
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New EntityAddEvent(node)
			End Function
		End Class

	End Class

End Namespace
