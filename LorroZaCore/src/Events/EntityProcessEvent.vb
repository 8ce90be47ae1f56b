Imports Sydatra.Data
Imports LorroZa.Core.Processes

Namespace Events

#Region " EntityProcessEvent "

  ''' <summary>
  ''' Represents an event that occurs as a result of interacting with an entity record.
  ''' </summary>
  Public Class EntityProcessEvent
    Inherits EntityEvent

#Region " Private Members "

    Private _KeyID As Integer
    Private _KeyIcon As String
    Private _KeyName As String

    Private _StageID As Integer
    Private _StageIcon As String
    Private _StageName As String

    Private _StatusID As Integer
    Private _StatusIcon As String
    Private _StatusName As String

    Private _DecisionID As Integer
    Private _DecisionName As String

    Private _ProcessDuration As Long?
    Private _ProcessDurationTotal As Long?
    Private _ProcessInitialDate As Date
    Private _ProcessFirst As Boolean
    Private _ProcessLast As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a new <see cref="EntityProcessEvent"/> object.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="EntityProcessEvent"/> object.
    ''' </summary>
    ''' <param name="entProc">The <see cref="EntityProcess"/> object that the event is occurring on.</param>
    ''' <param name="decision">The <see cref="ProcessDecision"/> responsible for the action.</param>
    ''' <param name="action">The name of the action that occurred.</param>
    ''' <param name="message">A brief description of the action.</param>
    Protected Sub New(entProc As EntityProcess, decision As ProcessDecision, action As String, message As String)

      ' Events built here are always recorded under the entity's Id with the category "Process".
      MyBase.New(entProc.Entity.Id, "Process", action, message)

      ' Key, Stage and Status must all be set on entProc. Their Id, Icon and Name are copied into
      ' this event, so it keeps the values as they were when it occurred.
      Dim k As ProcessKey = entProc.Key
      Dim s As ProcessStage = entProc.Stage
      Dim t As ProcessStatus = entProc.Status

      Me.KeyID = k.Id
      Me.KeyIcon = k.Icon
      Me.KeyName = k.Name

      Me.StageID = s.Id
      Me.StageIcon = s.Icon
      Me.StageName = s.Name

      Me.StatusID = t.Id
      Me.StatusIcon = t.Icon
      Me.StatusName = t.Name

      ' The decision is optional. AssignProcess and SetProcess pass Nothing, which leaves
      ' DecisionID at 0 and DecisionName at Nothing.
      If (decision IsNot Nothing) Then
        Me.DecisionID = decision.Id
        Me.DecisionName = decision.Name
      End If

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the ID for the key at the time this event occurred.
    ''' </summary>
    Public Overridable Property KeyID As Integer
      Get
        Return _KeyID
      End Get
      Set(value As Integer)
        _KeyID = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the icon class for the key at the time this event occurred.
    ''' </summary>
    Public Overridable Property KeyIcon As String
      Get
        Return _KeyIcon
      End Get
      Set(value As String)
        _KeyIcon = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the key at the time this event occurred.
    ''' </summary>
    Public Overridable Property KeyName As String
      Get
        Return _KeyName
      End Get
      Set(value As String)
        _KeyName = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the ID for the stage at the time this event occurred.
    ''' </summary>
    Public Overridable Property StageID As Integer
      Get
        Return _StageID
      End Get
      Set(value As Integer)
        _StageID = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the icon class for the stage at the time this event occurred.
    ''' </summary>
    Public Overridable Property StageIcon As String
      Get
        Return _StageIcon
      End Get
      Set(value As String)
        _StageIcon = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the stage at the time this event occurred.
    ''' </summary>
    Public Overridable Property StageName As String
      Get
        Return _StageName
      End Get
      Set(value As String)
        _StageName = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the ID for the status at the time this event occurred.
    ''' </summary>
    Public Overridable Property StatusID As Integer
      Get
        Return _StatusID
      End Get
      Set(value As Integer)
        _StatusID = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the icon class for the status at the time this event occurred.
    ''' </summary>
    Public Overridable Property StatusIcon As String
      Get
        Return _StatusIcon
      End Get
      Set(value As String)
        _StatusIcon = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the status at the time this event occurred.
    ''' </summary>
    Public Overridable Property StatusName As String
      Get
        Return _StatusName
      End Get
      Set(value As String)
        _StatusName = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the ID of the decision that resulted in this event occurring.
    ''' </summary>
    Public Overridable Property DecisionID As Integer
      Get
        Return _DecisionID
      End Get
      Set(value As Integer)
        _DecisionID = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the decision that resulted in this event occurring.
    ''' </summary>
    Public Overridable Property DecisionName As String
      Get
        Return _DecisionName
      End Get
      Set(value As String)
        _DecisionName = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the duration of the current stage in seconds.
    ''' </summary>
    Public Overridable Property ProcessDuration As Long?
      Get
        Return _ProcessDuration
      End Get
      Set(value As Long?)
        _ProcessDuration = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the duration total in seconds.
    ''' </summary>
    Public Overridable Property ProcessDurationTotal As Long?
      Get
        Return _ProcessDurationTotal
      End Get
      Set(value As Long?)
        _ProcessDurationTotal = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the initial date for the process.
    ''' </summary>
    Public Overridable Property ProcessInitialDate As Date
      Get
        Return _ProcessInitialDate
      End Get
      Set(value As Date)
        _ProcessInitialDate = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets <see cref="True"/> if this is the first stage of the process; or <see cref="False"/> otherwise.
    ''' </summary>
    Public Overridable Property ProcessFirst As Boolean
      Get
        Return _ProcessFirst
      End Get
      Set(value As Boolean)
        _ProcessFirst = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets <see cref="True"/> if this is the latest stage of the process; or <see cref="False"/> otherwise.
    ''' </summary>
    Public Overridable Property ProcessLast As Boolean
      Get
        Return _ProcessLast
      End Get
      Set(value As Boolean)
        _ProcessLast = value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Creates and persists a new <see cref="EntityProcessEvent"/> object.
    ''' </summary>
    ''' <param name="entProc">The <see cref="EntityProcess"/> object that the event is occurring on.</param>
    ''' <param name="decision">The <see cref="ProcessDecision"/> responsible for the action.</param>
    ''' <param name="action">The name of the action that occurred.</param>
    ''' <param name="message">A brief description of the action.</param>
    Public Shared Function Create(entProc As EntityProcess, decision As ProcessDecision, action As String, message As String) As EntityProcessEvent
      ' Update must run before Persist so that the computed process fields are in place when the
      ' event is saved. ReleaseLock sits in Finally, so the lock is released even if Update or
      ' Persist throws.
      Dim result As New EntityProcessEvent(entProc, decision, action, message)
      Try
        SyncLock result.GetLock()
          result.Update() : result.Persist()
        End SyncLock
      Finally
        result.ReleaseLock()
      End Try
      Return result
    End Function

    Public Shared Function AssignProcess(entProc As EntityProcess) As EntityProcessEvent
      ' The message reads "Stage (Status)", for example "Qualified (Open)".
      Return EntityProcessEvent.Create(entProc, Nothing, "Assigned Process", $"{entProc.Stage.Name} ({entProc.Status.Name})")
    End Function

    Public Shared Function ExecuteDecision(entProc As EntityProcess, decision As ProcessDecision) As EntityProcessEvent
      Return EntityProcessEvent.Create(entProc, decision, "Executed Decision", decision.Name)
    End Function

    Public Shared Function SetProcess(entProc As EntityProcess) As EntityProcessEvent
      Return EntityProcessEvent.Create(entProc, Nothing, "Set Process", $"{entProc.Stage.Name} ({entProc.Status.Name})")
    End Function

    Public Shared Function GetVisitedKeyIDs(entityID As Integer) As HashSet(Of Integer)
      Dim query As NHibernate.IQuery = GetQuery("EntityProcessEvent.GetVisitedKeyIDs")
      query.SetInt32("id", entityID)
      ' An entity can revisit the same key, so the HashSet collapses repeated IDs into one.
      Return New HashSet(Of Integer)(query.List(Of Integer)())
    End Function

    Public Shared Function GetVisitedStageIDs(entityID As Integer) As HashSet(Of Integer)
      Dim query As NHibernate.IQuery = GetQuery("EntityProcessEvent.GetVisitedStageIDs")
      query.SetInt32("id", entityID)
      Return New HashSet(Of Integer)(query.List(Of Integer)())
    End Function

    ''' <summary>
    ''' The base Update runs first. CreatedDate is only read after it.
    ''' </summary>
    Protected Overrides Sub Update()

      MyBase.Update()

      Dim prevEvt As EntityProcessEvent = LoadPreviousProcessEvent()

      ' This is the first process event for the entity. The process starts at this event's own
      ' CreatedDate, and the event is both first and last.
      If (prevEvt Is Nothing) Then
        Me.ProcessInitialDate = Me.CreatedDate
        Me.ProcessFirst = True
        Me.ProcessLast = True
      Else

        ' The newest event is always marked last and keeps the process start date. ProcessFirst
        ' stays False, and ProcessDuration stays Nothing until a later event fills it.
        Me.ProcessLast = True
        Me.ProcessInitialDate = prevEvt.ProcessInitialDate

        ' The previous event closes out here. It was created at 09:00:00 and this one at 09:30:15,
        ' giving 1815 seconds. The total counts from the process start: with a start of 08:00:00
        ' it is 5415 seconds. CLng rounds fractional seconds.
        prevEvt.ProcessDuration = CLng(Me.CreatedDate.Subtract(prevEvt.CreatedDate).TotalSeconds)
        prevEvt.ProcessDurationTotal = CLng(Me.CreatedDate.Subtract(prevEvt.ProcessInitialDate).TotalSeconds)

        ' Only the newest event should keep the ProcessLast flag, so it is cleared on the previous
        ' one.
        If (prevEvt.ProcessLast = True) Then prevEvt.ProcessLast = False

      End If

    End Sub

    ''' <summary>
    ''' Looks up by EntityID. A result of Nothing means this is the entity's first process event.
    ''' </summary>
    Private Function LoadPreviousProcessEvent() As EntityProcessEvent

      Dim query As NHibernate.IQuery = GetQuery("EntityProcessEvent.LoadPrevious")
      query.SetInt32("id", EntityID)

      Return query.First(Of EntityProcessEvent)()

    End Function

#End Region

  End Class

#End Region

End Namespace
