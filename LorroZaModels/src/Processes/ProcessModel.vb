Imports System.ComponentModel.DataAnnotations
Imports LorroZa.Core
Imports LorroZa.Web
Imports System.Reflection

Namespace Processes
	Public Class ProcessModel
		Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' EntityTypeId is not copied from the process and stays 0.
		''' </summary>
		Sub New(ByVal pro As Process)
			ID = pro.Id
			Description = pro.Description
			Name = pro.Name
			IsActive = pro.IsActive
		End Sub

		<StringLength(1000)> _
		Public Property Description As String

		Public Property ID As Integer?

		<Required(), StringLength(50)> _
		Public Property Name As String

		<Display(Name:="Entity Type")> _
		Public Property EntityTypeId As Integer

		Public Property IsActive As Boolean

		''' <summary>
		''' Only description, name and active flag are copied onto the process. Nothing is persisted
		''' here.
		''' </summary>
		Public Sub Save(ByVal pro As Process)
			pro.Description = Description
			pro.Name = Name
			pro.IsActive = IsActive
		End Sub

		Public Sub Create()
			Dim proc As Process
			proc = New Process(EntityType.Load(EntityTypeId), Name, Description)
			proc.Name = Name
			proc.Description = Description

			' ID is read only after Persist, so the model gets the stored process's ID. IsActive
			' is not applied on create.
			proc.Persist()
			ID = proc.Id
		End Sub

		''' <summary>
		''' Deletes a process if it is not being used.
		''' </summary>
		''' <param name="procId"></param>
		Public Shared Sub Delete(ByVal procId As Integer)
			Dim pro As Process
			Dim entityCount As Long

			pro = Process.Load(procId)
			entityCount = pro.EntityCount

			If entityCount > 0 Then
				RuleViolationManager.Throw("The ""{0}"" process cannot be deleted because it is referenced by {1} entities.", pro.Name, entityCount)
				' Exit Sub keeps pro.Delete from running even if Throw returns.
				Exit Sub
			End If

			pro.Delete()
		End Sub

		''' <summary>
		''' Acquires the path to the process node in left-to-right order.
		''' </summary>
		''' <example>
		'''	Given:
		'''		Process node structure:
		'''		
		'''			A
		'''			-| B
		'''			---| C
		''' 
		'''	GetPathRootToLeaf(A.id) = [A.id]
		'''	GetPathRootToLeaf(B.id) = [A.id, B.id]
		'''	GetPathRootToLeaf(C.id) = [A.id, B.id, C.id]
		''' </example>
		Public Shared Function GetPathRootToLeaf(ByVal nodeId As Integer?) As List(Of Integer)
			Dim ids = New List(Of Integer)
			Dim pointer As ProcessNode = Nothing

			If nodeId.HasValue Then
				pointer = ProcessNode.Load(nodeId.Value)
			End If

			' Each ancestor is inserted at the front, so the list ends up root first. For C under
			' B under A, the walk visits C, B, A and gives [A, B, C]. When nodeId is Nothing or
			' the load returns Nothing, the list is empty.
			While Not pointer Is Nothing
				ids.Insert(0, pointer.Id)

				'Traverse up the hierarchy until no more parents exist.
				pointer = pointer.Parent
			End While

			Return ids
		End Function

		''' <summary>
		''' Gets the first stage within the process's default key.  Returns Nothing if no 
		''' valid stage is found.
		''' </summary>
		''' <param name="processId"></param>
		Public Shared Function GetFirstStage(ByVal processId As Integer) As Integer?
			Dim proc As Process
			Dim key As ProcessNode = Nothing
			Dim stage As Integer? = Nothing

			proc = Process.Load(processId)

			' The process's first child is taken as the default key, and that key's first child as
			' the first stage. If either level has no children, the result is Nothing.
			If proc.Children.Count > 0 Then
				key = proc.Children(0)
			End If

			If key IsNot Nothing AndAlso key.Children.Count > 0 Then
				stage = key.Children(0).Id
			End If

			Return stage
		End Function
	End Class
End Namespace
