Imports System.Runtime.Serialization

Namespace Variables
''' <summary>
''' Represents a client of the variable service.
''' </summary>
Public NotInheritable Class VariableServiceClient
  Inherits Sydatra.Services.ServiceClient(Of IVariableService)
  Implements IVariableService

  ''' <summary>
  ''' Adds nothing to the base ServiceClient construction. Each method below forwards its call
  ''' through MyBase.Invoke to the matching IVariableService operation.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' VariableDTO.ID is a Guid?, so a variable can be sent without an ID. The result is also a
  ''' Guid?, so callers have to handle a response that carries no ID.
  ''' </summary>
  Public Function AddVariable(var As VariableDTO) As Sydatra.Services.ServiceResponse(Of Guid?) Implements IVariableService.AddVariable
    Return MyBase.Invoke(Function(service As IVariableService) service.AddVariable(var))
  End Function

  ''' <summary>
  ''' DeleteVariables and SaveVariable return a TaskDTO, not just a status.
  ''' </summary>
  Public Function DeleteVariables(varIDs As Sydatra.Services.Collections.GuidCollection) As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IVariableService.DeleteVariables
    Return MyBase.Invoke(Function(service As IVariableService) service.DeleteVariables(varIDs))
  End Function

  ''' <summary>
  ''' LoadVariable is overloaded by Guid and by name. Both overloads implement
  ''' IVariableService.LoadVariable, and the argument's type picks which one runs.
  ''' </summary>
  Public Function LoadVariable(varID As Guid) As Sydatra.Services.ServiceResponse(Of VariableDTO) Implements IVariableService.LoadVariable
    Return MyBase.Invoke(Function(service As IVariableService) service.LoadVariable(varID))
  End Function

  Public Function LoadVariable(name As String) As Sydatra.Services.ServiceResponse(Of VariableDTO) Implements IVariableService.LoadVariable
    Return MyBase.Invoke(Function(service As IVariableService) service.LoadVariable(name))
  End Function

  Public Function SaveVariable(var As VariableDTO) As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IVariableService.SaveVariable
    Return MyBase.Invoke(Function(service As IVariableService) service.SaveVariable(var))
  End Function

End Class

''' <summary>
''' Represents a system variable.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class VariableDTO

  ''' <summary>
  ''' Gets or sets the ID.
  ''' </summary>
  <DataMember()>
  Public Property ID As Guid?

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
  ''' Gets or sets the type.
  ''' </summary>
  <DataMember()>
  Public Property Type As VariableType

  ''' <summary>
  ''' Gets or sets the value.
  ''' </summary>
  <DataMember()>
  Public Property Value As String

  ''' <summary>
  ''' Gets or sets who created the variable.
  ''' </summary>
  <DataMember()>
  Public Property CreatedBy As String

  ''' <summary>
  ''' Gets or sets when the variable was created.
  ''' </summary>
  <DataMember()>
  Public Property CreatedDate As Date?

  ''' <summary>
  ''' Gets or sets who last changed the variable.
  ''' </summary>
  <DataMember()>
  Public Property ChangedBy As String

  ''' <summary>
  ''' Gets or sets when the variable was last changed.
  ''' </summary>
  <DataMember()>
  Public Property ChangedDate As Date?

End Class

End Namespace
