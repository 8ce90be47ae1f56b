' Deletes requested named expressions as a service task: Run starts DeleteTask, which wraps the
' whole loop in one session and transaction and reports one progress step per ID.
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Tags
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Tags
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Data.Entities
Imports Sydatra.Data

Namespace Services.Tags
	Friend NotInheritable Class DeleteExpressionsTask
           Inherits ServiceTask
		Private Sub New(req As DeleteRequest)
           Request = req
        End Sub

		''' <summary>
		''' Returns the Id of the task created here, for the caller to refer to it.
		''' </summary>
		Friend Shared Function Run(req As DeleteRequest) As Guid
			Dim t = New DeleteExpressionsTask(req)
			t.RunTask(AddressOf t.DeleteTask, Nothing)
			Return t.Id
		End Function

		Private Sub DeleteTask(ByVal state As Object)
			Using New CoreSession
				Using New CoreTransaction
					DeleteTask()
				End Using
			End Using
		End Sub

		Private Sub DeleteTask()
			AddSteps(Request.TargetIDs.Count)

			Dim id As Guid
           For Each id In Request.TargetIDs
               DeleteExpression(id)
               NextStep(1)
           Next
		End Sub

		Private Sub DeleteExpression(id As Guid)
			Dim ne = PersistableBase(Of NamedExpression, Guid).Load(id)

			' IDs that no longer load are skipped without a message but still count as a completed
			' step.
			If Not ne Is Nothing Then
				AddInfo("Deleting '{0}' ...", ne.Name)
				SetAction("Deleting '{0}' ...", ne.Name)

				' Folder and process-decision references are cleared before Delete, so nothing is
				' left pointing at the removed expression.
				ExplorerFolder.ClearExpressionReferences(ne.Id)
				ProcessDecision.ClearExpressionReferences(ne.Id)

				ne.Delete()
			End If
		End Sub

#Region " Fields & Properties "

        Private ReadOnly Request As DeleteRequest

#End Region

	End Class

End Namespace
