' Loads, creates and saves rule scripts through the rule service. Every service failure is
' recorded on Errors rather than thrown, so OnLoad returns Nothing both when no ID is set and when
' the load fails.
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Rules

    Public Class RuleScriptArbiter
        Inherits ArbiterIdOfGuid(Of RuleScriptDTO, RuleScriptUIO)

        Private _ruleService As IRuleService = New RuleServiceClient

        Protected Overrides Function OnLoad() As RuleScriptDTO
            Dim result As RuleScriptDTO = Nothing
            Dim response As Sydatra.Services.ServiceResponse(Of RuleScriptDTO) = Nothing

            If ID.HasValue Then
                response = _ruleService.LoadScript(ID.Value, False)

                If response.HasError Then
                    Errors.AddError(response.Error)
                Else
                    result = response.Data
                End If
            End If

            Return result
        End Function

        Protected Overrides Sub OnCommit(dto As RuleScriptDTO)
            ' Nothing else happens on success; unlike the resource arbiters, no cache is cleared.
            Dim response As Sydatra.Services.ServiceResponse = _ruleService.SaveScript(dto, True)

            If response.HasError Then
                Errors.AddError(response.Error)
            End If

        End Sub

        Protected Overrides Sub OnCreate(dto As RuleScriptDTO)
            Dim response As Sydatra.Services.ServiceResponse(Of Guid?) = _ruleService.AddScript(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                ' On success the ID assigned by the service becomes the target's Id. On failure
                ' the Id is left unchanged.
                InnerTarget.Id = response.Data
            End If

        End Sub

    End Class

End Namespace
