Imports Sydatra.Services
Imports LorroZa.Services.Framework
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.FeatureSets

Namespace Rules

    ''' <summary>
    ''' Process logic to save and load the RuleScriptTag object.
    ''' </summary>
    Public Class RuleScriptTagArbiter
        Inherits ArbiterIdOfGuid(Of RuleScriptTagDTO, RuleScriptTagUIO)

        ''' <summary>
        ''' A reference to the RuleScriptTag Service.
        ''' </summary>
        Private _tagService As IRuleScriptTagService = New RuleScriptTagServiceClient()

        ''' <summary>
        ''' Defines the logic to load a RuleScriptTag, overrides Feature(Of UIO).OnLoad().
        ''' </summary>
        ''' <returns>A RuleScriptTag.</returns>
        Protected Overrides Function OnLoad() As RuleScriptTagDTO

            Dim result As ServiceResponse(Of RuleScriptTagDTO) = Nothing

            Dim tag As RuleScriptTagDTO = Nothing

            ' With no ID, no service call is made and Nothing is returned.
            If Me.ID.HasValue Then
                result = _tagService.LoadTag(Me.ID.Value)

                ' Service errors are collected in Errors and Nothing is returned. No exception is
                ' raised here.
                If result.HasError Then
                    Me.Errors.AddError(result.Error)
                Else
                    tag = result.Data
                End If
            End If

            Return tag
        End Function


        ''' <summary>
        ''' Defines the logic to update and save a RuleScriptTag, overrides Feature(Of UIO).OnUpdate().
        ''' </summary>
        ''' <param name="dto">The RuleScriptTag object.</param>
        Protected Overrides Sub OnCommit(dto As RuleScriptTagDTO)
            Dim result As ServiceResponse = _tagService.SaveTag(dto)

            If result.HasError Then
                Me.Errors.AddError(result.Error)
            End If
        End Sub

        ''' <summary>
        ''' Defines the logic to create and save a RuleScriptTag, overrides Feature(Of UIO).OnCreate().
        ''' </summary>
        ''' <param name="dto">The RuleScriptTag object.</param>
        Protected Overrides Sub OnCreate(dto As RuleScriptTagDTO)
            ' _tagService is created once per arbiter instance and is shared by load, commit and
            ' create.
            Dim result As ServiceResponse(Of Guid?) = _tagService.AddTag(dto)

            If result.HasError Then
                Me.Errors.AddError(result.Error)
            Else
                ' The id from the service is copied onto the target so later steps see the new
                ' tag's id. It may be Nothing, and on error the target keeps its previous id.
                Me.InnerTarget.Id = result.Data
            End If
        End Sub
    End Class
End Namespace
