Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Namespace Jobs
  ''' <summary>
  ''' Provides a set of methods for managing jobs.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IJobService

#Region " Type Declarations "

    ''' <summary>
    ''' NotLicensed is set to 1, and the rest count on across the blank lines, which only group
    ''' members. For example, InvalidName is 2, InvalidStartAt 7, InvalidDays 14, JobNotFound 18 and
    ''' ScriptNotFound 20. Inserting a member mid-list renumbers all later members.
    ''' </summary>
    Enum [Error]
      NotLicensed = 1

      InvalidName
      InvalidDescription
      InvalidRunAs

      InvalidOnError
      InvalidOnSuccess

      InvalidStartAt
      InvalidEndAt
      InvalidYear
      InvalidMonth
      InvalidDay
      InvalidHour
      InvalidMinute

      InvalidDays
      InvalidIncrement
      ''' <summary>
      ''' InvalidExpression is 16 here but 0 in IJobSettingsService's Error. The two enums are
      ''' separate types.
      ''' </summary>
      InvalidExpression
      InvalidSchedule

      JobNotFound
      EventNotFound
      ScriptNotFound
    End Enum

#End Region

#Region " License "

    ''' <summary>
    ''' Returns true if the jobs subsystem is licensed.
    ''' </summary>
    <OperationContract()>
    Function IsLicensed() As ServiceResponse(Of Boolean)

#End Region

#Region " JOB SERVICES "

    ''' <summary>
    ''' Gets a new job object that can be added.
    ''' </summary>
    <OperationContract()>
    Function NewJob() As ServiceResponse(Of JobDTO)

    ''' <summary>
    ''' Adds a new job.
    ''' </summary>
    <OperationContract()>
    Function AddJob(job As AddJobDTO) As ServiceResponse(Of Guid?)

    ''' <summary>
    ''' Deletes one or more jobs.
    ''' </summary>
    <OperationContract()>
    Function DeleteJobs(req As DeleteJobsRequest) As ServiceResponse(Of TaskDTO)

    ''' <summary>
    ''' Loads a job and its recent events.
    ''' </summary>
    <OperationContract()>
    Function LoadJob(jobID As Guid) As ServiceResponse(Of JobDTO)

    ''' <summary>
    ''' Saves changes to a job.
    ''' </summary>
    <OperationContract()>
    Function SaveJob(job As JobDTO) As ServiceResponse

    ''' <summary>
    ''' Runs a job on demand.
    ''' </summary>
    <OperationContract()>
    Function RunJob(jobID As Guid) As ServiceResponse(Of TaskDTO)

    ''' <summary>
    ''' Sets the paused state of the job. While paused, scheduled jobs will not be run.
    ''' </summary>
    <OperationContract()>
    Function SetPaused(req As SetPausedRequest) As ServiceResponse

    <OperationContract()>
    Function GetJobData(req As JobDataRequest) As ServiceResponse(Of JobDataDTO)

#End Region

#Region " EVENT SERVICES "

    ''' <summary>
    ''' Fetches a job event for viewing.
    ''' </summary>
    <OperationContract()>
    Function GetJobEvent(eventID As Guid) As ServiceResponse(Of JobEventDTO)

    ''' <summary>
    ''' Deletes a set of job events for the specified period of time.
    ''' </summary>
    <OperationContract()>
    Function DeleteJobEvents(req As DeleteEventsRequest) As ServiceResponse(Of Integer)

#End Region

  End Interface
End Namespace
