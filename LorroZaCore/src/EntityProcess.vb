' Records which process stage an entity is in, along with its current status. It also keeps the
' key, stage and status the entity held before the latest change, and a flag for each of the three
' saying whether that change actually moved it. AssignProcess creates the single record for an
' entity and adds it to the entity's process collection. After that, ExecuteDecision and
' SetProcess move it, setting stage before status and raising their event only once both are set.
' The entity is the map parent, the stage is the map child, and Process and Key are derived from
' the stage.
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections
Imports LorroZa.Core.Events
Imports LorroZa.Core.Processes

''' <summary>
''' EntityProcess tracks the process that has been assigned to an entity,
''' along with its previous key, stage and status.  Processes, keys, and stages
''' can change multiple times during the life of an entity.
''' </summary>
<Auditable()> _
Public Class EntityProcess
    Inherits MapCollectionItem(Of EntityProcess, EntityBase, ProcessStage)

#Region "Fields"

    ''' <summary>
    ''' The current status is kept here because the base map item only holds the entity and the
    ''' stage.
    ''' </summary>
    Private _status As Processes.ProcessStatus
    Private _previousKey As Processes.ProcessKey
    Private _previousStage As Processes.ProcessStage
    Private _previousStatus As Processes.ProcessStatus
    ''' <summary>
    ''' Each flag describes only the most recent SetStage or SetStatus call, not the whole history
    ''' of the record.
    ''' </summary>
    Private _keyChanged As Boolean
    Private _stageChanged As Boolean
    Private _statusChanged As Boolean

#End Region

#Region "Properties"

    <Auditable("EntityId")> _
    Public Overridable Property Entity() As EntityBase
        Get
            Return Parent
        End Get
        Protected Set(ByVal value As EntityBase)
            Parent = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from the stage, so it reads through Stage and needs a stage to be set.
    ''' </summary>
    Public Overridable ReadOnly Property Process() As Processes.Process
        Get
            Return Stage.Process
        End Get
    End Property

    Public Overridable ReadOnly Property Key() As Processes.ProcessKey
        Get
            Return Stage.GetKey()
        End Get
    End Property

    Public Overridable Property PreviousKey() As Processes.ProcessKey
        Get
            Return _previousKey
        End Get
        Protected Set(ByVal value As Processes.ProcessKey)
            _previousKey = value
        End Set
    End Property

    Public Overridable Property KeyChanged() As Boolean
        Get
            Return _keyChanged
        End Get
        Protected Set(ByVal value As Boolean)
            _keyChanged = value
        End Set
    End Property

    <Auditable("StageId")> _
    Public Overridable Property Stage() As Processes.ProcessStage
        Get
            Return Child
        End Get
        Protected Set(ByVal value As Processes.ProcessStage)
            Child = value
        End Set
    End Property

    Public Overridable Property PreviousStage() As Processes.ProcessStage
        Get
            Return _previousStage
        End Get
        Protected Set(ByVal value As Processes.ProcessStage)
            _previousStage = value
        End Set
    End Property

    Public Overridable Property StageChanged() As Boolean
        Get
            Return _stageChanged
        End Get
        Protected Set(ByVal value As Boolean)
            _stageChanged = value
        End Set
    End Property

    <Auditable("StatusId")> _
    Public Overridable Property Status() As Processes.ProcessStatus
        Get
            Return _status
        End Get
        Protected Set(ByVal value As Processes.ProcessStatus)
            _status = value
        End Set
    End Property

    Public Overridable Property PreviousStatus() As Processes.ProcessStatus
        Get
            Return _previousStatus
        End Get
        Protected Set(ByVal value As Processes.ProcessStatus)
            _previousStatus = value
        End Set
    End Property

    Public Overridable Property StatusChanged() As Boolean
        Get
            Return _statusChanged
        End Get
        Protected Set(ByVal value As Boolean)
            _statusChanged = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Protected Sub New()
    End Sub
    ''' <summary>
    ''' Reached only through AssignProcess, which has already rejected a missing stage or status.
    ''' </summary>
    Private Sub New(entity As EntityBase, stage As Processes.ProcessStage, status As Processes.ProcessStatus)
        MyBase.New(entity, stage)
        Me.Status = status
        ' A first assignment counts as a change of key, stage and status, so handlers of the
        ' assign event see all three flags set.
        Me.KeyChanged = stage IsNot Nothing
        Me.StageChanged = stage IsNot Nothing
        Me.StatusChanged = status IsNot Nothing
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' An assignment cannot be removed; it can only be moved to another stage or status.
    ''' </summary>
    Public Overrides Sub Delete()
        Throw New NotSupportedException("Process assignment cannot be deleted.")
    End Sub

    ''' <summary>
    ''' Either target on the decision may be Nothing, in which case that part stays as it is and its
    ''' flag is cleared.
    ''' </summary>
    Public Overridable Sub ExecuteDecision(decision As Processes.ProcessDecision)
        SetStage(decision.StageOnExecute)
        SetStatus(decision.StatusOnExecute)
        EntityProcessEvent.ExecuteDecision(Me, decision)
    End Sub

    Public Overridable Sub SetProcess(stage As Processes.ProcessStage, status As Processes.ProcessStatus)
        SetStage(stage)
        SetStatus(status)
        ' Raised after both setters so the event sees the final stage, status and flags.
        EntityProcessEvent.SetProcess(Me)
    End Sub

    ''' <summary>
    ''' Lists the current stage's decisions that can be taken now: a decision with an expression
    ''' is listed when the expression holds for the entity, and none is listed when it is hidden
    ''' and the current user is no administrator.
    ''' </summary>
    Public Overridable Function GetDecisions() As IList(Of Processes.ProcessDecision)
        ' Nullable so that the current user is looked up at most once, and only when a hidden
        ' decision is met.
        Dim isAdmin As Boolean? = Nothing
        Dim list As New List(Of Processes.ProcessDecision)
        For Each d In Stage.ListDecisions()
            If d.Expression IsNot Nothing Then
                ' A fresh context over the entity is built for each decision that carries an
                ' expression; a false result skips that decision.
                If Not d.Expression.Evaluate(New Expressions.ExpressionContext(Entity)) Then Continue For
            End If
            If d.IsHidden Then
                If isAdmin Is Nothing Then isAdmin = Security.User.GetCurrentUser().IsAdmin()
                If Not isAdmin Then Continue For
            End If
            list.Add(d)
        Next
        Return list
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Assigns a process to the entity
    ''' </summary>
    Friend Shared Sub AssignProcess(ent As EntityBase, stage As Processes.ProcessStage, status As Processes.ProcessStatus)

        If stage Is Nothing Then Throw New ArgumentNullException("stage")
        If status Is Nothing Then Throw New ArgumentNullException("status")
        ' Only one assignment per entity is allowed; later moves go through SetProcess or
        ' ExecuteDecision.
        If ent.Process IsNot Nothing Then Throw New NotSupportedException("A process has already been assigned.")

        Dim item As New EntityProcess(ent, stage, status)
        ent.Processes.Add(item)
        ' The event is raised only after the item is in the entity's collection.
        EntityProcessEvent.AssignProcess(item)
    End Sub

#End Region

#Region "Private Methods"

    Private Sub SetStage(newStage As Processes.ProcessStage)
        ' Previous values are captured even when the stage will not change, so after a Nothing
        ' argument PreviousStage equals Stage.
        PreviousKey = Key
        PreviousStage = Stage

        If newStage Is Nothing Then
            StageChanged = False
            KeyChanged = False
        Else
            Stage = newStage
            ' Stages and keys are compared by Id. Example: moving from stage A to stage B under
            ' the same key K sets StageChanged True and KeyChanged False, while moving from A to A
            ' sets both False.
            StageChanged = PreviousStage.Id <> Stage.Id
            KeyChanged = PreviousStage.GetKey().Id <> Key.Id
        End If
    End Sub

    Private Sub SetStatus(newStatus As Processes.ProcessStatus)
        ' Follows the same pattern as SetStage: the previous value is always captured, and the
        ' flag is True only when the new Id differs from the old one.
        PreviousStatus = Status
        If newStatus Is Nothing Then
            StatusChanged = False
        Else
            Status = newStatus
            StatusChanged = PreviousStatus.Id <> Status.Id
        End If
    End Sub

#End Region

End Class
