' Two looping actions that run their child block once per entity, each time making that entity the
' target through ExecuteUsing. ForEachDepth walks from the context entity up through its parents,
' optionally filtered by entity type custom ids. ForEachEntity takes entity ids from a saved query
' view, by default narrowed by the palette's DescendantsOnly filter keyed to the current entity.
' In both loops, the first child result other than NextSibling stops the loop, and that result is
' returned through ConsumeBreak.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>for-each-depth</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>types</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>types</term><description><see cref="String">text</see> description</description></item>
	'''	</list>
	''' </summary>
	Public Class ForEachDepth
		Inherits Internals.ActionBase

		''' <summary>
		''' A types term takes precedence, and the literal is then not read. A literal list is
		''' validated here, so an unknown type id fails when the rule is parsed. Ids are compared
		''' case-insensitively, so "Task,task" keeps one entry. An empty set leaves Types as
		''' Nothing, which means no type filter.
		''' </summary>
		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			TypesTerm = node.GetTerm("types", False)
			If TypesTerm IsNot Nothing Then Return

			If node.Contains("types") Then
				Dim text As String = node.GetString("types").Trim()
				Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
				For Each typeID As String In Splitter(text, {","c})
					If Not ElementWithCustomId(Of EntityType, Integer).Exists(typeID) Then
						Throw New RuleException(node, "Entity Type not found: {0}", typeID)
					End If
					[set].Add(typeID)
				Next typeID
				If [set].Count > 0 Then
					Me.Types = [set]
				End If
			End If
		End Sub

		Private ReadOnly Types As HashSet(Of String)
		Private ReadOnly TypesTerm As Internals.Term


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control

			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim [entity] As EntityBase = etx.GetEntity(Node, True)
			' The filter is resolved once before the walk and applies at every level.
			Dim typeSet As HashSet(Of String) = GetEntityTypes(ctx)
			While [entity] IsNot Nothing

				' An entity whose type is filtered out is skipped, but the walk still continues to
				' its parent.
				If typeSet Is Nothing OrElse typeSet.Contains([entity].Type.CustomId) Then
					Dim fc As Internals.Control = etx.ExecuteUsing(Node, [entity].Id, Nothing)
					If fc <> Internals.Control.NextSibling Then Return ConsumeBreak(fc)
				End If

				' The loop ends when GetParent returns Nothing. The starting entity is visited
				' first and the topmost ancestor last.
				[entity] = [entity].GetParent()

			End While

			Return Internals.Control.NextSibling
		End Function

		''' <summary>
		''' Unlike the literal path, unknown ids from the term are dropped silently. If none remain,
		''' Nothing is returned, and the walk treats that as no filter and visits every level.
		''' </summary>
		Private Function GetEntityTypes(ByVal ctx As Context) As HashSet(Of String)
			If TypesTerm Is Nothing Then Return Types
			Dim text As String = TypesTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(text) Then Return Nothing
			Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			For Each typeID As String In Splitter(text, {","c})
				If ElementWithCustomId(Of EntityType, Integer).Exists(typeID) Then
					[set].Add(typeID)
				End If
			Next typeID
			Return If([set].Count > 0, [set], Nothing)
		End Function


		Friend NotInheritable Class Factory
			Inherits Internals.ActionFactory

			Friend Sub New()
				MyBase.New("for-each-depth", 0, 1, 1, Int32.MaxValue)

				RegisterStringTerm("types")
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New ForEachDepth(node)
			End Function
		End Class

	End Class


	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>for-each-entity</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>type</description></item>
	'''	<item><description>types</description></item>
	'''	<item><description>active</description></item>
	'''	<item><description>view</description></item>
	'''	<item><description>max</description></item>
	'''	<item><description>global</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>type</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>types</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>active</term><description><see cref="Boolean">boolean</see> description</description></item>
	'''		<item><term>view</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>max</term><description><see cref="Integer">integer</see> description</description></item>
	'''		<item><term>global</term><description><see cref="Boolean">boolean</see> description</description></item>
	'''	</list>
	''' </summary>
	Partial Friend NotInheritable Class ForEachEntity
		Inherits Internals.ActionBase


		''' <summary>
		''' A view attribute selects the query mode and reads max, clamped so that a negative value
		''' becomes 0. Otherwise the type list comes from types, or from type when types is absent.
		''' </summary>
		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			Me.IsActive = node.GetBoolean("active", False)
			Me.IsGlobal = node.GetBoolean("global", False)
			If node.Contains("view") Then
				Me.ViewID = node.GetString("view")
				Me.MaxRows = Math.Max(0, node.GetInteger("max", 0))
			ElseIf node.Contains("types") Then
				Me.EntTypes = node.GetString("types")
			Else
				Me.EntTypes = node.GetString("type", Nothing)
			End If
		End Sub

		Private ReadOnly EntTypes As String
		Private ReadOnly IsActive As Boolean
		Private ReadOnly IsGlobal As Boolean
		Private ReadOnly MaxRows As Integer
		Private ReadOnly ViewID As String


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			For Each rID As Integer In GetEntityIDs(etx)
				Dim fc As Internals.Control = etx.ExecuteUsing(Node, rID, Nothing)
				If fc <> Internals.Control.NextSibling Then Return ConsumeBreak(fc)
			Next rID
			Return Internals.Control.NextSibling
		End Function


		''' <summary>
		''' Runs the view query with the configured row limit and reads each row's value at the
		''' ObjectId position into a list. The list is returned only after every result row has been
		''' read.
		''' </summary>
		Private Function QueryEntityIDs(ByVal etx As EntityContext) As IEnumerable(Of Integer)
			Dim q As Queries.Query = CreateQuery(etx)
			Dim index As Integer = GetObjectIndex(q)

			Dim rows As New List(Of Integer)
			Dim result As Queries.QueryResult = q.Execute(0, Me.MaxRows)
			For Each row As Object() In result.Rows
				rows.Add(CInt(row(index)))
			Next row
			Return rows
		End Function

		Private Function CreateQuery(ByVal etx As EntityContext) As Queries.Query

			Dim view As Queries.View = ElementWithCustomId(Of Queries.View, Integer).Load(Me.ViewID)
			If view Is Nothing Then
				Throw New RuleException(Node, "View not found: {0}", Me.ViewID)
			End If

			Dim pal As Queries.QueryPalette = view.LoadPalette()
			Dim q As Queries.Query = view.CreateQuery(pal, True, True)

			' Unless global is set, the query is restricted by the palette's DescendantsOnly
			' filter, with entityId set to the context entity's id. A palette without that filter
			' is a rule error rather than an unfiltered query.
			If Not Me.IsGlobal Then
				Const filterName As String = "DescendantsOnly"
				Dim filterFactory As Queries.ContextFilterFactory = q.Palette.Filter(filterName)
				If filterFactory Is Nothing Then
					Throw New RuleException(Node, "Context Filter not found: {0}", {filterName})
				End If
				q.Filters.Add(filterFactory.CreateFilter("entityId", etx.DAL.EntId))
			End If

			Return q
		End Function



		''' <summary>
		''' Rows are read by position, so the view's columns must include ObjectId. If it is absent,
		''' the error is reported at this node.
		''' </summary>
		Private Function GetObjectIndex(ByVal q As Queries.Query) As Integer
			Dim index As Integer = q.Columns.IndexOf("ObjectId")
			If index < 0 Then
				Throw New RuleException(Me.Node, "Key column '{0}' not found!", {"ObjectId"})
			End If
			Return index
		End Function


		Friend NotInheritable Class Factory
			Inherits Internals.ActionFactory

			Friend Sub New()
				MyBase.New("for-each-entity", 0, 0, 1, Int32.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New ForEachEntity(node)
			End Function
		End Class

	End Class

End Namespace
