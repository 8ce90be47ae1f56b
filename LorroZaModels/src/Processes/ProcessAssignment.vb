' Flattens an entity's process assignment into plain nullable fields: the assignment, its process,
' the key node's icon, the current stage and the status.
Imports LorroZa.Core
Imports Sydatra.Services
Imports LorroZa.Client.Shared.Controls
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Imports LorroZa.Web

Namespace Processes

	Public Class ProcessAssignment
		Sub New()
			MyBase.New()
		End Sub

		Sub New(ByVal entityId As Integer)
			MyBase.New()

			Dim entity As EntityBase
			entity = EntityBase.Load(entityId)

			' When the entity has no process, every property stays Nothing, so a Nothing ID marks
			' an entity with no assignment.
			If Not entity.Process Is Nothing Then
				ID = entity.Process.Id
				ProcessId = entity.Process.Process.Id
				ProcessName = entity.Process.Process.Name

				' Key is cast to ProcessNode only to read its Icon.
				KeyIcon = CType(entity.Process.Key, ProcessNode).Icon
				StageId = entity.Process.Stage.Id
				StageName = entity.Process.Stage.Name

				StatusId = entity.Process.Status.Id
				StatusIcon = entity.Process.Status.Icon
				StatusName = entity.Process.Status.Name
			End If
		End Sub

		Public Property ID As Integer?
		Public Property ProcessId As Integer?
		Public Property ProcessName As String
		Public Property KeyIcon As String
		Public Property StageId As Integer?
		Public Property StageName As String
		Public Property StatusId As Integer?
		Public Property StatusIcon As String
		Public Property StatusName As String
	End Class

End Namespace
