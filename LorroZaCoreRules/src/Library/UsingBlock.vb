' Runs a block against another entity and manipulates extension data. UsingBlock finds its entity
' in one of three ways: from a positional term giving an entity id, from a "url" whose tags are
' replaced and parsed as an integer, or from "depth" relative to the current entity. ExtClear sets
' a column's value to Nothing, and ExtReset undoes pending changes to a column. ExtFlush writes
' pending changes for one extension, for the current DAL, or for the whole context. The three Ext
' actions take their id either fixed from the node or from an "id" term evaluated at run time.
Namespace Library

	Friend NotInheritable Class UsingBlock : Inherits ActionBase

		''' <summary>
		''' Only one way of finding the entity is set per instance. The positional term wins, then
		''' "url", then "depth".
		''' </summary>
		Private ReadOnly Target As Term
		Private ReadOnly Depth As Integer?
		Private ReadOnly CustomID As String
		Private ReadOnly URL As String

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count > 0 Then
				Target = node.SubTerms(0)
			ElseIf node.Contains("url") Then
				URL = node.GetString("url")
			Else
				' A numeric "depth" also fills Depth, which Execute checks first. For example, "2"
				' looks up by depth 2. A non-numeric value such as "abc" is used as a custom id
				' instead.
				Dim parsedDepth As Integer = 0
				CustomID = node.GetString("depth")
				If Integer.TryParse(CustomID, parsedDepth) Then
					Depth = parsedDepth
				End If
			End If
		End Sub

		Protected Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim ent As EntityBase = Nothing
			If Target IsNot Nothing Then
				' A term that evaluates to no value finds no entity, so the block is skipped.
				Dim id As Integer? = Target.GetInteger(etx)
				If id.HasValue Then
					ent = etx.GetEntity(id.Value)
				End If
			ElseIf Depth.HasValue Then
				ent = etx.GetEntity(etx.DAL.EntId, Depth.Value)
			ElseIf Not String.IsNullOrWhiteSpace(CustomID) Then
				ent = etx.GetEntity(etx.DAL.EntId, CustomID)
			Else
				Dim val As String = etx.ReplaceTag(Node, URL)
				If Not String.IsNullOrWhiteSpace(val) Then
					Dim id As Integer = 0
					' A blank replaced value skips the block. A non-blank value that is not an
					' integer is a rule error.
					If Not Integer.TryParse(val, id) Then
						Throw New RuleException(Node, "URL does not resolve to an integer: [{0}]", val)
					End If
					ent = etx.GetEntity(id)
				End If
			End If
			If ent Is Nothing Then
				Return Control.Continue
			End If
			' Runs the block with the found entity as target and row 0.
			Return etx.ExecuteUsing(Node, ent.Id, 0)
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("using", 0, 1, 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
				Return New UsingBlock(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class ExtClear : Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			' The "id" term is evaluated on each execution. Otherwise a fixed column id is taken
			' from the node once.
			IDTerm = node.GetTerm("id", False)
			If IDTerm Is Nothing Then
				ID = node.GetID(Of Extensions.ExtensionColumn)()
			End If
		End Sub

		Protected Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim col As Extensions.ExtensionColumn
			col = etx.LoadExtensionColumn(Node, ID, IDTerm)
			Dim dal As Extensions.ExtensionDAL = etx.GetDAL(Node, col)
			' When no DAL is found for the column, the action is silently skipped.
			If dal IsNot Nothing Then dal.SetObject(col, Nothing)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("ext-clear", 0, 2, 0, 0)
				RegisterStringTerm("id")
				RegisterStringTerm("depth")
				OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
				Return New ExtClear(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class ExtFlush : Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly Session As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id", False)
			If IDTerm Is Nothing Then
				ID = node.GetID(Nothing)
			End If
			Session = node.GetBoolean("all", False)
		End Sub

		Protected Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim extId As String = GetID(ctx)
			' With no id, "all" flushes the whole context. Without "all", only the current DAL is
			' flushed.
			If String.IsNullOrWhiteSpace(extId) Then
				If Session Then
					etx.Flush()
				Else
					etx.DAL.Flush()
				End If
			ElseIf extId.IndexOf(":"c) < 0 Then
				Dim ext As Extensions.Extension
				ext = etx.LoadExtension(Node, extId, True)
				etx.DAL.Flush(ext, False)
			Else
				Dim col As Extensions.ExtensionColumn
				col = etx.LoadExtensionColumn(Node, extId, Nothing)
				etx.DAL.Flush(col.Extension, False)
			End If
			Return Control.Continue
		End Function

		Protected Function GetID(ByVal ctx As Context) As String
			If IDTerm Is Nothing Then
				Return ID
			End If
			Return IDTerm.GetString(ctx)
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("ext-flush", 0, 1, 0, 0)
				RegisterStringTerm("id")
				OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
				Return New ExtFlush(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class ExtReset : Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id", False)
			If IDTerm Is Nothing Then
				ID = node.GetID(Of Extensions.ExtensionColumn)()
			End If
		End Sub

		Protected Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim col As Extensions.ExtensionColumn
			col = etx.LoadExtensionColumn(Node, ID, IDTerm)
			' Discards pending changes for this column on the current DAL.
			etx.DAL.UndoChanges(col)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("ext-reset", 0, 1, 0, 0)
				RegisterStringTerm("id")
				OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Sydatra.Rules.Internals.Action
				Return New ExtReset(node)
			End Function

		End Class

	End Class

End Namespace
