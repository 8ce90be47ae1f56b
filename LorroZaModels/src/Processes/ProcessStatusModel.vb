' Binds a process status to a form: the id constructor fills Name, Icon and CustomId from the
' stored status, Save writes them back, Create adds a status under a process, and the shared
' Delete removes one. Failures go through RuleViolationManager.Throw: a missing status, a Custom
' ID held by another status, or a status still referenced by decisions or entities.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Core
Imports LorroZa.Core
Imports LorroZa.Web
Imports LorroZa.Models.My.Resources

Namespace Processes

	Public Class ProcessStatusModel
		Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' ID must be set before Populate, which loads the status by ID.Value.
		''' </summary>
		Sub New(ByVal id As Integer)
			Me.New()
			Me.ID = id
			Me.Populate()
		End Sub

		Public Property ID As Integer?

		<Required(), StringLength(50)> _
		Public Property Name As String

		<Required(), StringLength(50)> _
		Public Property Icon As String

		<StringLength(50), CustomIdPattern()> _
		Public Property CustomId As String

		''' <summary>
		''' Populates the view model's properties with the ProcessStatus instance data.
		''' </summary>
		Private Sub Populate()
			Dim stat As ProcessStatus

			stat = ProcessStatus.Load(Me.ID.Value)
			If stat Is Nothing Then
				RuleViolationManager.Throw("The process status no longer exists.")
				Exit Sub
			End If

			Me.Name = stat.Name
			Me.Icon = stat.Icon
			Me.CustomId = stat.CustomId
		End Sub

		''' <summary>
		''' Saves the object to the db.
		''' </summary>
		Public Sub Save()
			Dim stat As ProcessStatus

			stat = ProcessStatus.Load(Me.ID.Value)
			If stat Is Nothing Then
				RuleViolationManager.Throw("The process status no longer exists.")
				Exit Sub
			End If

			stat.Name = Me.Name
			stat.Icon = Me.Icon

			' SetCustomId returns False when another process status already holds the Custom ID,
			' and the error is tied to the CustomId property so it shows against that field.
			If Not stat.SetCustomId(Me.CustomId, True) Then
				RuleViolationManager.Throw(Of ProcessStatusModel, String)(Me, Function(o) o.CustomId, "The Custom ID is in use by another process status.")
			End If
		End Sub

		Public Sub Create(ByVal processId As Integer)
			Dim stat As ProcessStatus

			' The status is created with name and icon through the loaded process, and only then
			' gets its Custom ID and is persisted.
			stat = Process.Load(processId).Status.Add(Me.Name, Me.Icon)

			'Create the status.
			If Not stat.SetCustomId(Me.CustomId, True) Then
				RuleViolationManager.Throw(Of ProcessStatusModel, String)(Me, Function(o) o.CustomId, "The Custom ID is in use by another process status.")
			End If

			stat.Persist()

			'Save the ID to the model.
			Me.ID = stat.Id
		End Sub

		''' <summary>
		''' Attempts to delete the process status provided it is not in use.  
		''' </summary>
		''' <param name="id"></param>
		Public Shared Sub Delete(ByVal id As Integer)
			Dim status As ProcessStatus
			Dim decisionCount As Long = 0
			Dim entityCount As Long = 0

			status = ProcessStatus.Load(id)
			If status Is Nothing Then
				RuleViolationManager.Throw("The process status no longer exists.")
			End If

			decisionCount = status.DecisionCount
			entityCount = status.EntityCount

			' Decision references are checked before entity references, so a status used by both
			' reports the decision count.
			If decisionCount > 0 Then RuleViolationManager.Throw(Resources.Error_ProcessStatusInUseByDecision, decisionCount)
			If entityCount > 0 Then RuleViolationManager.Throw(Resources.Error_ProcessStatusInUseByEntity, entityCount)

			status.Delete()
		End Sub

	End Class
End Namespace
