' A process decision is edited through a feature/arbiter pair. ProcessDecisionArbiter obtains the
' ProcessDecisionDTO: it creates a new one in OnGenerate, loads one by ID through the decision
' service, and saves it in OnCommit. ProcessDecisionFeature copies ProcessDecisionUIO fields into
' editor-bound properties on Load and writes the editable ones back on save. The feature also
' builds the choice lists its editors need. These are the everyone/administrators audience list
' and the selectable target stages labelled "key : stage".
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Manage.Modules.Personalization
Imports LorroZa.Web.Manage.Modules.ProcessNode
Imports LorroZa.Web.Manage.Modules.FeatureBlend

Namespace Process

    <ResourceResolvers.ResourceAssignment(GetType(Web.Resources.Features), "ProcessDecision")>
    Public Class ProcessDecisionFeature
        Inherits Feature(Of ProcessDecisionUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' ProcessId is filled on Load but never written back on save, so changing it has no effect
        ''' on the target.
        ''' </summary>
        Public Property ProcessId As Integer

        <Order(1)>
        <[Required]>
        <MapErrorCodes(1)>
        <Editors.StringEditor(Max:=50)>
        Public Property Name As String

        <Order(2)>
        <MapErrorCodes(0)>
        <Editors.StringEditor(Max:=50)>
        Public Property CustomId As String

        <Order(3)>
        <MapErrorCodes(2)>
        <Editors.TextAreaEditor(Max:=1000)>
        Public Property Description As String

        ''' <summary>
        ''' The editor receives the companion property names as string literals, so renaming
        ''' ExpressionName, ExpressionList or IsAdminOnly also requires changing these strings.
        ''' </summary>
        <Order(1)>
        <Editors.ExpressionOrListEditor("ExpressionId", _
                                        "ExpressionName", _
                                        "ExpressionList", _
                                        "IsAdminOnly")>
        Public Property ExpressionId As Guid?
        Public Property ExpressionName As String
        Public Property IsAdminOnly As Boolean
        Public Property ExpressionList As Editors.EditorList

        <Order(1)>
        <DecisionStageEditor>
        Public Property MoveToId As Integer?
        Public Property MoveToName As String
        Public Property MoveToIcon As String
        ''' <summary>
        ''' The list is created here, so LoadMoveToList can add to it without a null check; each
        ''' Load call appends every target stage to it.
        ''' </summary>
        Public Property MoveToList As New List(Of Object)

        <Order(2)>
        <DecisionStatusEditor()>
        Public Property StatusId As Integer?
        Public Property StatusName As String
        Public Property StatusIcon As String

        <TagEditor()>
        Public Property TagsAdded As [Shared].Modules.Process.StringCollectionUIO

        <TagEditor(AllowWildcards:=True)>
        Public Property TagsRemoved As [Shared].Modules.Process.StringCollectionUIO

        ''' <summary>
        ''' The order matters: MoveToName is first set from the raw stage name and is then replaced
        ''' by LoadMoveToData. LoadMoveToList runs after the scalar fields and does not depend on
        ''' them.
        ''' </summary>
        Public Overrides Sub Load()

            MyBase.Load()

            ProcessId = Target.ProcessId
            Name = Target.Name
            CustomId = Target.CustomId
            Description = Target.Description

            ExpressionId = Target.ExpressionId
            ExpressionName = Target.ExpressionName
            IsAdminOnly = Target.IsAdminOnly
            ExpressionList = GetExpressionList()

            ' This value is provisional; when a stage is set, LoadMoveToData below overwrites it
            ' with the combined key and stage label.
            MoveToId = Target.TargetStageId
            MoveToName = Target.TargetStageName

            StatusId = Target.NewStatusId
            StatusIcon = Target.NewStatusIcon
            StatusName = Target.NewStatusName

            TagsAdded = Target.TagsAdded
            TagsRemoved = Target.TagsRemoved

            LoadMoveToData()
            LoadMoveToList()

        End Sub

        ''' <summary>
        ''' Only editable values go back to the target. ProcessId, ExpressionName, MoveToName, the
        ''' MoveTo icon and the status name and icon are display-only and are not saved.
        ''' </summary>
        Public Overrides Sub save()

            MyBase.save()

            Target.Name = Name
            Target.CustomId = CustomId
            Target.Description = Description

            Target.ExpressionId = ExpressionId
            Target.IsAdminOnly = IsAdminOnly
            Target.TargetStageId = MoveToId
            Target.NewStatusId = StatusId
            Target.TagsAdded = TagsAdded
            Target.TagsRemoved = TagsRemoved

        End Sub

        ''' <summary>
        ''' The item values are the strings "false" and "true", matching the Boolean IsAdminOnly.
        ''' Picking "Administrators" therefore corresponds to IsAdminOnly = True.
        ''' </summary>
        Private Function GetExpressionList() As Editors.EditorList

            Dim list As Editors.EditorList

            list = New Editors.EditorList

            list.Add(New Editors.EditorListItem("Everyone", "false"))
            list.Add(New Editors.EditorListItem("Administrators", "true"))

            Return list

        End Function

        Private Sub LoadMoveToData()

            ' Without a target stage, MoveToName keeps the plain TargetStageName from Load and
            ' MoveToIcon stays Nothing. With one, key "Sales" and stage "Review" give "Sales :
            ' Review".
            If Target.TargetStageId.HasValue Then
                MoveToName = String.Format("{0} : {1}", _
                                           Target.TargetKeyName, _
                                           Target.TargetStageName)
                MoveToIcon = Target.TargetKeyIcon
            End If

        End Sub

        Private Sub LoadMoveToList()

            For Each stage As TargetStageUIO In Target.TargetStages
                ' Each entry is an anonymous object with lowercase name, id and icon members. Its
                ' label uses the same "key : stage" format as LoadMoveToData, so the selected
                ' stage's label matches its list entry.
                MoveToList.Add(New With {
                    .name = String.Format("{0} : {1}", _
                                          stage.KeyName, _
                                          stage.StageName), _
                    .id = stage.StageID,
                    .icon = stage.KeyIcon})
            Next

        End Sub

    End Class

    ''' <summary>
    ''' The arbiter owns one decision service client, created in the constructor and used by both
    ''' OnLoad and OnCommit.
    ''' </summary>
    Public Class ProcessDecisionArbiter
        Inherits Arbiter(Of ProcessDecisionDTO, ProcessDecisionUIO)

        Private _processDecisionService As IProcessDecisionService

        Public Sub New()

            _processDecisionService = New ProcessDecisionServiceClient

        End Sub

        Protected Overrides Function OnGenerate() As ProcessDecisionDTO

            Return New ProcessDecisionDTO()

        End Function


        Protected Overrides Function OnLoad() As ProcessDecisionDTO

            Dim response As Sydatra.Services.ServiceResponse(Of ProcessDecisionDTO)

            Dim decision As ProcessDecisionDTO = Nothing
            ' This relies on ID having a value, so OnLoad applies to an existing decision; new
            ' decisions come from OnGenerate instead.
            response = _processDecisionService.LoadDecision(ID.Value)

            ' A load error is raised through RuleViolationManager. A commit error is instead added
            ' to Errors in OnCommit.
            If response.HasError Then

                RuleViolationManager.Throw(response.Error)

            Else

                decision = response.Data

            End If

            Return decision

        End Function

        Protected Overrides Sub OnCommit(dto As ProcessDecisionDTO)

            Dim response As Sydatra.Services.ServiceResponse

            response = _processDecisionService.SaveDecision(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            End If

        End Sub

    End Class


End Namespace
