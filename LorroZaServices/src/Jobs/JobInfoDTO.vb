Imports System.Runtime.Serialization

Namespace Jobs

	''' <summary>
	''' Represents a request for job information
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")> _
	Public NotInheritable Class JobInfoRequest

		''' <summary>
		''' The identifier of the job that we want to get information about
		''' </summary>
		<DataMember()> _
		Public Property JobID As Guid

		''' <summary>
		''' The number of events to get.
		''' </summary>
		''' <remarks>
		''' If this is null then all events will be returned
		''' </remarks>
		<DataMember()> _
		Public Property NumEvents As Integer?

		''' <summary>
		''' The number of triggers to get.
		''' </summary>
		''' <remarks>
		''' If this is null then all triggers will be returned
		''' </remarks>
		<DataMember()> _
		Public Property NumTriggers As Integer?

	End Class

	''' <summary>
	''' Represents information about Jobs on the server.
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")> _
	Public NotInheritable Class JobInfoDTO

		''' <summary>
		''' The history of this job
		''' </summary>
		<DataMember()> _
		Public Property History As JobHistoryCollection

		''' <summary>
		''' The list of times when this job is expected to trigger.
		''' </summary>
		<DataMember()> _
		Public Property Triggers As JobTriggerCollection

	End Class

	''' <summary>
	''' Represents a collection of times when a job is expected to trigger.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="At")>
	Public NotInheritable Class JobTriggerCollection
		Inherits List(Of DateTime)

		''' <summary>
		''' Creates a new JobTriggerCollection
		''' </summary>
		Public Sub New()
			' A collection data contract needs this parameterless constructor to rebuild the list
			' when it is deserialized.
			MyBase.New()
		End Sub

		''' <summary>
		''' Creates a new JobTriggerCollection
		''' </summary>
		''' <param name="items">The items to initialize this collection with</param>
		Public Sub New(items As IEnumerable(Of DateTime))
			' Copies the given times in enumeration order, and each one is serialized as an "At"
			' element. A null sequence throws ArgumentNullException.
			MyBase.New(items)
		End Sub

	End Class

End Namespace
