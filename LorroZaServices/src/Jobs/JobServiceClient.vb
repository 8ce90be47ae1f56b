' Client for the job service, plus the data contracts sent to it and returned from it.
' JobServiceClient implements IJobService by handing each call to the base ServiceClient's Invoke
' as a lambda that runs the same-named operation on the service instance Invoke supplies. Each
' method returns whatever Invoke returns, wrapped as ServiceResponse. The classes below are data
' contracts sharing one XML namespace. Job definitions, schedules and requests go in as arguments,
' and job data, history and event details come back as results.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Jobs
  ''' <summary>
  ''' Every member has the same shape: a lambda capturing the arguments calls the matching
  ''' IJobService operation. Because the class implements the interface, each operation added there
  ''' needs one more forwarding method here, or the class will not compile.
  ''' </summary>
  Public NotInheritable Class JobServiceClient
    Inherits ServiceClient(Of IJobService)
    Implements IJobService


#Region " Methods "

    Public Function IsLicensed() As ServiceResponse(Of Boolean) Implements IJobService.IsLicensed
      Return MyBase.Invoke(Of ServiceResponse(Of Boolean))(Function(service) service.IsLicensed())
    End Function

    Public Function NewJob() As ServiceResponse(Of JobDTO) Implements IJobService.NewJob
      Return MyBase.Invoke(Of ServiceResponse(Of JobDTO))(Function(service) service.NewJob())
    End Function

    Public Function AddJob(job As AddJobDTO) As ServiceResponse(Of Guid?) Implements IJobService.AddJob
      Return MyBase.Invoke(Of ServiceResponse(Of Guid?))(Function(service) service.AddJob(job))
    End Function

    Public Function LoadJob(jobID As Guid) As ServiceResponse(Of JobDTO) Implements IJobService.LoadJob
      Return MyBase.Invoke(Of ServiceResponse(Of JobDTO))(Function(service) service.LoadJob(jobID))
    End Function

    Public Function SaveJob(job As JobDTO) As ServiceResponse Implements IJobService.SaveJob
      ' SaveJob and SetPaused return the non-generic ServiceResponse, so their callers get no
      ' value back beyond the response itself.
      Return MyBase.Invoke(Of ServiceResponse)(Function(service) service.SaveJob(job))
    End Function

    Public Function RunJob(jobID As Guid) As ServiceResponse(Of TaskDTO) Implements IJobService.RunJob
      Return MyBase.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.RunJob(jobID))
    End Function

    Public Function SetPaused(req As SetPausedRequest) As ServiceResponse Implements IJobService.SetPaused
      Return MyBase.Invoke(Of ServiceResponse)(Function(service) service.SetPaused(req))
    End Function

    Public Function DeleteJobs(req As DeleteJobsRequest) As ServiceResponse(Of TaskDTO) Implements IJobService.DeleteJobs
      Return MyBase.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.DeleteJobs(req))
    End Function

    Public Function DeleteJobEvents(req As DeleteEventsRequest) As ServiceResponse(Of Integer) Implements IJobService.DeleteJobEvents
      Return MyBase.Invoke(Of ServiceResponse(Of Integer))(Function(service) service.DeleteJobEvents(req))
    End Function

    Public Function GetJobData(req As JobDataRequest) As ServiceResponse(Of JobDataDTO) Implements IJobService.GetJobData
      Return MyBase.Invoke(Of ServiceResponse(Of JobDataDTO))(Function(service) service.GetJobData(req))
    End Function

    Public Function GetJobEvent(eventID As Guid) As ServiceResponse(Of JobEventDTO) Implements IJobService.GetJobEvent
      Return MyBase.Invoke(Of ServiceResponse(Of JobEventDTO))(Function(service) service.GetJobEvent(eventID))
    End Function

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class DeleteEventsRequest

#Region " Properties "

    ''' <summary>
    ''' Scope is the only member, so this request carries no job or event IDs of its own.
    ''' </summary>
    <DataMember> Public Property Scope As DeleteEventsScope


#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class DeleteJobsRequest
    ''' <summary>
    ''' The collection is created here so JobIDs is never Nothing for objects built in code.
    ''' DataContractSerializer does not run constructors when it reads a message, so after
    ''' deserialization JobIDs holds whatever the payload supplied.
    ''' </summary>
    Public Sub New()
      JobIDs = New GuidCollection()
    End Sub
    Public Sub New(jobIDs As IEnumerable(Of Guid))
      ' Chaining to the parameterless constructor must come first, so that AddRange has a
      ' collection to add to rather than Nothing.
      Me.New()
      Me.JobIDs.AddRange(jobIDs)
    End Sub
#Region " Properties "
    <DataMember> Public Property JobIDs As GuidCollection
#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class JobDataRequest

#Region " Properties "

    ''' <summary>
    ''' JobID is a non-nullable Guid, so it is always sent and is Guid.Empty when left unset. The
    ''' two counts that follow are nullable so a caller can leave them out.
    ''' </summary>
    <DataMember> Public Property JobID As Guid
    <DataMember> Public Property NumEvents As Integer?
    <DataMember> Public Property NumFireTimes As Integer?

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class JobDataDTO

#Region " Properties "

    <DataMember> Public Property History As JobHistoryCollection
    <DataMember> Public Property FireTimes As DateCollection

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class JobHistoryDTO

#Region " Properties "

    <DataMember> Public Property EventID As Guid
    <DataMember> Public Property Icon As String
    <DataMember> Public Property DateStarted As Date

#End Region

  End Class

  ''' <summary>
  ''' ItemName makes each entry serialize as an element named Event instead of the default item
  ''' name.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Event")>
  Public NotInheritable Class JobHistoryCollection
    Inherits List(Of JobHistoryDTO)

#Region " Contructors "

    Public Sub New()
      ' do nothing
    End Sub

    ''' <summary>
    ''' The List(Of T) copy constructor copies the items in enumeration order and throws
    ''' ArgumentNullException when items is Nothing.
    ''' </summary>
    Public Sub New(items As IEnumerable(Of JobHistoryDTO))
      MyBase.New(items)
    End Sub

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class JobEventDTO

#Region " Properties "

    <DataMember> Public Property JobID As Guid
    <DataMember> Public Property JobName As String
    <DataMember> Public Property ScriptName As String
    <DataMember> Public Property RunAs As String
    <DataMember> Public Property InitiatedBy As String
    <DataMember> Public Property DateStarted As Date
    ''' <summary>
    ''' DateCompleted is nullable while DateStarted is not, so an event can carry a start time with
    ''' no completion time.
    ''' </summary>
    <DataMember> Public Property DateCompleted As Date?
    <DataMember> Public Property Status As JobEventStatus
    <DataMember> Public Property Message As String
    <DataMember> Public Property Details As String
    <DataMember> Public Property NotificationDetails As String
    ''' <summary>
    ''' These initializers give each instance built in code its own empty list. A deserialized
    ''' instance gets its lists from the message instead, because the serializer skips initializers.
    ''' </summary>
    <DataMember> Public Property Alerts As New StringCollection
    <DataMember> Public Property Errors As New StringCollection
    ''' <summary>
    ''' HasAlerts and HasErrors are serialized as independent values. Nothing in this class derives
    ''' them from the Alerts and Errors lists.
    ''' </summary>
    <DataMember> Public Property HasAlerts As Boolean
    <DataMember> Public Property HasErrors As Boolean

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class AddJobDTO

#Region " Properties "

    <DataMember> Public Property Name As String
    <DataMember> Public Property Description As String
    <DataMember> Public Property RunAs As String
    <DataMember> Public Property NotifyOnError As String
    <DataMember> Public Property NotifyOnSuccess As String
    <DataMember> Public Property ScriptID As Guid
    ''' <summary>
    ''' Each AddJobDTO built in code starts with its own schedule, so callers can set Schedule
    ''' properties without assigning a new object first.
    ''' </summary>
    <DataMember> Public Property Schedule As New JobScheduleDTO

#End Region

  End Class

  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class JobScheduleDTO

#Region " Properties "

    <DataMember> Public Property Paused As Boolean
    <DataMember> Public Property StartAt As Date?
    <DataMember> Public Property EndAt As Date?
    <DataMember> Public Property Summary As String
    <DataMember> Public Property Recurrence As Recurrence
    <DataMember> Public Property Year As Integer?
    <DataMember> Public Property Month As Integer?
    <DataMember> Public Property Day As Integer?
    <DataMember> Public Property Hour As Integer?
    ''' <summary>
    ''' Minute is the only non-nullable time part. It is always sent, as 0 when unset, while Year
    ''' through Hour and Increment can be omitted.
    ''' </summary>
    <DataMember> Public Property Minute As Integer
    <DataMember> Public Property Days As Weekdays?
    <DataMember> Public Property Increment As Integer?
    <DataMember> Public Property Expression As String

#End Region

  End Class

End Namespace
