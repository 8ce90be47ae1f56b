' Links the view editor to the view service, keyed by an integer ID. Load, save and add failures
' are recorded in Errors instead of being thrown.
Imports LorroZa.Services.Views
Imports LorroZa.Web.UI.FeatureSets

Namespace Views
Public Class ViewArbiter
    Inherits Arbiter(Of ViewDTO, ViewUIO)

    Private _viewService As IViewService = New ViewServiceClient

    Protected Overrides Function OnLoad() As ViewDTO
        Dim view As ViewDTO = Nothing
        Dim response = _viewService.LoadView(ID)
        If Not response.HasError Then
            view = response.Data
        Else
            Errors.AddError(response.Error)
        End If
        ' The view stays Nothing when loading fails, so callers must handle a missing view.
        Return view
    End Function

    Protected Overrides Sub OnCommit(dto As ViewDTO)
        Dim response = _viewService.SaveView(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
        End If
    End Sub

    Protected Overrides Sub OnCreate(dto As ViewDTO)
        Dim response = _viewService.AddView(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
        Else
            ' Only a successful add gives the target its ID.
            InnerTarget.ID = response.Data
        End If
    End Sub

End Class
End Namespace
