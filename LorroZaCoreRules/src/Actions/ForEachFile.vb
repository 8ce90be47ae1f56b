' Runs the child block once for each id returned by the named query ForEachFile.GetFileIDs, making
' each id the target in turn. The query is parameterised with the context entity id, the type and
' folder attributes, and the statuses File and System. The type and folder attributes are read
' literally at parse time.
Imports NHibernate
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Actions

	''' <summary>
	''' <para>Magic Name(s): </para>
	''' <list type="bullet">
	''' <item><description>for-each-file</description></item>
	''' </list>
	''' <para>Alt-Name(s):</para>
	''' <list type="bullet">
	'''	<item><description>type</description></item>
	'''	<item><description>folder</description></item>
	'''	<item><description>fold</description></item>
	''' </list>
	''' <para>Attribute(s):</para>
	''' <list type="bullet">
	'''		<item><term>type</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>folder</term><description><see cref="String">text</see> description</description></item>
	'''		<item><term>fold</term><description><see cref="String">text</see> description</description></item>
	'''	</list>
	''' </summary>
	Friend NotInheritable Class ForEachFile
		Inherits Internals.ActionBase

		Private Sub New(ByVal node As Internals.TreeNode)
			MyBase.New(node)

			' Either attribute may be absent and is then Nothing. It is still bound to the query,
			' whose definition decides how a null parameter filters.
			TypeID = node.GetString("type", Nothing)
			FolderID = node.GetString("folder", Nothing)
		End Sub

		Private ReadOnly TypeID As String
		Private ReadOnly FolderID As String


		Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			' The first child result other than NextSibling ends the loop and is returned through
			' ConsumeBreak.
			For Each rID As Integer In GetFileIDs(etx)
				Dim fc As Internals.Control = etx.ExecuteUsing(Node, rID, Nothing)
				If fc <> Internals.Control.NextSibling Then Return ConsumeBreak(fc)
			Next rID
			Return Internals.Control.NextSibling
		End Function


		Private Function GetFileIDs(ByVal etx As EntityContext) As IList(Of Integer)
			Dim q As IQuery = Sydatra.Data.CurrentSession.GetQuery("ForEachFile.GetFileIDs")
			q.SetInt32("id", etx.DAL.EntId)
			q.SetString("type", Me.TypeID)
			q.SetString("folder", Me.FolderID)
			q.SetParameterList("status", New EntityStatus() {EntityStatus.File, EntityStatus.System})
			' List fetches every id before the loop begins, so the child blocks run over a fixed
			' set of ids.
			Return q.List(Of Integer)()
		End Function


		Friend NotInheritable Class Factory
			Inherits Internals.ActionFactory

			Friend Sub New()
				MyBase.New("for-each-file", 0, 0, 1, Int32.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node As Internals.TreeNode) As Internals.Action
				Return New ForEachFile(node)
			End Function
		End Class

	End Class

End Namespace
