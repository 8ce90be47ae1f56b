' Connects the extension editor to the extension service. OnGenerate builds a blank DTO for a new
' record, OnLoad fetches an existing record by ID, OnCreate adds a record and copies the returned
' key onto the inner target, and OnCommit saves changes. A load failure is raised through
' RuleViolationManager, while add and save failures are collected in Errors.
Imports LorroZa.Services.Extensions
Imports Sydatra.Services

Namespace Extensions

    Public Class ExtensionArbiter
        Inherits UI.FeatureSets.Arbiter(Of ExtensionDTO, ExtensionUIO)

        Private _tableService As IExtensionService

        Sub New()
            _tableService = New ExtensionServiceClient
        End Sub


        Protected Overrides Function OnGenerate() As ExtensionDTO
            Dim model As New ExtensionDTO

            ' The caller-supplied isList property decides whether a new extension starts as list
            ' data.
            model.IsListData = Properties.GetValue(Of Boolean)("isList")

            Return model
        End Function

        Protected Overrides Function OnLoad() As ExtensionDTO
            Dim response As ServiceResponse(Of ExtensionDTO) = _tableService.LoadExtension(ID.Value)
            Dim model As ExtensionDTO = Nothing

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                model = response.Data
            End If

            Return model
        End Function

        Protected Overrides Sub OnCommit(dto As ExtensionDTO)
            Dim response As ServiceResponse = _tableService.SaveExtension(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As ExtensionDTO)
            Dim response As ServiceResponse(Of Integer?) = _tableService.AddExtension(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                ' Reads the key with .Value, so a successful add must return a key.
                InnerTarget.Id = response.Data.Value
            End If
        End Sub

    End Class


End Namespace
