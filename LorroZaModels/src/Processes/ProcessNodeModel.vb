Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Core
Imports LorroZa.Core
Imports LorroZa.Web

Namespace Processes

	Public Class ProcessNodeModel
		Sub New()
			MyBase.New()
		End Sub

		Sub New(ByVal node As ProcessNode)
			Me.New()

			Me.ID = node.Id
			Me.Description = node.Description
			Me.Icon = node.Icon
			Me.Name = node.Name
			Me.NodeClass = node.NodeClass
			Me.CustomId = node.CustomId
		End Sub

		Public Property ID As Integer?

		<Required(), StringLength(50)> _
		Public Property Icon As String

		<Required(), StringLength(50)> _
		Public Property Name As String

		<StringLength(1000)> _
		Public Property Description As String

		Public Property NodeClass As String

		<CustomIdPattern(), StringLength(50)> _
		Public Property CustomId As String

		''' <summary>
		''' Creates a new node and adds it to the current process.  
		''' </summary>
		''' <param name="processId">
		''' The ID of the current process
		''' </param>
		''' <param name="parentId">
		''' The parent of the new node.
		''' </param>
		Public Shared Function Create(ByVal processId As Integer, Optional parentId As Integer? = Nothing) As ProcessNodeModel
			' Without a parent the new node is a key added to the process's own children. With a
			' parent, its type follows the parent's type.
			Dim newNode As ProcessNode = Nothing
			Dim parent As ProcessNode = Nothing
			Dim currentChildren As ProcessNodeList = Nothing

			'Save the db some trips by getting the parent if it was set.
			If parentId.HasValue Then
				' One load of the parent supplies both the children list to add to and the
				' NodeClass used to choose the new node's type.
				parent = ProcessNode.Load(parentId.Value)
				currentChildren = parent.Children
			Else
				currentChildren = Process.Load(processId).Children
			End If

			'The order of the case statements matters.  =================================
			'If you modify this, please keep the current order and just include any new or out-of-order 
			'	statements anywhere after this statement.
			Select Case True
				' Select Case True stops at the first matching case. This case must stay first
				' because parent is Nothing when parentId is unset, and the later cases would
				' dereference it.
				Case parentId Is Nothing
					'If the parentId was not set, create a key.
					newNode = New ProcessKey("Key", Nothing)
					newNode.Icon = "BOX_WHITE_SURPRISE.PNG"

				' NodeClass is compared with the simple type name. The parent's NodeClass must
				' therefore hold exactly "ProcessKey", "ProcessStage" or "ProcessDecision". Keys
				' get stages, stages get decisions, and decisions get stages again.
				Case parent.NodeClass.Equals(GetType(ProcessKey).Name)
					newNode = New ProcessStage("Stage", Nothing)
					newNode.Icon = "GEAR.PNG"

				Case parent.NodeClass.Equals(GetType(ProcessStage).Name)
					newNode = New ProcessDecision("Decision", Nothing)
					newNode.Icon = "BREAKPOINT.PNG"

				Case parent.NodeClass.Equals(GetType(ProcessDecision).Name)
					newNode = New ProcessStage("Stage", Nothing)
					newNode.Icon = "GEAR.PNG"

			End Select
			'The order of the case statements matters. ==================================

			'Add the node
			currentChildren.Add(newNode)

			'Seeing that we are only creating one node, and all of the operation is inside contextual nodes
			'	like processes that are root objects, CascadePersist does not need to be called on the new node.
			'	When nodes are changed within the node, but the object was loaded from the root node into the 
			'	session, any and all changes are persisted into their descendants whether cascade is called or not.
			newNode.Persist()

			Return New ProcessNodeModel(newNode)
		End Function

		''' <summary>
		''' Deletes a node where the node is not referenced by an entity.
		''' </summary>
		''' <param name="nodeId"></param>
		Public Shared Sub Delete(ByVal nodeId As Integer)
			Dim node As ProcessNode
			Dim entityCount As Long
			Dim decisionCount As Long

			node = ProcessNode.Load(nodeId)

			entityCount = node.EntityCount
			decisionCount = node.DecisionCount

			If entityCount > 0 Then
				RuleViolationManager.Throw("This item cannot be deleted because it or one of its children are referenced by {0} entities.", entityCount)
			End If

			' Entity and decision references are checked separately so the message says which kind
			' blocks the delete. Both counts include the node's children.
			If decisionCount > 0 Then
				RuleViolationManager.Throw("This item cannot be deleted because it or one of its children are referenced by {0} decisions.", decisionCount)
			End If

			node.Delete()
		End Sub

		''' <summary>
		''' Moves one node to a different parent. If the destination is not set, the node is moved to the 
		''' root hierarchy.
		''' </summary>
		''' <param name="sourceId">The ID of the node to move.</param>
		''' <param name="destinationId">The ID of the node to move to.</param>
		''' <param name="dropType">can be "before", "after", or "over".</param>
		Public Shared Sub Move(ByVal sourceId As Integer, ByVal destinationId As Integer?, ByVal dropType As String)
			Dim source As ProcessNode = Nothing
			Dim dest As ProcessNode = Nothing

			source = ProcessNode.Load(sourceId)

			'Load the destination node if it is set.
			If destinationId.HasValue Then
				dest = ProcessNode.Load(destinationId.Value)
			End If

			' dest is Nothing when no destination was passed. "before" and "after" differ only in
			' the flag passed to MoveTo, and "over" uses the overload without a flag. Any other
			' dropType leaves the node where it is.
			Select Case dropType
				Case "before"
					'The source node is dragged before the target
					source.MoveTo(dest, False)

				Case "after"
					source.MoveTo(dest, True)

				Case "over"
					source.MoveTo(dest)
			End Select
		End Sub

	End Class
End Namespace
