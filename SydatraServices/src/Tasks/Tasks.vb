' Holds the data contracts exchanged with the task service, plus a client proxy for it.
' TaskMessageDTO forms a tree: AddInfo, AddWarn and AddError build a child message, append it to
' SubMessages (created on first use) and return the parent, so calls chain. Alert and reply
' objects carry loose values in a TagCollection. TaskServiceClient forwards each interface call
' through the base Invoke with a lambda that receives the service channel.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Tasks
#Region " TaskDTO "

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class TaskDTO

		<DataMember> Public Property TaskID As Guid
		Public Sub New(taskID As Guid)
			Me.TaskID = taskID
		End Sub
		Protected Sub New()
		End Sub

	End Class

#End Region
#Region " TaskAlertDTO "

	''' <summary>
	''' Raise a client alert
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class TaskAlertDTO

		<DataMember> Public Property ID As Guid
		<DataMember> Public Property Code As Integer
		<DataMember> Public Property Timeout As Integer
		''' <summary>
		''' Data-contract deserialization does not run initializers, so after deserialization Tags
		''' holds only what the payload sent and may be Nothing.
		''' </summary>
		<DataMember> Public Property Tags As New TagCollection

		''' <summary>
		''' Each alert gets a fresh ID, and Timeout stays 0 unless set.
		''' </summary>
		Public Sub New(code As Integer)
			Me.ID = Guid.NewGuid()
			Me.Code = code
		End Sub

	End Class

#End Region
#Region " TaskMessage "

	''' <summary>Represent a task message</summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public Class TaskMessageDTO

		<DataMember> Public Property Level As TaskMessageLevel
		<DataMember> Public Property Message As String
		''' <summary>
		''' Stays Nothing until the first Add.
		''' </summary>
		<DataMember> Public Property SubMessages As TaskMessageCollection

		Public Sub New()
		End Sub

		''' <summary>
		''' Formats immediately: ("Copied {0} of {1}", 3, 10) gives "Copied 3 of 10"; a placeholder
		''' index beyond args throws FormatException.
		''' </summary>
		Public Sub New(ByVal level As TaskMessageLevel, ByVal format As String, ByVal ParamArray args() As Object)
			Me.Level = level
			Me.Message = String.Format(format, args)
		End Sub

		''' <summary>
		''' Returns this message, not the child, so msg.AddInfo("a").AddWarn("b") adds two siblings
		''' under msg.
		''' </summary>
		Public Function AddInfo(ByVal format As String, ByVal ParamArray args() As Object) As TaskMessageDTO
			Return Me.Add(TaskMessageLevel.Info, format, args)
		End Function

		Public Function AddWarn(ByVal format As String, ByVal ParamArray args() As Object) As TaskMessageDTO
			Return Me.Add(TaskMessageLevel.Warn, format, args)
		End Function

		Public Function AddError(ByVal format As String, ByVal ParamArray args() As Object) As TaskMessageDTO
			Return Me.Add(TaskMessageLevel.Error, format, args)
		End Function

#Region " Private "

		''' <summary>
		''' The args array passes through as is, not wrapped as a single argument.
		''' </summary>
		Private Function Add(ByVal level As TaskMessageLevel, ByVal format As String, ByVal ParamArray args() As Object) As TaskMessageDTO
			Return Me.Add(New TaskMessageDTO(level, format, args))
		End Function

		Private Function Add(ByVal msg As TaskMessageDTO) As TaskMessageDTO
			' Lazy creation keeps unused message trees free of an empty collection.
			If (Me.SubMessages Is Nothing) Then Me.SubMessages = New TaskMessageCollection
			Me.SubMessages.Add(msg)
			Return Me
		End Function

#End Region

	End Class

	''' <summary>
	''' Represent a collection of TaskMessageDTO
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Message")> _
	Public NotInheritable Class TaskMessageCollection : Inherits List(Of TaskMessageDTO)
	End Class

#End Region
#Region " TaskReplyDTO "

	''' <summary>
	''' Represent a task response
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class TaskReplyDTO

		<DataMember> Public Property TaskID As Guid
		<DataMember> Public Property Tags As New TagCollection

	End Class

#End Region
#Region " Client ServiceObject on Client (Sliverlight and WCF)  (TaskServiceClient) "

	''' <summary>
	'''   Create a new WCF client proxy of  <see cref="ITaskService"/>
	''' </summary>
	Public NotInheritable Class TaskServiceClient
		Inherits ServiceClient(Of ITaskService) : Implements ITaskService

		''' <summary>
		''' The lambda captures taskId and runs against the channel supplied by Invoke.
		''' </summary>
		Public Function GetTaskStatus(taskId As Guid) As ServiceResponse(Of TaskStatusDTO) Implements ITaskService.GetTaskStatus
			Return Invoke(Of ServiceResponse(Of TaskStatusDTO))(Function(service) service.GetTaskStatus(taskId))
		End Function

		Public Function IsTaskActive(taskId As Guid) As ServiceResponse(Of Boolean) Implements ITaskService.IsTaskActive
			Return Invoke(Of ServiceResponse(Of Boolean))(Function(service) service.IsTaskActive(taskId))
		End Function

		''' <summary>
		''' Uses the non-generic ServiceResponse, since the call returns no payload.
		''' </summary>
		Public Function NotifyTask(reply As TaskReplyDTO) As ServiceResponse Implements ITaskService.NotifyTask
			Return Invoke(Of ServiceResponse)(Function(service) service.NotifyTask(reply))
		End Function

	End Class

#End Region
End Namespace
