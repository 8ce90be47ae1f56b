' Assigns a process stage and status to the context's target entity. For each of stage and status,
' the constructor takes either a fixed "stage" or "status" attribute, checked to exist at build
' time, or the next positional sub-term, which is evaluated at run time. At execution both are
' loaded and must belong to the same process. An entity with no process is assigned one. An entity
' that already has a process changes only when "force" is set, and only to a stage and status
' within that process.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Change the process for an enitity rule.
	''' </summary>
	Friend NotInheritable Class SetProcess : Inherits ActionBase

		Private ReadOnly Force As Boolean
		Private ReadOnly StageID As String
		Private ReadOnly StageTerm As Term
		Private ReadOnly StatusID As String
		Private ReadOnly StatusTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Force = node.GetBoolean("force", False)

			Dim ndx As Integer = 0
			' The attribute is used when it is present or when no positional sub-term remains. For
			' example, with one sub-term and no attributes, stage takes sub-term 0, and status
			' falls back to the attribute because the count 1 is not greater than ndx 1.
			If node.Contains("stage") OrElse node.SubTerms.Count <= ndx Then
				StageID = node.GetString("stage")
				If Not Processes.ProcessNode.Exists(StageID) Then
					Throw New RuleException(node, "Stage not found: {0}", StageID)
				End If
			Else
				StageTerm = node.SubTerms(ndx)
				ndx += 1
			End If

			If node.Contains("status") OrElse node.SubTerms.Count <= ndx Then
				StatusID = node.GetString("status")
				If Not Processes.ProcessStatus.Exists(StatusID) Then
					Throw New RuleException(node, "Status not found: {0}", StatusID)
				End If
			Else
				StatusTerm = node.SubTerms(ndx)
				ndx += 1
			End If

		End Sub

		Protected Overrides Function Execute(ByVal ctx As Global.Sydatra.Rules.Context) As Control
			' When the context has no target entity, the action does nothing and continues.
			Dim ent As EntityBase = DirectCast(ctx, EntityContext).GetTargetEntity(0)
			If ent IsNot Nothing Then
				OnExecute(ctx, ent)
			End If
			Return Control.Continue
		End Function

		Private Sub OnExecute(ByVal ctx As Global.Sydatra.Rules.Context, ByVal ent As EntityBase)
			Dim stage As Processes.ProcessStage
			stage = GetStage(ctx)
			' A blank stage or status id skips the whole change without error. An id that does not
			' resolve throws instead.
			If stage Is Nothing Then Exit Sub

			Dim status As Processes.ProcessStatus
			status = GetStatus(ctx)
			If status Is Nothing Then Exit Sub

			If status.Process.Id <> stage.Process.Id Then
				Throw New RuleException(Node, "Stage and status must be from the same process.")
			End If

			' When the entity already has a process and "force" is not set, nothing changes.
			If ent.Process Is Nothing Then
				ent.AssignProcess(stage, status)

			ElseIf Force Then
				If stage.Process.Id <> ent.Process.Process.Id Then
					Throw New RuleException(Node, "Stage must be within the currently assigned process.")
				End If
				If status.Process.Id <> ent.Process.Process.Id Then
					Throw New RuleException(Node, "Status must be within the currently assigned process.")
				End If

				ent.Process.SetProcess(stage, status)

			End If

		End Sub

		Private Function GetStage(ByVal ctx As Global.Sydatra.Rules.Context) As Processes.ProcessStage
			Dim id As String = StageID
			If StageTerm IsNot Nothing Then
				id = StageTerm.GetString(ctx)
			End If
			' Treats an empty or whitespace-only evaluated term as "no change" rather than as an
			' error.
			If String.IsNullOrWhiteSpace(id) Then
				Return Nothing
			End If

			Dim stage As Processes.ProcessStage
			stage = Processes.ProcessStage.Load(id)
			If stage IsNot Nothing Then
				Return stage
			End If

			Throw New RuleException(Node, "Process Stage not found: {0}", id)
		End Function

		Private Function GetStatus(ByVal ctx As Global.Sydatra.Rules.Context) As Processes.ProcessStatus
			Dim id As String = StatusID
			If StatusTerm IsNot Nothing Then
				id = StatusTerm.GetString(ctx)
			End If
			If String.IsNullOrWhiteSpace(id) Then
				Return Nothing
			End If

			Dim status As Processes.ProcessStatus
			status = Processes.ProcessStatus.Load(id)
			If status IsNot Nothing Then
				Return status
			End If

			Throw New RuleException(Node, "Process Status not found: {0}", id)
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("set-process", 0, 2, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Action
				Return New SetProcess(node)
			End Function

		End Class

	End Class

End Namespace
