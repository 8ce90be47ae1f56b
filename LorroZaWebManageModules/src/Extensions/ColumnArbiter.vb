' Supplies the column-specific steps of the generic arbiter. It builds a fresh column record for a
' new entry, fetches an existing one by the arbiter's ID, and sends edits to the column service as
' either a save or an add. Load failures are raised through the rule-violation manager, while save
' and add failures are collected in the arbiter's error list.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Common
Imports LorroZa.Services.Extensions
Imports Sydatra.Services

Namespace Extensions
    Public Class ColumnArbiter
        Inherits Arbiter(Of ColumnDTO, ColumnUIO)

        Private _columnService As IColumnService

        Public Sub New()
            _columnService = New ColumnServiceClient()
        End Sub

        Protected Overrides Function OnGenerate() As ColumnDTO
            Dim dto As New ColumnDTO
            With dto
                .ID = Nothing
                ' The owning extension's ID must already be in the arbiter's properties under
                ' "extensionId". A new column starts as a string type with two decimals preset.
                .ExtensionID = Me.Properties.GetValue(Of Integer)("extensionId")
                .TypeID = "string"
                .Properties = New ColumnProperties
                .Properties.Add("decimals", 2)
            End With
            Return dto
        End Function

        Protected Overrides Function OnLoad() As ColumnDTO
            Dim dto As ColumnDTO = Nothing
            Dim resp As ServiceResponse(Of ColumnDTO) = _columnService.LoadColumn(Me.ID)
            If (resp.HasError) Then
                RuleViolationManager.Throw(resp.Error)
            Else
                dto = resp.Data
            End If
            Return dto
        End Function

        Protected Overrides Sub OnCommit(dto As ColumnDTO)
            Dim resp As ServiceResponse = _columnService.SaveColumn(dto)
            If (resp.HasError) Then
                Me.Errors.AddError(resp.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As ColumnDTO)
            Dim resp As ServiceResponse(Of Integer?) = _columnService.AddColumn(dto)
            If (resp.HasError) Then
                Me.Errors.AddError(resp.Error)
            Else
                ' The service-assigned ID is copied onto the inner target only when the add
                ' succeeded.
                Me.InnerTarget.ID = resp.Data
            End If
        End Sub
    End Class
End Namespace
