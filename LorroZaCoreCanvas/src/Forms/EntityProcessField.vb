' Shows an entity's process and, when the entity has none, assigns a stage and status to it.
' LoadActual copies an existing process's names, icons and stage and status IDs into display
' properties and disables the field. SaveField leaves an existing process untouched. Otherwise it
' loads the stage and status from StageID and StatusID and assigns them, or throws when the field
' is required and either ID is missing.
Imports LorroZa.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Core.Security
Imports LorroZa.Core.Processes
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Transactions
Imports Sydatra.Data

Namespace Forms

    ''' <summary>
    ''' Represents a <see cref="LorroZa.Core.EntityBase.Process"/> field. Can be added to
    ''' forms designed to create or edit <see cref="EntityComponent"/>s.
    ''' </summary>
    <AllowedTypes(CanvasType.Form, CanvasType.Wizard, CanvasType.Layout)>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class EntityProcessField
        Inherits BuiltInField

        Private Const DEFAULT_LABEL As String = "Process"

        ''' <summary>
        ''' Taken from the entity's type, or from ctx.EntType when no entity exists yet.
        ''' </summary>
        Public Property EntityTypeID As Integer

        Public Property ProcessName As String

        Public Property KeyIcon As String

        Public Property KeyName As String

        Public Property StageID As Integer?

        Public Property StageIcon As String

        Public Property StageName As String

        Public Property StatusID As Integer?

        Public Property StatusIcon As String

        Public Property StatusName As String

        ''' <summary>
        ''' Without an entity or a process, the display properties stay unset and the field stays
        ''' enabled. With a process, the field is disabled, which matches SaveField returning early
        ''' in that case.
        ''' </summary>
        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)

            MyBase.LoadActual(ctx)
            Me.DefaultLabel = EntityProcessField.DEFAULT_LABEL

            Dim e As EntityBase = ctx.GetEntity()
            Dim p As EntityProcess

            If (Not e Is Nothing) Then
                p = e.Process
                Me.EntityTypeID = e.Type.Id

            Else
                p = Nothing
                Me.EntityTypeID = ctx.EntType.Id
            End If

            If (Not p Is Nothing) Then
                Me.ProcessName = p.Process.Name
                Me.KeyIcon = p.Key.Icon
                Me.KeyName = p.Key.Name
                Me.StageID = p.Stage.Id
                Me.StageIcon = p.Stage.Icon
                Me.StageName = p.Stage.Name
                Me.StatusID = p.Status.Id
                Me.StatusIcon = p.Status.Icon
                Me.StatusName = p.Status.Name
                Me.IsDisabled = True
            End If
        End Sub

        Public Overrides Sub LoadDesign()

            MyBase.LoadDesign()
            Me.DefaultLabel = EntityProcessField.DEFAULT_LABEL
        End Sub

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean

            If (Not MyBase.SaveField(ctx)) Then
                Return False
            End If

            Dim e As EntityBase = ctx.GetEntity()
            If (e Is Nothing) Then
                Throw New ValidationException(My.Resources.ENTITY_NOT_FOUND)
            End If

            ' An existing process is never replaced here, so any StageID and StatusID values are
            ' ignored.
            If (Not e.Process Is Nothing) Then
                Return True
            End If

            ' Both IDs are needed. With only one set, the field behaves as if neither were: it
            ' throws when IsRequired, and otherwise saves nothing and returns True.
            If (Me.StageID.HasValue AndAlso Me.StatusID.HasValue) Then

                Dim s As ProcessStage = ProcessStage.Load(Me.StageID.Value)
                If (s Is Nothing) Then
                    Throw New ValidationException(My.Resources.PROCESS_STAGE_NOT_FOUND)
                End If

                Dim t As ProcessStatus = ProcessStatus.Load(Me.StatusID.Value)
                If (t Is Nothing) Then
                    Throw New ValidationException(My.Resources.PROCESS_STATUS_NOT_FOUND)
                End If

                ' Reached only after both IDs have loaded, so a stale stage or status ID produces
                ' its own error before anything is assigned.
                e.AssignProcess(s, t)

            ElseIf (Me.IsRequired) Then
                Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            End If
            Return True
        End Function
    End Class
End Namespace
