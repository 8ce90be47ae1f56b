' Wraps the view service for callers. For each IViewService method, the client builds a lambda
' that calls the operation of the same name with the caller's arguments, passes that lambda to the
' inherited Invoke, and returns Invoke's result as it is. The class keeps no state of its own and
' checks no arguments.
Imports Sydatra.Services

Namespace Views

  ''' <summary>
  ''' Provides a client for the view service.
  ''' </summary>
  Public NotInheritable Class ViewServiceClient
    Inherits ServiceClient(Of IViewService)
    Implements IViewService

    ''' <summary>
    ''' The lambda captures view, and the type argument given to Invoke matches the operation's
    ''' return type, here a response holding a nullable Integer.
    ''' </summary>
    Public Function AddView(view As ViewDTO) As ServiceResponse(Of Integer?) Implements IViewService.AddView
      Return MyBase.Invoke(Of ServiceResponse(Of Integer?))(Function(service As IViewService) service.AddView(view))
    End Function

    Public Function CommitView(viewID As Integer) As ServiceResponse Implements IViewService.CommitView
      Return MyBase.Invoke(Of ServiceResponse)(Function(service As IViewService) service.CommitView(viewID))
    End Function

    Public Function CopyView(viewID As Integer) As ServiceResponse(Of Integer?) Implements IViewService.CopyView
      Return MyBase.Invoke(Of ServiceResponse(Of Integer?))(Function(service As IViewService) service.CopyView(viewID))
    End Function

    ''' <summary>
    ''' The lambda captures both viewID and deleteLinked and passes them on in the same order.
    ''' </summary>
    Public Function DeleteView(viewID As Integer, deleteLinked As Boolean) As ServiceResponse Implements IViewService.DeleteView
      Return MyBase.Invoke(Of ServiceResponse)(Function(service As IViewService) service.DeleteView(viewID, deleteLinked))
    End Function

    ''' <summary>
    ''' With no arguments to capture, the lambda only selects which operation Invoke runs.
    ''' </summary>
    Public Function GetCategories() As ServiceResponse(Of List(Of String)) Implements IViewService.GetCategories
      Return MyBase.Invoke(Of ServiceResponse(Of List(Of String)))(Function(service As IViewService) service.GetCategories())
    End Function

    Public Function GetViewInfo(req As ViewInfoRequest) As ServiceResponse(Of ViewInfoDTO) Implements IViewService.GetViewInfo
      Return MyBase.Invoke(Of ServiceResponse(Of ViewInfoDTO))(Function(service As IViewService) service.GetViewInfo(req))
    End Function

    ''' <summary>
    ''' View state is read and written as strings: GetViewState takes a view state ID,
    ''' GetViewStateID maps one custom ID to such an ID, and GetViewStateIDs returns the whole
    ''' custom ID to state ID dictionary.
    ''' </summary>
    Public Function GetViewState(viewStateID As String) As ServiceResponse(Of String) Implements IViewService.GetViewState
      Return MyBase.Invoke(Of ServiceResponse(Of String))(Function(service As IViewService) service.GetViewState(viewStateID))
    End Function

    Public Function GetViewStateID(customID As String) As ServiceResponse(Of String) Implements IViewService.GetViewStateID
      Return MyBase.Invoke(Of ServiceResponse(Of String))(Function(service As IViewService) service.GetViewStateID(customID))
    End Function

    Public Function GetViewStateIDs() As ServiceResponse(Of ViewStateIDs) Implements IViewService.GetViewStateIDs
      Return MyBase.Invoke(Of ServiceResponse(Of ViewStateIDs))(Function(service As IViewService) service.GetViewStateIDs())
    End Function

    Public Function LoadView(viewID As Integer) As ServiceResponse(Of ViewDTO) Implements IViewService.LoadView
      Return MyBase.Invoke(Of ServiceResponse(Of ViewDTO))(Function(service As IViewService) service.LoadView(viewID))
    End Function

    ''' <summary>
    ''' ResetViews takes a single ViewResetRequest, unlike the calls that take plain view IDs.
    ''' </summary>
    Public Function ResetViews(req As ViewResetRequest) As ServiceResponse Implements IViewService.ResetViews
      Return MyBase.Invoke(Of ServiceResponse)(Function(service As IViewService) service.ResetViews(req))
    End Function

    ''' <summary>
    ''' SaveView and AddView both send a ViewDTO, but only AddView's reply carries an Integer?.
    ''' </summary>
    Public Function SaveView(view As ViewDTO) As ServiceResponse Implements IViewService.SaveView
      Return MyBase.Invoke(Of ServiceResponse)(Function(service As IViewService) service.SaveView(view))
    End Function

    ''' <summary>
    ''' The state text is passed on together with its view state ID, with no change on the client
    ''' side.
    ''' </summary>
    Public Function SetViewState(viewStateID As String, state As String) As ServiceResponse Implements IViewService.SetViewState
      Return MyBase.Invoke(Of ServiceResponse)(Function(service As IViewService) service.SetViewState(viewStateID, state))
    End Function

  End Class

End Namespace
