Imports System.Runtime.Serialization

Namespace Views.Personal
''' <summary>
''' Represents a request to delete a personal view.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class DeleteRequest

  ''' <summary>
  ''' Gets or sets the IDs.
  ''' </summary>
  <DataMember()>
  Public Property ViewIDs As Sydatra.Services.Collections.IntegerCollection = New Sydatra.Services.Collections.IntegerCollection

End Class

''' <summary>
''' Represents a category request.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class CategoryRequest

  ''' <summary>
  ''' Gets or sets the view IDs.
  ''' </summary>
  <DataMember()>
  Public Property ViewIDs As Sydatra.Services.Collections.IntegerCollection = New Sydatra.Services.Collections.IntegerCollection

  ''' <summary>
  ''' Gets or sets the category.
  ''' </summary>
  <DataMember()>
  Public Property Category As String

End Class

''' <summary>
''' Represents a personal view.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="PersonalView")>
Public NotInheritable Class PersonalViewDTO

  ''' <summary>
  ''' Gets or sets the view ID.
  ''' </summary>
  <DataMember()>
  Public Property ViewID As Integer

  ''' <summary>
  ''' Gets or sets the view state ID.
  ''' </summary>
  <DataMember()>
  Public Property ViewStateID As String

  ''' <summary>
  ''' Gets or sets the type.
  ''' </summary>
  <DataMember()>
  Public Property Type As String

  ''' <summary>
  ''' Gets or sets the category.
  ''' </summary>
  <DataMember()>
  Public Property Category As String

  ''' <summary>
  ''' Gets or sets the name.
  ''' </summary>
  <DataMember()>
  Public Property Name As String

  ''' <summary>
  ''' Gets or sets the description.
  ''' </summary>
  <DataMember()>
  Public Property Description As String

  ''' <summary>
  ''' Gets or sets a value indicating whether this instance is owner.
  ''' </summary>
  <DataMember()>
  Public Property IsOwner As Boolean

  ''' <summary>
  ''' Gets or sets a value indicating whether this instance is public.
  ''' </summary>
  <DataMember()>
  Public Property IsPublic As Boolean

End Class

''' <summary>
''' Represents a client of the personal view service.
''' </summary>
Public NotInheritable Class PersonalViewServiceClient
  Inherits Sydatra.Services.ServiceClient(Of IPersonalViewService)
  Implements IPersonalViewService

  ''' <summary>
  ''' Adds nothing to the base ServiceClient construction.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Each method passes a lambda to MyBase.Invoke, which calls the matching IPersonalViewService
  ''' operation. Because this class also implements IPersonalViewService, every signature must stay
  ''' identical to the interface.
  ''' </summary>
  Public Function Commit(viewID As Integer) As Sydatra.Services.ServiceResponse Implements IPersonalViewService.Commit
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.Commit(viewID))
  End Function

  ''' <summary>
  ''' DeleteRequest and CategoryRequest create their ViewIDs collection on construction, so a
  ''' request sent without IDs carries an empty collection. DataContractSerializer does not run
  ''' constructors or initializers when reading, so a received request can still have ViewIDs set to
  ''' Nothing.
  ''' </summary>
  Public Function Delete(req As DeleteRequest) As Sydatra.Services.ServiceResponse Implements IPersonalViewService.Delete
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.Delete(req))
  End Function

  Public Function GetCategories() As Sydatra.Services.ServiceResponse(Of List(Of String)) Implements IPersonalViewService.GetCategories
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.GetCategories())
  End Function

  Public Function GetGlobalViewStateID() As Sydatra.Services.ServiceResponse(Of String) Implements IPersonalViewService.GetGlobalViewStateID
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.GetGlobalViewStateID())
  End Function

  Public Function GetPersonalViewStateID() As Sydatra.Services.ServiceResponse(Of String) Implements IPersonalViewService.GetPersonalViewStateID
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.GetPersonalViewStateID())
  End Function

  ''' <summary>
  ''' Load takes the view ID as a String, while Commit and Reset take an Integer.
  ''' </summary>
  Public Function Load(viewID As String) As Sydatra.Services.ServiceResponse(Of PersonalViewDTO) Implements IPersonalViewService.Load
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.Load(viewID))
  End Function

  Public Function Reset(viewID As Integer) As Sydatra.Services.ServiceResponse Implements IPersonalViewService.Reset
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.Reset(viewID))
  End Function

  ''' <summary>
  ''' PersonalViewDTO is serialized under the contract name "PersonalView", so renaming the class
  ''' leaves the wire format unchanged, but renaming a property changes it.
  ''' </summary>
  Public Function Save(view As PersonalViewDTO) As Sydatra.Services.ServiceResponse Implements IPersonalViewService.Save
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.Save(view))
  End Function

  ''' <summary>
  ''' Unlike Save, SaveAs returns an Integer?, so check for Nothing before using the value.
  ''' </summary>
  Public Function SaveAs(view As PersonalViewDTO) As Sydatra.Services.ServiceResponse(Of Integer?) Implements IPersonalViewService.SaveAs
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.SaveAs(view))
  End Function

  Public Function SetCategory(req As CategoryRequest) As Sydatra.Services.ServiceResponse Implements IPersonalViewService.SetCategory
    Return MyBase.Invoke(Function(service As IPersonalViewService) service.SetCategory(req))
  End Function

End Class

End Namespace
