' Defines the view shape of a single job run event and an arbiter that loads one event through the
' job service. The arbiter's save and commit overrides are empty, so events are only read and
' never written back.
Imports Sydatra.Services
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets

Namespace Jobs

    Public Class JobEventUIO
        Public Property JobID As Guid
        Public Property JobName As String
        Public Property ScriptName As String
        Public Property RunAs As String
        Public Property InitiatedBy As String
        Public Property DateStarted As Date
        Public Property DateCompleted As Date?
        Public Property Failed As Boolean
        Public Property Message As String
        Public Property Details As String
        ''' <summary>
        ''' Alerts and Errors start as empty lists, so they are not Nothing unless something
        ''' reassigns them.
        ''' </summary>
        Public Property Alerts As New StringCollectionUIO
        Public Property Errors As New StringCollectionUIO
        ''' <summary>
        ''' These flags are stored separately and are not computed from the Alerts and Errors lists,
        ''' so whoever fills the object must keep them consistent.
        ''' </summary>
        Public Property HasAlerts As Boolean
        Public Property HasErrors As Boolean
    End Class

    ''' <summary>
    ''' A named subclass of List(Of String) that adds no members.
    ''' </summary>
    Public Class StringCollectionUIO
        Inherits List(Of String)
    End Class

    Public Class JobEventArbiter
        Inherits ArbiterIdOfGuid(Of JobEventDTO, JobEventUIO)

        Private _jobService As IJobService = New JobServiceClient

        ''' <summary>
        ''' A service error is thrown as a rule violation, as in JobArbiter.
        ''' </summary>
        Protected Overrides Function OnLoad() As JobEventDTO
            Dim response As ServiceResponse(Of JobEventDTO)

            response = _jobService.GetJobEvent(Me.ID.Value)

            If Not response.HasError Then
                Return response.Data
            Else
                RuleViolationManager.Throw(response.Error)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Left empty on purpose, which keeps a loaded event read-only.
        ''' </summary>
        Protected Overrides Sub OnSave()

        End Sub

        Protected Overrides Sub OnCommit(dto As JobEventDTO)

        End Sub

    End Class

End Namespace
