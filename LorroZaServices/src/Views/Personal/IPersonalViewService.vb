' Declares the WCF contract for a caller's personal views. It reads the personal and global
' view-state IDs, lists categories, and loads, resets, commits, saves, saves under a new ID,
' categorizes and deletes views.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Views.Personal

    <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public Interface IPersonalViewService

        ''' <summary>
        ''' No member is numbered, so ViewNotFound is 0 and InvalidDescription is 4.
        ''' </summary>
        Enum [Error]
            ViewNotFound
            ViewNotAccessible
            InvalidName
            InvalidCategory
            InvalidDescription
        End Enum

#Region "Operations"

#Region "Gets"

        <OperationContract()>
        Function GetPersonalViewStateID() As ServiceResponse(Of String)

        <OperationContract()>
        Function GetGlobalViewStateID() As ServiceResponse(Of String)

        ''' <summary>
        ''' Load takes its view ID as a String, while Reset and Commit take an Integer.
        ''' </summary>
        <OperationContract()>
        Function Load(viewID As String) As ServiceResponse(Of PersonalViewDTO)

        <OperationContract()>
        Function GetCategories() As ServiceResponse(Of List(Of String))

#End Region

#Region "Actions"

        <OperationContract()>
        Function Reset(viewID As Integer) As ServiceResponse

        <OperationContract()>
        Function Commit(viewID As Integer) As ServiceResponse

        <OperationContract()>
        Function Save(view As PersonalViewDTO) As ServiceResponse

        <OperationContract()>
        Function SetCategory(req As CategoryRequest) As ServiceResponse

        ''' <summary>
        ''' SaveAs returns a nullable Integer, so the response can carry no ID.
        ''' </summary>
        <OperationContract()>
        Function SaveAs(view As PersonalViewDTO) As ServiceResponse(Of Integer?)

        <OperationContract()>
        Function Delete(req As DeleteRequest) As ServiceResponse

#End Region

#End Region

    End Interface

End Namespace
