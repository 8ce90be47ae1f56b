' Declares the WCF contract for views keyed by Integer IDs and view states keyed by String IDs. It
' covers reading, adding, copying, saving, deleting, committing and resetting views, and reading
' or writing stored view-state strings. GetViewStateID turns a custom ID into a view-state ID.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Views

    <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public Interface IViewService

        ''' <summary>
        ''' The values run from CustomIdNotUnique at 0 to InvalidRequest at 5. Appending a member
        ''' keeps the existing numbers, while inserting one shifts those after it.
        ''' </summary>
        Enum [Error] As Integer
            CustomIdNotUnique = 0
            OperationNotAllowed
            TemplateNotFound
            ViewNotFound
            InvalidCustomID
            InvalidRequest
        End Enum

#Region "Operations"

#Region "Gets"

        ''' <summary>
        ''' Each operation's contract name defaults to its method name, so an overload here would
        ''' need an explicit Name on its attribute.
        ''' </summary>
        <OperationContract()>
        Function LoadView(viewID As Integer) As ServiceResponse(Of ViewDTO)

        <OperationContract()>
        Function GetViewState(viewStateID As String) As ServiceResponse(Of String)

        <OperationContract()>
        Function GetCategories() As ServiceResponse(Of List(Of String))

        <OperationContract()>
        Function GetViewInfo(req As ViewInfoRequest) As ServiceResponse(Of ViewInfoDTO)

        <OperationContract()>
        Function GetViewStateID(customID As String) As ServiceResponse(Of String)

        <OperationContract()>
        Function GetViewStateIDs() As ServiceResponse(Of ViewStateIDs)

#End Region

#Region "Actions"

        ''' <summary>
        ''' AddView and CopyView return a nullable Integer, so a response can carry no new ID.
        ''' </summary>
        <OperationContract()>
        Function AddView(view As ViewDTO) As ServiceResponse(Of Integer?)

        <OperationContract()>
        Function CopyView(id As Integer) As ServiceResponse(Of Integer?)

        <OperationContract()>
        Function SaveView(view As ViewDTO) As ServiceResponse

        <OperationContract()>
        Function DeleteView(viewID As Integer, deleteLinked As Boolean) As ServiceResponse

        <OperationContract()>
        Function CommitView(viewID As Integer) As ServiceResponse

        <OperationContract()>
        Function SetViewState(viewStateID As String, state As String) As ServiceResponse

        <OperationContract()>
        Function ResetViews(req As ViewResetRequest) As ServiceResponse

#End Region

#End Region

    End Interface
End Namespace
