' Two arbiters connect selection lists and their items to their services. Both follow the same
' pattern. Generate builds a blank DTO with defaults, Load fetches by ID, Create adds the record
' and copies the new key onto the inner target, and Commit saves changes. A load failure is raised
' through RuleViolationManager, while add and save failures go to Errors so the form can report
' them.
Imports LorroZa.Services.Extensions
Imports Sydatra.Services

Namespace Extensions

    Public Class SelectionListArbiter
        Inherits UI.FeatureSets.Arbiter(Of SelectionListDTO, SelectionListUIO)

        Private _selectionListService As ISelectionListService

        Public Sub New()
            _selectionListService = New SelectionListServiceClient
        End Sub


        Protected Overrides Function OnGenerate() As SelectionListDTO
            Dim model As New SelectionListDTO

            ' New lists default to String, so the decimal constraints feature stays out of the
            ' form until the type is changed to Decimal.
            model.DataType = ListDataType.String

            Return model
        End Function

        Protected Overrides Function OnLoad() As SelectionListDTO
            Dim response As ServiceResponse(Of SelectionListDTO) = _selectionListService.LoadList(ID.Value)
            Dim model As SelectionListDTO = Nothing

            If response.HasError Then
                ' A load error is raised at once because there is no model to edit, unlike add and
                ' save errors, which are gathered.
                RuleViolationManager.Throw(response.Error)
            Else
                model = response.Data
            End If

            Return model
        End Function

        Protected Overrides Sub OnCommit(dto As SelectionListDTO)
            Dim response As ServiceResponse = _selectionListService.SaveList(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As SelectionListDTO)
            Dim response As ServiceResponse(Of Integer?) = _selectionListService.AddList(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                ' Copies the service's new key onto the UI object so later steps can treat the
                ' list as existing. Reading .Value means a successful add must return a key.
                InnerTarget.ID = response.Data.Value
            End If
        End Sub

    End Class


    Public Class SelectionListItemArbiter
        Inherits UI.FeatureSets.Arbiter(Of SelectionListItemDTO, SelectionListItemUIO)

        Private _selectionListItemService As ISelectionListItemService

        Public Sub New()
            _selectionListItemService = New SelectionListItemServiceClient
        End Sub


        Protected Overrides Function OnGenerate() As SelectionListItemDTO
            Dim model As New SelectionListItemDTO

            ' A new item takes its parent list from the listId property, so a caller creating an
            ' item must supply that property.
            model.ListID = Properties.GetValue(Of Integer)("listId")

            Return model
        End Function

        Protected Overrides Function OnLoad() As SelectionListItemDTO
            Dim response As ServiceResponse(Of SelectionListItemDTO) = _selectionListItemService.LoadListItem(ID.Value)
            Dim model As SelectionListItemDTO = Nothing

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                model = response.Data
            End If

            Return model
        End Function

        Protected Overrides Sub OnCommit(dto As SelectionListItemDTO)
            Dim response As ServiceResponse = _selectionListItemService.SaveListItem(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As SelectionListItemDTO)
            Dim response As ServiceResponse(Of Integer?) = _selectionListItemService.AddListItem(dto)

            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                ' Same key hand-back as for lists: the added item's ID goes onto the UI object.
                InnerTarget.ID = response.Data.Value
            End If
        End Sub

    End Class


End Namespace
