' Loads a single event through the event service for display in the feature framework.
Imports LorroZa.Client.Shared
Imports LorroZa.Services
Imports LorroZa.Services.Events
Imports LorroZa.Web.UI.FeatureSets

Namespace Events

#Region "Arbiters"

  Public Class EventArbiter
    Inherits Arbiter(Of EventDTO, EventUIO)

#Region "Fields"

    Private _eventService As IEventService = New EventServiceClient

#End Region

#Region "Methods"

    Protected Overrides Sub OnSave()

    End Sub

    Protected Overrides Sub OnCommit(ByVal dto As EventDTO)

    End Sub

    ''' <summary>
    ''' Unlike other arbiters, a failed response is not raised as an error; the method returns
    ''' Nothing instead.
    ''' </summary>
    Protected Overrides Function OnLoad() As EventDTO
      Dim dto As EventDTO = Nothing

      'Attempt to load the event.
      Dim response = _eventService.GetEvent(ID.Value)

      If Not response.HasError Then
        dto = response.Data
      End If

      Return dto
    End Function

#End Region

  End Class

#End Region

End Namespace
