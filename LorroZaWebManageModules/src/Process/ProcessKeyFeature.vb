' A process key's name, custom id, icon and description are edited through a feature/arbiter pair.
' ProcessKeyArbiter creates, loads and saves a ProcessKeyDTO through the process key service.
' ProcessKeyFeature copies the four fields from the ProcessKeyUIO on load and back on save, in
' both cases after the base call.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Services.Processes

Namespace Process

    <ResourceResolvers.ResourceAssignment(GetType(Web.Resources.Features), "ProcessKey")>
    Public Class ProcessKeyFeature
        Inherits Feature(Of ProcessKeyUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1)>
        <[Required]>
        <Editors.StringEditor(Max:=50)>
        Public Property Name As String

        <Order(2)>
        <Editors.StringEditor(Max:=50)>
        Public Property CustomId As String

        <Order(3)>
        <Editors.IconEditor()>
        Public Property Icon As String

        <Order(4)>
        <Editors.TextAreaEditor(Max:=1000)>
        Public Property Description As String

        Public Overrides Sub Load()

            MyBase.load()

            Name = Target.Name
            CustomId = Target.CustomId
            Icon = Target.Icon
            Description = Target.Description

        End Sub

        Public Overrides Sub save()

            MyBase.Save()

            Target.Name = Name
            Target.CustomId = CustomId
            Target.Icon = Icon
            Target.Description = Description

        End Sub

    End Class

    ''' <summary>
    ''' The arbiter follows the same pattern as ProcessDecisionArbiter, with one service client
    ''' created per arbiter instance.
    ''' </summary>
    Public Class ProcessKeyArbiter
        Inherits Arbiter(Of ProcessKeyDTO, ProcessKeyUIO)

        Private _processKeyService As IProcessKeyService

        Public Sub New()

            _processKeyService = New ProcessKeyServiceClient

        End Sub

        Protected Overrides Function OnGenerate() As ProcessKeyDTO

            Return New ProcessKeyDTO()

        End Function


        Protected Overrides Function OnLoad() As ProcessKeyDTO

            Dim response As Sydatra.Services.ServiceResponse(Of ProcessKeyDTO)

            Dim key As ProcessKeyDTO = Nothing

            ' This expects ID to hold the key's id; the generate path is the one that creates new
            ' keys.
            response = _processKeyService.LoadKey(ID.Value)

            If response.HasError Then

                RuleViolationManager.Throw(response.Error)

            Else

                key = response.Data

            End If

            Return key

        End Function

        Protected Overrides Sub OnCommit(dto As ProcessKeyDTO)

            Dim response As Sydatra.Services.ServiceResponse

            response = _processKeyService.SaveKey(dto)

            ' A save failure is added to Errors rather than thrown, unlike a load failure in
            ' OnLoad.
            If response.HasError Then
                Errors.AddError(response.Error)
            End If

        End Sub

    End Class


End Namespace
